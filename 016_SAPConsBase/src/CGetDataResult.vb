' Carries the result of a data read: data cells, messages and an exception text that starts empty.
' Clear resets the result so the instance can be reused.
Imports System.Collections.Generic



<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CGetDataResult : Implements ICloneable
   Public ReadOnly Data As New List(Of CDataInstance)
   Public ReadOnly Messages As New List(Of CMessageInfo)
   Public Exception As String = String.Empty
#Region "Me"

   ''' <summary>
   ''' Sets the object to an empty state.
   ''' </summary>
   Public Sub Clear()
      Me.Data.Clear()
      Me.Messages.Clear()
      Me.Exception = String.Empty
   End Sub
#End Region ' Me

#Region "Interfaces"

   ''' <summary>
   ''' Builds new lists, so changing the clone's lists leaves the source's lists alone. The cell and
   ''' message objects themselves are shared.
   ''' </summary>
   Public Function Clone() As Object Implements System.ICloneable.Clone
      Dim result As CGetDataResult = New CGetDataResult
      result.Data.AddRange(Me.Data)
      result.Messages.AddRange(Me.Messages)
      result.Exception = Me.Exception

      Return result
   End Function
#End Region ' Interfaces

End Class
