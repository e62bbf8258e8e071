' Base for elements that hold one Boolean value attribute. Derived classes supply the property
' collection, and with it the default.
#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CConfigBooleanElement : Inherits CConfigElement

#Region " Properties "


   Public Property Value() As Boolean
      Get
         Return CBool(Me("value"))
      End Get
      Set(ByVal value As Boolean)
         Me("value") = value
      End Set
   End Property


#End Region ' Properties

End Class
End Namespace
