#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
''' <summary>
''' The back-end components, keyed by name, in the order of the file.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CR3BackendConfigCollectionElement : Inherits CConfigCollectionElement(Of CR3BackendConfigElement)

#Region " Overrides "


   Protected Overrides ReadOnly Property ElementName() As String
      Get
         Return "backend"
      End Get
   End Property
   Protected Overrides Function GetElementKey(ByVal aElement As ConfigurationElement) As Object
      Return DirectCast(aElement, CR3BackendConfigElement).Name
   End Function
   ''' <summary>
   ''' Default, so the collection can be indexed directly, e.g. collection(0).
   ''' </summary>
   Default Public Overloads Property Item(ByVal aIndex As Integer) As CR3BackendConfigElement
      Get
         Return MyBase.Item(aIndex)
      End Get
      Set(ByVal value As CR3BackendConfigElement)
         MyBase.Item(aIndex) = value
      End Set
   End Property


#End Region ' Overrides

End Class
End Namespace
