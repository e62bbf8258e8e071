''' <summary>
''' Holds the flags and settings that describe one aspect, and Clone copies them into a new,
''' separate instance. Clone assigns each public field by hand, so a field added to the class must
''' also be added to the With block. Otherwise clones get that field's default. A new instance
''' starts with UpdateModes set to DeleteListed, and Clone overwrites it with the source's value.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CAspectInstance : Implements ICloneable

   Public AspectID As String
   Public AspectDescription As String
   Public NoSets As Boolean
   Public NoHierarchies As Boolean
   Public NoAttributes As Boolean
   Public NoPost As Boolean
   Public NoValidate As Boolean
   Public NoPivot As Boolean
   Public NoSignHandling As Boolean
   Public HasMassInterface As Boolean
   Public UpdateModes As UpdateModeType = UpdateModeType.DeleteListed
   Public HasRollup As Boolean
   Public HasFeatureList As Boolean


   Public Overridable Function Clone() As Object Implements System.ICloneable.Clone

      ' Initialize a new object
      Dim result As New CAspectInstance()
      With result
         .AspectID = AspectID
         .AspectDescription = AspectDescription
         .NoSets = NoSets
         .NoHierarchies = NoHierarchies
         .NoAttributes = NoAttributes
         .NoPost = NoPost
         .NoValidate = NoValidate
         .NoPivot = NoPivot
         .NoSignHandling = NoSignHandling
         .HasMassInterface = HasMassInterface
         .UpdateModes = UpdateModes
         .HasRollup = HasRollup
         .HasFeatureList = HasFeatureList
      End With

      Return result
   End Function

End Class
