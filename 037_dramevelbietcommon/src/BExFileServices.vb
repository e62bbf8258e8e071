Imports System.IO

Namespace dramevel.bi.et.common

  ''' <summary>
  ''' File helpers of the BEx tools. A file name may start with a registered URN prefix ("name://"), which
  ''' ResolveFilename replaces by its path; "\" separators are turned into the platform's separator.
  ''' </summary>
  Public Class BExFileServices
    ''' <summary>URN prefix (including "://") to path.</summary>
    Public Shared ReadOnly BExURNs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function ResolveFilename(ByVal iFilename As String) As String
      If iFilename Is Nothing Then Return Nothing
      Dim lName As String = iFilename
      ' a registered path may itself start with a URN: resolve until none is left
      For lDepth As Integer = 0 To 9
        Dim lPos As Integer = lName.IndexOf("://", StringComparison.Ordinal)
        If lPos <= 0 Then Exit For
        Dim lPrefix As String = lName.Substring(0, lPos + 3)
        Dim lPath As String = Nothing
        SyncLock BExURNs
          If Not BExURNs.TryGetValue(lPrefix, lPath) Then Exit For
        End SyncLock
        lName = lPath & lName.Substring(lPrefix.Length)
      Next
      If Path.DirectorySeparatorChar <> "\"c AndAlso lName.IndexOf("://", StringComparison.Ordinal) < 0 Then
        lName = lName.Replace("\"c, Path.DirectorySeparatorChar)
      End If
      Return lName
    End Function

    Public Shared Function ResolveBWURN(ByVal iURN As String) As String
      Return ResolveFilename(iURN)
    End Function

    Public Shared Function FileExistsFN(ByVal iFilename As String) As Boolean
      Return File.Exists(ResolveFilename(iFilename))
    End Function

    Public Shared Function FileToString(ByVal iFilename As String) As String
      Return File.ReadAllText(ResolveFilename(iFilename))
    End Function

    Public Shared Sub StringToFileFN(ByVal iFilename As String, ByVal iContent As String)
      File.WriteAllText(ResolveFilename(iFilename), iContent, New Text.UTF8Encoding(False))
    End Sub

    ''' <summary>The file name part of a path.</summary>
    Public Shared Function ExtractFile(ByVal iPath As String) As String
      If iPath Is Nothing Then Return ""
      Return iPath.Substring(iPath.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
    End Function

    Public Shared Function GetEntryAssemblyFilename() As String
      Dim lAssembly As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
      If lAssembly IsNot Nothing Then Return lAssembly.Location
      Return Process.GetCurrentProcess().MainModule.FileName
    End Function

    ''' <summary>The directory of the running program, with a trailing separator.</summary>
    Public Shared Function GetEntryAssemblyDirectory() As String
      Return Path.GetDirectoryName(GetEntryAssemblyFilename()) & Path.DirectorySeparatorChar
    End Function

    ''' <summary>The temporary folder, with a trailing separator.</summary>
    Public Shared Function GetTempPathFN() As String
      Dim lPath As String = Path.GetTempPath()
      If Not lPath.EndsWith(Path.DirectorySeparatorChar) Then lPath &= Path.DirectorySeparatorChar
      Return lPath
    End Function

    ''' <summary>The local folder for MIME files (images, style sheets) below the temporary folder.</summary>
    Public Shared Function GetMimePathFN() As String
      Return GetTempPathFN() & "MIME" & Path.DirectorySeparatorChar
    End Function

    ''' <summary>Removes a leading byte order mark.</summary>
    Public Shared Function StripBOM(ByVal iString As String) As String
      If iString IsNot Nothing AndAlso iString.Length > 0 AndAlso iString(0) = ChrW(&HFEFF) Then Return iString.Substring(1)
      Return If(iString, "")
    End Function
  End Class

End Namespace
