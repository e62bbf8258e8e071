#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
''' <summary>
''' The stored logons.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CLogonConfigSection : Inherits CConfigSection(Of CLogonConfigSection)

#Region " Properties "


   <ConfigurationProperty("logons")> _
   Public ReadOnly Property LogonSettings() As CLogonConfigCollectionElement
      Get
         Return DirectCast(Me("logons"), CLogonConfigCollectionElement)
      End Get
   End Property


   ''' <summary>
   ''' The configuration the section was read from (Mono's ConfigurationElement lacks this property).
   ''' </summary>
   Public Shadows ReadOnly Property CurrentConfiguration() As System.Configuration.Configuration
      Get
         Return m_Configuration
      End Get
   End Property


#End Region ' Properties


#Region " Me "


   Private m_Configuration As System.Configuration.Configuration

   ''' <summary>
   ''' Shadows the base GetSection with the section name fixed to "logonSection".
   ''' </summary>
   Public Shared Shadows Function GetSection(ByVal aConfiguration As System.Configuration.Configuration) As CLogonConfigSection
      Dim result As CLogonConfigSection = CConfigSection(Of CLogonConfigSection).GetSection(aConfiguration, "logonSection")
      result.m_Configuration = aConfiguration
      Return result
   End Function


#End Region ' Me

End Class
End Namespace
