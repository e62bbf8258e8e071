''' <summary>
''' A sort definition passed to GetMassData. No code of the program reads its members; only the
''' connector behind ISAPConsConnector would.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CSortDef
End Class
