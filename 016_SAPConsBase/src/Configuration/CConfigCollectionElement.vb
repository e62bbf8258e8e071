' Generic base for configuration collections of TElement entries. It uses the add/remove/clear map
' style, creates new entries with TElement's parameterless constructor, and puts typed index, key,
' add and remove members over the protected base methods. Derived classes still provide
' GetElementKey, which decides both lookup by key and duplicate detection.
#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CConfigCollectionElement(Of TElement As {ConfigurationElement, New}) : Inherits ConfigurationElementCollection


#Region " Construction "


   Protected Sub New()
      ' Fixes the tag names that remove a single inherited entry or clear all inherited entries.
      Me.RemoveElementName = "remove"
      Me.ClearElementName = "clear"
      ' Entries keep the element name of the derived collection, e.g. <backend>.
      Me.AddElementName = Me.ElementName
   End Sub


#End Region ' Construction


#Region " Overrides "


   Public Overrides ReadOnly Property CollectionType() As ConfigurationElementCollectionType
      Get
         Return ConfigurationElementCollectionType.AddRemoveClearMap
      End Get
   End Property
   ''' <summary>
   ''' Together with BaseAdd below, this lets an entry whose key is already present be added without
   ''' raising an error.
   ''' </summary>
   Protected Overrides ReadOnly Property ThrowOnDuplicate() As Boolean
      Get
         Return False
      End Get
   End Property
   Protected Overrides Function CreateNewElement() As ConfigurationElement
      Return New TElement()
   End Function
   ''' <summary>
   ''' The setter removes any entry at aIndex before inserting, so the new element takes that
   ''' position and the old one does not stay behind.
   ''' </summary>
   Public Overloads Property Item(ByVal aIndex As Integer) As TElement
      Get
         Return DirectCast(BaseGet(aIndex), TElement)
      End Get
      Set(ByVal value As TElement)
         If Not BaseGet(aIndex) Is Nothing Then
            BaseRemoveAt(aIndex)
         End If
         BaseAdd(aIndex, value)
      End Set

   End Property
   ''' <summary>
   ''' Looks up by the key from GetElementKey, and returns Nothing when no entry has that key.
   ''' </summary>
   Public ReadOnly Overloads Property Item(ByVal aId As String) As TElement
      Get
         Return DirectCast(BaseGet(aId), TElement)
      End Get
   End Property
   Public Function IndexOf(ByVal aElement As TElement) As Integer
      Return BaseIndexOf(aElement)
   End Function
   Public Sub Add(ByVal aElement As TElement)
      BaseAdd(aElement)
   End Sub
   ''' <summary>
   ''' Every single-argument add, Add above included, passes False as throwIfExists, so a duplicate
   ''' key never throws.
   ''' </summary>
   Protected Overrides Sub BaseAdd(ByVal aElement As ConfigurationElement)
      MyBase.BaseAdd(aElement, False)
   End Sub
   Public Sub Remove(ByVal aElement As TElement)
      BaseRemove(aElement)
   End Sub
   Public Sub RemoveAt(ByVal aIndex As Integer)
      BaseRemoveAt(aIndex)
   End Sub
   Public Shadows Sub Clear()
      MyBase.BaseClear()
   End Sub


#End Region ' Overrides

End Class
End Namespace
