Imports System.Globalization

Namespace dramevel.bi.et.common

  ''' <summary>Text helpers: safe parsing and the display of key/text pairs.</summary>
  Public Class BExTextServices
    ''' <summary>How a key and its text are shown: mode0 text, mode1 text [key], mode2 [key] text, mode4 [key].</summary>
    Public Enum EnumDisplayKeyValueMode
      mode0 = 0
      mode1 = 1
      mode2 = 2
      mode4 = 4
      TEXT = mode0
      BOTH = mode1
      TECHNAME = mode4
    End Enum

    Public Delegate Function DelegDisplayText(ByVal iKey As String, ByVal iText As String) As String

    Public Shared DisplayKeyValueMode As EnumDisplayKeyValueMode = EnumDisplayKeyValueMode.TEXT
    ''' <summary>The application's display rule; without one the text alone is shown.</summary>
    Public Shared hookDisplayText As DelegDisplayText

    ''' <summary>Steps to the next mode: mode0, mode1, mode2, mode4, then mode0 again.</summary>
    Public Shared Sub toggleDisplayKeyValueMode()
      Select Case DisplayKeyValueMode
        Case EnumDisplayKeyValueMode.mode0
          DisplayKeyValueMode = EnumDisplayKeyValueMode.mode1
        Case EnumDisplayKeyValueMode.mode1
          DisplayKeyValueMode = EnumDisplayKeyValueMode.mode2
        Case EnumDisplayKeyValueMode.mode2
          DisplayKeyValueMode = EnumDisplayKeyValueMode.mode4
        Case Else
          DisplayKeyValueMode = EnumDisplayKeyValueMode.mode0
      End Select
    End Sub

    Public Shared Function DisplayText(ByVal iKey As String, ByVal iText As String) As String
      If hookDisplayText Is Nothing Then Return iText
      Return hookDisplayText(iKey, iText)
    End Function

    Public Shared Function ParseIntSafe(ByVal iValue As String, ByVal iDefault As Integer) As Integer
      Dim lResult As Integer
      If iValue IsNot Nothing AndAlso Integer.TryParse(iValue.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, lResult) Then Return lResult
      Return iDefault
    End Function

    ''' <summary>The integer as text, or iDefault when iValue is no integer.</summary>
    Public Shared Function ParseIntSafe(ByVal iValue As String, ByVal iDefault As String) As String
      Dim lResult As Integer
      If iValue IsNot Nothing AndAlso Integer.TryParse(iValue.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, lResult) Then Return lResult.ToString(CultureInfo.InvariantCulture)
      Return iDefault
    End Function

    ''' <summary>The number in invariant notation, or iDefault when iValue is no number.</summary>
    Public Shared Function ParseNumberSafeToString(ByVal iValue As String, ByVal iDefault As String) As String
      Dim lResult As Double
      If iValue IsNot Nothing AndAlso Double.TryParse(iValue.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, lResult) Then Return lResult.ToString(CultureInfo.InvariantCulture)
      Return iDefault
    End Function

    ''' <summary>"X", "TRUE", "1" are true; "", " ", "FALSE", "0" are false; anything else gives iDefault.</summary>
    Public Shared Function ParseBoolSafe(ByVal iValue As String, ByVal iDefault As Boolean) As Boolean
      If iValue Is Nothing Then Return iDefault
      Select Case iValue.Trim().ToUpperInvariant()
        Case "X", "TRUE", "1"
          Return True
        Case "", "FALSE", "0"
          Return False
      End Select
      Return iDefault
    End Function
  End Class

  Public Class HelperFunctions
    Public Shared Function IIfString(ByVal iCondition As Boolean, ByVal iTrue As String, ByVal iFalse As String) As String
      If iCondition Then Return iTrue
      Return iFalse
    End Function
  End Class

End Namespace
