' Carries the result of a write: messages, exception text and a success flag. Clear puts all three
' back to their initial values so one instance can be reused.
#Region "Imports"

Imports System.Collections.Generic

#End Region ' Imports

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CSetDataResult : Implements ICloneable
   Public ReadOnly Messages As New List(Of CMessageInfo)
   Public Exception As String = String.Empty
   ''' <summary>
   ''' Space is both the starting value and the value Clear restores, so a cleared result matches a
   ''' fresh one.
   ''' </summary>
   Public SuccessFlag As SetDataResultType = SetDataResultType.Space

#Region "Me"

   ''' <summary>
   ''' Sets the object to an empty state.
   ''' </summary>
   Public Sub Clear()
      Me.Messages.Clear()
      Me.Exception = String.Empty
      Me.SuccessFlag = SetDataResultType.Space
   End Sub
#End Region ' Me


#Region "Interfaces"

   ''' <summary>
   ''' The message list is new, but the CMessageInfo objects in it are shared with the source.
   ''' </summary>
   Public Function Clone() As Object Implements System.ICloneable.Clone
      Dim result As CSetDataResult = New CSetDataResult()
      result.Messages.AddRange(Me.Messages)
      result.Exception = Me.Exception
      result.SuccessFlag = Me.SuccessFlag

      Return result
   End Function
#End Region ' Interfaces

End Class
