#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
''' <summary>
''' The stored logons, keyed by title.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CLogonConfigCollectionElement : Inherits CConfigCollectionElement(Of CLogonConfigElement)

#Region " Overrides "


   ''' <summary>
   ''' Each entry of the collection is read from a child element with this name.
   ''' </summary>
   Protected Overrides ReadOnly Property ElementName() As String
      Get
         Return "logon"
      End Get
   End Property
   ''' <summary>
   ''' The Title is the key of each entry; an element of any other type fails the DirectCast.
   ''' </summary>
   Protected Overrides Function GetElementKey(ByVal aElement As ConfigurationElement) As Object
      Return DirectCast(aElement, CLogonConfigElement).Title
   End Function


#End Region ' Overrides

End Class
End Namespace
