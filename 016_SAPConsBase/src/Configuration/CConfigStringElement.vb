' Configuration element that holds one string value attribute, empty by default.
#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CConfigStringElement : Inherits CConfigElement

#Region " Members "

   ''' <summary>
   ''' Created once for the type and returned by Properties for all instances. It defines the single
   ''' value attribute.
   ''' </summary>
   Shared ReadOnly m_Properties As ConfigurationPropertyCollection

#End Region ' Members


#Region " Construction "


   Shared Sub New()
      m_Properties = New ConfigurationPropertyCollection()
      m_Properties.Add(New ConfigurationProperty("value", GetType([String]), [String].Empty))
   End Sub

#End Region ' Construction


#Region " Overrides "


   Protected Overrides ReadOnly Property Properties() As ConfigurationPropertyCollection
      Get
         Return m_Properties
      End Get
   End Property


#End Region ' Overrides


#Region " Properties "


   Public Property Value() As String
      Get
         ' Returns an empty string, not Nothing, when the attribute is missing, because the
         ' declared default is String.Empty.
         Return CStr(Me("value"))
      End Get
      Set(ByVal value As String)
         Me("value") = value
      End Set
   End Property


#End Region ' Properties

End Class
End Namespace
