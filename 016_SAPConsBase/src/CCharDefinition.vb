' Describes one characteristic: its id, description, capability flags, text types and
' lazy-compound setting, with a field-by-field Clone.
#Region "Imports"


#End Region ' Imports

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CCharDefinition : Implements ICloneable
   Public CharId As String
   Public Description As String
   Public IsSummable As Boolean
   Public IsKeyfig As Boolean
   Public IsVisible As Boolean
   Public HasSingle As Boolean
   Public HasSet As Boolean
   Public HasHierarchy As Boolean
   Public HasAttribute As Boolean
   Public TextTypes As TextTypes
   Public IsNewGroup As Boolean
   Public LazyCompound As LazyCompoundType
   ''' <summary>
   ''' Returns a member-wise copy. The two strings are shared, but strings are immutable, so the
   ''' copies stay independent. A new field must be added to the With block, or clones will carry
   ''' its default.
   ''' </summary>
   Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
      Dim result As New CCharDefinition
      With result
         .CharId = CharId
         .Description = Description
         .IsSummable = IsSummable
         .IsKeyfig = IsKeyfig
         .IsVisible = IsVisible
         .HasSingle = HasSingle
         .HasSet = HasSet
         .HasHierarchy = HasHierarchy
         .HasAttribute = HasAttribute
         .TextTypes = TextTypes
         .IsNewGroup = IsNewGroup
         .LazyCompound = LazyCompound
      End With
      Return result
   End Function
End Class
