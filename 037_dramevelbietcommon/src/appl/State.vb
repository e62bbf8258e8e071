Imports System.Windows.Forms

Namespace dramevel.bi.et.common.appl

  ''' <summary>What the application is busy with while a state is open.</summary>
  Public Enum [Call]
    DialogNoOnTop
    BExDialog
    UIControl
    ServerCall
  End Enum

  ''' <summary>
  ''' The application state stack: each DialogStart/Busy/ServerCall opens a state that the matching Free closes.
  ''' While a server call or busy state is open the wait cursor is shown.
  ''' </summary>
  Public Class State
    Private Shared sStates As New Stack(Of [Call])

    Public Shared ReadOnly Property Depth() As Integer
      Get
        Return sStates.Count
      End Get
    End Property

    Public Shared Sub DialogStart(ByVal iCall As [Call])
      Enter(iCall, Nothing)
    End Sub

    Public Shared Sub Busy(ByVal iCall As [Call], ByVal iText As String, ByVal iDetail As Object)
      Enter(iCall, iText)
      Cursor.Current = Cursors.WaitCursor
    End Sub

    Public Shared Sub ServerCall(ByVal iFunction As String, ByVal iDetail As Object)
      Enter([Call].ServerCall, iFunction)
      Cursor.Current = Cursors.WaitCursor
    End Sub

    ''' <summary>Closes the innermost state; a Free without an open state is only logged.</summary>
    Public Shared Sub Free()
      SyncLock sStates
        If sStates.Count = 0 Then
          Log.Debug.Fail("State.Free without open state")
          Return
        End If
        sStates.Pop()
      End SyncLock
      Cursor.Current = Cursors.Default
    End Sub

    Private Shared Sub Enter(ByVal iCall As [Call], ByVal iText As String)
      SyncLock sStates
        sStates.Push(iCall)
      End SyncLock
      Log.Push(Log.Level.Verbose, "State " & iCall.ToString() & " " & iText, Nothing)
    End Sub
  End Class

End Namespace
