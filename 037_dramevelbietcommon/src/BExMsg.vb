Imports System.Windows.Forms
Imports dramevel.bi.et.Communication

Namespace dramevel.bi.et.common.BExMsg

  ''' <summary>A list of back-end messages as shown to the user, one line each.</summary>
  Public Class BExMessages
    ''' <summary>
    ''' Each kept message becomes one line of type, number, id in brackets and text, e.g. type "W",
    ''' number "123", id "AB" gives "W 123 (AB) " followed by the text.
    ''' </summary>
    Public ReadOnly Lines As New List(Of String)
    ''' <summary>
    ''' Set as soon as any message has type E, A or X, before the error filter runs, so it reflects
    ''' every message passed in.
    ''' </summary>
    Public ReadOnly HasErrors As Boolean

    Public Sub New(ByVal iMessages As RZX2.BICS_PROV_T_MESSAGE, ByVal iOnlyErrors As Boolean)
      ' Without messages, Lines stays empty and HasErrors stays False.
      If iMessages Is Nothing Then Return
      For Each lMessage As RZX2.BICS_PROV_MESSAGE In iMessages
        Dim lIsError As Boolean = lMessage.MSGTY = "E" OrElse lMessage.MSGTY = "A" OrElse lMessage.MSGTY = "X"
        If lIsError Then HasErrors = True
        ' With iOnlyErrors, messages of other types are dropped here.
        If iOnlyErrors AndAlso Not lIsError Then Continue For
        ' The four message variables are handed over as the parameters of the message text.
        Lines.Add(lMessage.MSGTY & " " & lMessage.MSGNO & " (" & lMessage.MSGID & ") " & _
                  BExTextPool.ReplaceParametersAsInMessages(lMessage.TEXT, New String() {lMessage.MSGV1, lMessage.MSGV2, lMessage.MSGV3, lMessage.MSGV4}))
      Next
    End Sub
  End Class

  Public Class BExMessageGlobal
    ''' <summary>Shows the messages, then the extra text, in one modal box.</summary>
    Public Shared Function BExMsgBox(ByVal iMessages As BExMessages, ByVal iExtraText As String, ByVal iTitle As String, _
                                     ByVal iOwner As IWin32Window, ByVal iWithCancel As Boolean, ByVal iHelpId As String, _
                                     ByVal iOnTop As Boolean) As DialogResult
      ' iMessages must not be Nothing; the extra text follows the message lines after one blank
      ' line.
      Dim lText As String = String.Join(vbCrLf, iMessages.Lines.ToArray())
      If Not String.IsNullOrEmpty(iExtraText) Then lText &= vbCrLf & vbCrLf & iExtraText
      Dim lIcon As MessageBoxIcon = If(iMessages.HasErrors, MessageBoxIcon.Error, MessageBoxIcon.Information)
      ' iOnTop picks which state is opened; the Free in Finally closes it even when Show throws.
      appl.State.DialogStart(If(iOnTop, appl.Call.BExDialog, appl.Call.DialogNoOnTop))
      Try
        Return MessageBox.Show(iOwner, lText, iTitle, If(iWithCancel, MessageBoxButtons.OKCancel, MessageBoxButtons.OK), lIcon)
      Finally
        appl.State.Free()
      End Try
    End Function
  End Class

End Namespace
