' Declares a three-value mode enum and two shared Boolean flags that start as False.
Namespace wadconst
Public Class B4Handling
    Enum B4HMode
        B4HAllowed
        B4HStrict
        B4HNotAllowed
    End Enum
    Public Shared B4HAllowedLimited As Boolean = False
    Public Shared B4HStandard As Boolean = False
End Class
End Namespace
