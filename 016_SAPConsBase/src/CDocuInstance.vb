''' <summary>
''' Plain record of user, database, version and query date strings.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDocuInstance
   Public User As String
   Public Database As String
   Public Version As String
   Public DbVersion As String
   Public QueryDate As String
End Class
