' Stand-in for the RFC proxies of the BW connection library (function groups RRXWS, RSWAD, RZX2): the table and
' structure types the designer fills and reads, and the two value-help calls. No BW system answers here: a call is
' answered by the handler a caller sets on the proxy, else it fails as an RFC without a connection does.
Namespace dramevel.bi.et.Communication.RRXWS
  Public Class RSWEBPUB_S_PARAMETER
    Public PARAMETER As String = ""
    Public VALUE As String = ""
  End Class

  Public Class RSWEBPUB_T_PARAMETER
    Inherits List(Of RSWEBPUB_S_PARAMETER)
    Public Function CreateNewRow() As RSWEBPUB_S_PARAMETER
      Return New RSWEBPUB_S_PARAMETER
    End Function
  End Class

  Public Class RSWEBPUB_S_ATR_F4
    Public CHAVL As String = ""
    Public TEXT As String = ""
  End Class

  Public Class RSWEBPUB_S_ATR_F4Table
    Inherits List(Of RSWEBPUB_S_ATR_F4)
  End Class

  Public Class RSWEBPUB_T_ATR_F4
    Inherits List(Of RSWEBPUB_S_ATR_F4)
  End Class

  Public Class RRXWS_S_F4_LIST
    Public INDEX As Integer
    Public ITEM As String = ""
    Public PARAMETER As String = ""
    Public VALUE As String = ""
    Public TEXT As String = ""
  End Class

  Public Class RRXWS_S_F4_LISTTable
    Inherits List(Of RRXWS_S_F4_LIST)
  End Class

  Public Class RRXW1_FIXVAL
    Public DOMAIN As String = ""
    Public CHAVL As String = ""
    Public TEXT As String = ""
  End Class

  Public Class RRXW1_FIXVALTable
    Inherits List(Of RRXW1_FIXVAL)
  End Class

  Public Class RSZWMD_X_ITEMPARAM
    Public MDITEMNAME As String = ""
    Public GROUPNAME As String = ""
    Public NAMESPACEPREFIX As String = ""
    Public PARAMNAME As String = ""
    Public PARAMTYPE As String = ""
    Public PARAMCAT As String = ""
    Public F4TYPE As String = ""
    Public F1HELP As String = ""
    Public VALUE As String = ""
  End Class

  ''' <summary>One line of HTML/text output.</summary>
  Public Class W3HTML
    Public LINE As String = ""
  End Class

  Public Class RRXW3THTML
    Inherits List(Of W3HTML)
  End Class

  Public Class BICS_PROV_MESSAGE
    Inherits RZX2.BICS_PROV_MESSAGE
  End Class

  Public Class BICS_PROV_T_MESSAGE
    Inherits List(Of BICS_PROV_MESSAGE)
  End Class

  Public Delegate Sub WEBPUBGETVHHandler(ByVal AUX As String, ByVal OBJ As String, ByVal ITEM As RSZWMD_X_ITEMPARAM, ByVal ATRXPATH As String, _
      ByRef VHMODE As String, ByRef MESSAGES As String, ByRef RESULT As String, ByRef SUBRC As Integer, _
      ByRef T_PARAMETER As RSWEBPUB_T_PARAMETER, ByRef T_ATR_F4 As RSWEBPUB_T_ATR_F4, ByRef T_VALUEHELP As RRXW3THTML, _
      ByRef T_MESSAGES As BICS_PROV_T_MESSAGE, ByRef MESSAGESTATUS As String)

  Public Class RRXWSProxy
    Public WEBPUBGETVH As WEBPUBGETVHHandler

    Public Sub RRXWS_WEBPUBGETVH(ByVal AUX As String, ByVal OBJ As String, ByVal ITEM As RSZWMD_X_ITEMPARAM, ByVal ATRXPATH As String, _
        ByRef VHMODE As String, ByRef MESSAGES As String, ByRef RESULT As String, ByRef SUBRC As Integer, _
        ByRef T_PARAMETER As RSWEBPUB_T_PARAMETER, ByRef T_ATR_F4 As RSWEBPUB_T_ATR_F4, ByRef T_VALUEHELP As RRXW3THTML, _
        ByRef T_MESSAGES As BICS_PROV_T_MESSAGE, ByRef MESSAGESTATUS As String)
      If WEBPUBGETVH Is Nothing Then Throw New RFCNotConnectedException("RRXWS_WEBPUBGETVH")
      WEBPUBGETVH(AUX, OBJ, ITEM, ATRXPATH, VHMODE, MESSAGES, RESULT, SUBRC, T_PARAMETER, T_ATR_F4, T_VALUEHELP, T_MESSAGES, MESSAGESTATUS)
    End Sub
  End Class
End Namespace

Namespace dramevel.bi.et.Communication.RSWAD
  ' The structures of RSWAD are those of RRXWS (messages those of RZX2), each under its own type name.
  Public Class RSZWMD_X_ITEMPARAM
    Inherits RRXWS.RSZWMD_X_ITEMPARAM
  End Class

  Public Class RSWEBPUB_T_PARAMETER
    Inherits RRXWS.RSWEBPUB_T_PARAMETER
  End Class

  Public Class RSWEBPUB_T_ATR_F4
    Inherits RRXWS.RSWEBPUB_T_ATR_F4
  End Class

  Public Class RRXW3THTML
    Inherits RRXWS.RRXW3THTML
  End Class

  Public Class BICS_PROV_MESSAGE
    Inherits RZX2.BICS_PROV_MESSAGE
  End Class

  Public Class BICS_PROV_T_MESSAGE
    Inherits List(Of BICS_PROV_MESSAGE)
  End Class

  Public Delegate Sub PF_WEBPUBGETVHHandler(ByVal BWSYS As String, ByVal WADWIN As String, ByVal ITEM As RSZWMD_X_ITEMPARAM, ByVal XPATH As String, _
      ByVal PACKAGE As String, ByVal AUX As String, ByRef MESSAGESTATUS As String, ByRef MESSAGES As String, ByRef RESULT As String, _
      ByRef SUBRC As Integer, ByRef T_PARAMETER As RSWEBPUB_T_PARAMETER, ByRef T_ATR_F4 As RSWEBPUB_T_ATR_F4, _
      ByRef T_VALUEHELP As RRXW3THTML, ByRef T_MESSAGES As BICS_PROV_T_MESSAGE)

  Public Class RSWADProxy
    Public PF_WEBPUBGETVH As PF_WEBPUBGETVHHandler

    Public Sub RSWAD_PF_WEBPUBGETVH(ByVal BWSYS As String, ByVal WADWIN As String, ByVal ITEM As RSZWMD_X_ITEMPARAM, ByVal XPATH As String, _
        ByVal PACKAGE As String, ByVal AUX As String, ByRef MESSAGESTATUS As String, ByRef MESSAGES As String, ByRef RESULT As String, _
        ByRef SUBRC As Integer, ByRef T_PARAMETER As RSWEBPUB_T_PARAMETER, ByRef T_ATR_F4 As RSWEBPUB_T_ATR_F4, _
        ByRef T_VALUEHELP As RRXW3THTML, ByRef T_MESSAGES As BICS_PROV_T_MESSAGE)
      If PF_WEBPUBGETVH Is Nothing Then Throw New RFCNotConnectedException("RSWAD_PF_WEBPUBGETVH")
      PF_WEBPUBGETVH(BWSYS, WADWIN, ITEM, XPATH, PACKAGE, AUX, MESSAGESTATUS, MESSAGES, RESULT, SUBRC, T_PARAMETER, T_ATR_F4, T_VALUEHELP, T_MESSAGES)
    End Sub
  End Class
End Namespace

Namespace dramevel.bi.et.Communication.RZX2
  Public Class BICS_PROV_MESSAGE
    Public MSGTY As String = ""
    Public MSGID As String = ""
    Public MSGNO As String = ""
    Public TEXT As String = ""
    Public MSGV1 As String = ""
    Public MSGV2 As String = ""
    Public MSGV3 As String = ""
    Public MSGV4 As String = ""
    Public CONTEXT_ID As Integer
  End Class

  Public Class BICS_PROV_T_MESSAGE
    Inherits List(Of BICS_PROV_MESSAGE)
  End Class
End Namespace
