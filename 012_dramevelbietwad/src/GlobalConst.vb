Imports dramevel.bi.et.wad.wadconst

''' <summary>Texts and settings the whole designer shares.</summary>
Public Class GlobalConst
    ''' <summary>Shown for a parameter without value.</summary>
    Public Shared ReadOnly Property cNOVALUEFixText() As String
        Get
            Return "(No value)"
        End Get
    End Property

    ''' <summary>Shown for a mandatory parameter without value.</summary>
    Public Shared ReadOnly Property cMANDATORYFixText() As String
        Get
            Return "(Mandatory)"
        End Get
    End Property

    ''' <summary>Shown for a parameter without own value that takes iPrevValue.</summary>
    Public Shared Function cNoValueText(ByVal iPrevValue As String) As String
        Return "(Default: " & iPrevValue & ")"
    End Function

    Public Shared ReadOnly Property AppTitle() As String
        Get
            Return WADR3Text.WADText("337", "BEx Web Application Designer")
        End Get
    End Property

    ''' <summary>The process environment, read by name.</summary>
    Public Class Environment
        Public Function Value(ByVal iName As String) As String
            Return If(System.Environment.GetEnvironmentVariable(iName), "")
        End Function
    End Class

    Public Shared ReadOnly EnvironmentVariables As New Environment
End Class
