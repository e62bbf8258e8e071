''' <summary>
''' Records one message with its type, grid row and column, and call number.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CMessageInfo
   Public Row As Integer
   Public Column As Integer
   Public Message As String
   Public MessageType As MessageType
   Public CallNo As Integer
End Class
