' Boolean configuration element whose value attribute reads as False when it is absent from the
' configuration file.
#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CConfigBooleanFalseElement : Inherits CConfigBooleanElement

#Region " Members "

   ''' <summary>
   ''' Built once per type in the shared constructor and returned by Properties for every instance.
   ''' This collection alone defines the attribute's name, type and default.
   ''' </summary>
   Shared ReadOnly m_Properties As ConfigurationPropertyCollection

#End Region ' Members


#Region " Construction "


   Shared Sub New()
      m_Properties = New ConfigurationPropertyCollection()
      m_Properties.Add(New ConfigurationProperty("value", GetType([Boolean]), False))
   End Sub

#End Region ' Construction


#Region " Properties "


   Protected Overrides ReadOnly Property Properties() As ConfigurationPropertyCollection
      Get
         Return m_Properties
      End Get
   End Property


#End Region ' Properties

End Class
End Namespace
