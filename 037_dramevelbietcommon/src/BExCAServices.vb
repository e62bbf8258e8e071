Imports System.Text
Imports System.Text.RegularExpressions

Namespace dramevel.bi.et.common

  ''' <summary>
  ''' Character conversions for back ends that carry only 7-bit text: characters beyond ASCII travel as numeric
  ''' character references (&amp;#NNN;). ASCII references are left alone, so markup keeps its meaning.
  ''' </summary>
  Public Class BExCAServices
    Private Shared ReadOnly sNumberEntity As New Regex("&#(x[0-9A-Fa-f]+|[0-9]+);")

    Public Shared Function UCChars2UCNumberEntities(ByVal iStr As String) As String
      If iStr Is Nothing Then Return Nothing
      Dim lSb As New StringBuilder(iStr.Length)
      Dim i As Integer = 0
      While i < iStr.Length
        Dim lCode As Integer = Char.ConvertToUtf32(iStr, i)
        If lCode > 127 Then
          lSb.Append("&#").Append(lCode).Append(";"c)
        Else
          lSb.Append(iStr(i))
        End If
        i += If(lCode > &HFFFF, 2, 1)
      End While
      Return lSb.ToString()
    End Function

    Public Shared Function UCNumberEntities2UCChars(ByVal iStr As String) As String
      If iStr Is Nothing Then Return Nothing
      Return sNumberEntity.Replace(iStr, AddressOf EntityToChar)
    End Function

    Private Shared Function EntityToChar(ByVal iMatch As Match) As String
      Dim lDigits As String = iMatch.Groups(1).Value
      Dim lCode As Integer
      If lDigits.StartsWith("x") Then
        lCode = Convert.ToInt32(lDigits.Substring(1), 16)
      Else
        lCode = Integer.Parse(lDigits)
      End If
      If lCode <= 127 OrElse lCode > &H10FFFF Then Return iMatch.Value
      Return Char.ConvertFromUtf32(lCode)
    End Function

    ''' <summary>Encodes only when the text holds a character beyond ASCII.</summary>
    Public Shared Function StringUCEntityEncodeIfNecessary(ByVal iStr As String) As String
      If iStr Is Nothing Then Return Nothing
      For Each c As Char In iStr
        If AscW(c) > 127 Then Return UCChars2UCNumberEntities(iStr)
      Next
      Return iStr
    End Function

    ''' <summary>Decodes only when the text holds a numeric reference.</summary>
    Public Shared Function StringUCEntityDecodeIfNecessary(ByVal iStr As String) As String
      If iStr Is Nothing OrElse iStr.IndexOf("&#", StringComparison.Ordinal) < 0 Then Return iStr
      Return UCNumberEntities2UCChars(iStr)
    End Function
  End Class

  Public Class EscapingServices
    Public Shared Function encodeUTF8Base64(ByVal iString As String) As String
      Return Convert.ToBase64String(Encoding.UTF8.GetBytes(iString))
    End Function

    Public Shared Function decodeUTF8Base64(ByVal iString As String) As String
      Return Encoding.UTF8.GetString(Convert.FromBase64String(iString))
    End Function
  End Class

End Namespace
