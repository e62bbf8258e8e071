''' <summary>
''' Pairs a characteristic id with one of its value ids.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CCharIdValueId
   Public CharId As String
   Public ValueId As String
End Class
