' Holds a technical name and a description as two public string fields, both Nothing until set.
Namespace wadconst
Public Class F4Help
    Public TechName As String
    Public Description As String

End Class
End Namespace
