' Stand-in for the BW text pool of the BW connection library (dramevel.bi.et.Communication.BExTextPool): no BW system
' sends texts here, so each text is the caller's default text with its placeholders filled.
Namespace dramevel.bi.et.Communication

  Public Class BExTextPool
    Public Shared Function BWTextReport(ByVal iReport As String, ByVal iKey As String, ByVal iDefault As String, ByVal ParamArray iSubs() As String) As String
      Return ReplaceParametersAsInMessages(iDefault, iSubs)
    End Function

    Public Shared Function BWText(ByVal iKey As String, ByVal iDefault As String, ByVal ParamArray iSubs() As String) As String
      Return ReplaceParametersAsInMessages(iDefault, iSubs)
    End Function

    Public Shared Function R3Text(ByVal iKey As String, ByVal iDefault As String, ByVal ParamArray iSubs() As String) As String
      Return BWText(iKey, iDefault, iSubs)
    End Function

    ''' <summary>Fills message placeholders: "&amp;1".."&amp;9" by number, then each bare "&amp;" with the next value.</summary>
    Public Shared Function ReplaceParametersAsInMessages(ByVal iText As String, ByVal iSubs() As String) As String
      If iText Is Nothing OrElse iSubs Is Nothing OrElse iSubs.Length = 0 Then Return iText
      Dim lSb As New System.Text.StringBuilder
      Dim lNext As Integer = 0
      Dim i As Integer = 0
      While i < iText.Length
        Dim c As Char = iText(i)
        If c = "&"c AndAlso i + 1 < iText.Length AndAlso Char.IsDigit(iText(i + 1)) AndAlso iText(i + 1) <> "0"c Then
          Dim n As Integer = AscW(iText(i + 1)) - AscW("0"c)
          If n <= iSubs.Length Then lSb.Append(iSubs(n - 1)) Else lSb.Append(iText, i, 2)
          i += 2
        ElseIf c = "&"c AndAlso lNext < iSubs.Length Then
          lSb.Append(iSubs(lNext))
          lNext += 1
          i += 1
        Else
          lSb.Append(c)
          i += 1
        End If
      End While
      Return lSb.ToString()
    End Function
  End Class

End Namespace
