Namespace dramevel.bi.et.common.BExSB

  ''' <summary>A status bar message.</summary>
  Public Class BExSBMsg
    Public Enum EnumBEXSBState
      OK
      INFO
      WARNING
      [ERROR]
    End Enum

    Public ReadOnly State As EnumBEXSBState
    Public ReadOnly Text As String

    Public Sub New(ByVal iState As EnumBEXSBState, ByVal iText As String)
      State = iState
      Text = iText
    End Sub
  End Class

  ''' <summary>Hands status bar messages to the status bar the application attached (MessageSet), and logs them.</summary>
  Public Class BExSBMgr
    Public Shared Event MessageSet(ByVal iMessage As BExSBMsg)
    Public Shared Current As BExSBMsg

    Public Shared Sub SetSBMessage(ByVal iMessage As BExSBMsg)
      Current = iMessage
      appl.Log.Push(appl.Log.Level.Info, "Status: " & iMessage.State.ToString() & " " & iMessage.Text, Nothing)
      RaiseEvent MessageSet(iMessage)
    End Sub
  End Class

End Namespace
