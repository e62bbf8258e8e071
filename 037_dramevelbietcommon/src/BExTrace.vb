Namespace dramevel.bi.et.common

  ''' <summary>Trace output of the BEx tools and facts about the running program.</summary>
  Public Class BExTrace
    ''' <summary>Short name of the running BEx application.</summary>
    Public Shared APPPrefix As String = "WAD"

    Public Class TrcApp
      ''' <summary>Set when verbose tracing is wanted (costly checks are only made then).</summary>
      Public Shared TraceVerbose As Boolean = False
    End Class

    ''' <summary>Developer checks, as appl.Log.Debug.</summary>
    Public Class Debug
      Inherits appl.Log.Debug
    End Class

    Public Shared Function GetEntryAssemblyFileVersion() As String
      Dim lFile As String = BExFileServices.GetEntryAssemblyFilename()
      If String.IsNullOrEmpty(lFile) OrElse Not IO.File.Exists(lFile) Then Return ""
      Return If(FileVersionInfo.GetVersionInfo(lFile).FileVersion, "")
    End Function

    ''' <summary>A line for the administrator's trace: the parts joined.</summary>
    Public Shared Sub WriteLineADMIN(ByVal ParamArray iParts() As String)
      appl.Log.Push(appl.Log.Level.Warning, "ADMIN: " & String.Concat(iParts), Nothing)
    End Sub

    Public Shared Sub TraceLog(ByVal iMessage As String)
      appl.Log.Push(appl.Log.Level.Info, iMessage, Nothing)
    End Sub
  End Class

  Public Class Extern
    ''' <summary>The id of a named clipboard format, registered on first use (ids from &amp;HC000 on Windows).</summary>
    Public Shared Function RegisterClipboardFormat(ByVal iFormatName As String) As Integer
      Return Windows.Forms.DataFormats.GetFormat(iFormatName).Id
    End Function
  End Class

End Namespace
