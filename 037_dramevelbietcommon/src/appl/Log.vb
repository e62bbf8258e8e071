Namespace dramevel.bi.et.common.appl

  ''' <summary>
  ''' Application log of the BEx tools: Push writes a line to the trace listeners; Trace (checks kept in every
  ''' build) and Debug (developer checks) report failed assertions and caught exceptions the same way, without
  ''' stopping the program.
  ''' </summary>
  Public Class Log
    Public Enum Level
      Verbose = 0
      Info = 1
      Warning = 2
      [Error] = 3
    End Enum

    ''' <summary>Lines below this level are dropped.</summary>
    Public Shared MinLevel As Level = Level.Info

    Public Shared Sub Push(ByVal iMessage As String)
      Push(Level.Info, iMessage, Nothing)
    End Sub

    Public Shared Sub Push(ByVal iLevel As Level, ByVal iMessage As String, ByVal iDetail As Object)
      If iLevel < MinLevel Then Return
      Dim lLine As String = Date.Now.ToString("HH:mm:ss.fff") & " " & iLevel.ToString() & " " & iMessage
      If iDetail IsNot Nothing Then lLine &= " (" & iDetail.ToString() & ")"
      System.Diagnostics.Trace.WriteLine(lLine)
    End Sub

    Public Class Trace
      Public Shared Sub Assert(ByVal iCondition As Boolean, ByVal iMessage As String, Optional ByVal iDetail As String = "")
        If Not iCondition Then Fail(iMessage, iDetail)
      End Sub

      Public Shared Sub Fail(ByVal iMessage As String, Optional ByVal iDetail As String = "")
        Push(Level.Error, "Assertion failed: " & iMessage, If(String.IsNullOrEmpty(iDetail), Nothing, iDetail))
      End Sub

      Public Shared Sub Exception(ByVal iException As System.Exception, ByVal iDetail As Object)
        Push(Level.Error, "Exception: " & iException.ToString(), iDetail)
      End Sub

      Public Shared Sub Exception(ByVal iMessage As String, ByVal iException As System.Exception)
        Push(Level.Error, iMessage & ": " & iException.ToString(), Nothing)
      End Sub
    End Class

    Public Class Debug
      Inherits Trace
    End Class
  End Class

End Namespace
