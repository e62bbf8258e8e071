''' <summary>
''' A selection vector passed to GetData, SetData, Updateable and GetMassData. No code of the
''' program reads its members; only the connector behind ISAPConsConnector would.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CVector
End Class
