' Configuration section stored under the name accessSection that holds one nested access element,
' fetched or created through the generic base GetSection.
#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CAccessConfigSection : Inherits CConfigSection(Of CAccessConfigSection)


#Region " Properties "


   <ConfigurationProperty("access")> _
   Public ReadOnly Property AccessElement() As CAccessConfigElement
      Get
         Return DirectCast(Me("access"), CAccessConfigElement)
      End Get
   End Property


#End Region ' Properties


#Region " Me "


   ''' <summary>
   ''' Shadows hides the base overload by name, so callers of this class pass only the configuration
   ''' and the section name stays fixed.
   ''' </summary>
   Public Shared Shadows Function GetSection(ByVal aConfiguration As System.Configuration.Configuration) As CAccessConfigSection
      Return CConfigSection(Of CAccessConfigSection).GetSection(aConfiguration, "accessSection")
   End Function


#End Region ' Me

End Class
End Namespace
