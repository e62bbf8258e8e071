<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class BaseGlobals

   Private Sub New()
   End Sub

   ''' <summary>
   ''' True when both strings are equal, counting Nothing and an empty string as the same value.
   ''' </summary>
   Public Shared Function EqualOrNullEmpty(ByVal aLeft As String, ByVal aRight As String) As Boolean
      If String.IsNullOrEmpty(aLeft) Then
         Return String.IsNullOrEmpty(aRight)
      End If
      Return String.Equals(aLeft, aRight, StringComparison.Ordinal)
   End Function

End Class
