''' <summary>
''' Describes one hierarchy node: its value, description, level, leaf flag, and its parent, node and
''' compound characteristic ids. Clone copies all seven fields into a new instance.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CHryValue : Implements ICloneable
   Public Value As String
   Public ValueDesc As String
   Public HierLevel As Integer
   Public IsLeaf As Boolean
   Public ParentCharId As String
   Public NodeCharId As String
   Public CompoundChar As String

   Public Function Clone() As Object Implements System.ICloneable.Clone
      Dim result As New CHryValue

      With result
         .Value = Value
         .ValueDesc = ValueDesc
         .HierLevel = HierLevel
         .IsLeaf = IsLeaf
         .ParentCharId = ParentCharId
         .NodeCharId = NodeCharId
         .CompoundChar = CompoundChar
      End With

      Return result
   End Function
End Class
