Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.wad.wadconst

''' <summary>
''' Shared helpers for modal dialogs. Each call brackets its dialog with State.DialogStart and
''' State.Free, so those two calls must stay paired.
''' </summary>
Public Class Message


  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++ CONSTANTS +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

  ' for formating messages for MessageBox
  Private Shared cShowDebugSteps As Boolean = False
  ''' <summary>
  ''' Shared field initializers run before the body of the shared constructor, so this title is
  ''' set before any dialog can be shown.
  ''' </summary>
  Private Shared cTitle As String = WADR3Text.WADText("337", "BEx Web Application Designer")                       ' MsgBox Title

  ''' <summary>
  ''' initializes the message
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  Shared Sub New()
    ' Read once, when the class is first used. Later changes to the registry value are not seen
    ' by this class.
    cShowDebugSteps = BExRegistryServices.RegistryGetBool("WAD", "ShowDebugSteps", False)
  End Sub
  ''' <summary>
  ''' shows an error message using the given title
  ''' </summary>
  ''' <param name="lTitle"></param>
  ''' <param name="lMessage"></param>
  ''' <remarks></remarks>
  Public Shared Function [Error](ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult
    State.DialogStart([Call].DialogNoOnTop)
    ' Unqualified MsgBox resolves to this class's own MsgBox, so a Nothing title falls back to
    ' cTitle and DialogStart/Free run once more inside it.
    [Error] = MsgBox(lMessage, MsgBoxStyle.Critical, lTitle)
    State.Free()
  End Function
  ''' <summary>
  ''' shows an warning message using the given title
  ''' </summary>
  ''' <param name="lTitle"></param>
  ''' <param name="lMessage"></param>
  ''' <remarks></remarks>
  Public Shared Function Warning(ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult
    State.DialogStart([Call].DialogNoOnTop)
    Warning = MsgBox(lMessage, MsgBoxStyle.Exclamation, lTitle)
    State.Free()
  End Function

  ''' <summary>
  ''' shows an info message using the given title
  ''' </summary>
  ''' <param name="lTitle"></param>
  ''' <param name="lMessage"></param>
  ''' <remarks></remarks>
  Public Shared Function Info(ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult
    State.DialogStart([Call].DialogNoOnTop)
    Info = MsgBox(lMessage, MsgBoxStyle.Information, lTitle)
    State.Free()
  End Function

  ''' <summary>
  ''' shows a nice yes/no question
  ''' </summary>
  ''' <param name="lTitle"></param>
  ''' <param name="lMessage"></param>
  ''' <remarks></remarks>
  Public Shared Function QuestionYesNo(ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult
    State.DialogStart([Call].DialogNoOnTop)
    QuestionYesNo = MsgBox(lMessage, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, lTitle)
    State.Free()
  End Function

  ''' <summary>
  ''' shows a message boy with cancel option, usefull a a choice
  ''' </summary>
  ''' <param name="lTitle"></param>
  ''' <param name="lMessage"></param>
  ''' <remarks></remarks>
  Public Shared Function QuestionWithCancel(ByVal lTitle As String, ByVal lMessage As String) As MsgBoxResult
    State.DialogStart([Call].DialogNoOnTop)
    QuestionWithCancel = MsgBox(lMessage, MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, lTitle)
    State.Free()
  End Function

  ''' <summary>
  ''' shows an selfmade MessageBox
  ''' </summary>
  ''' <param name="Prompt">Text which should be shown</param>
  ''' <param name="Buttons">All buttons and their type</param>
  ''' <param name="Title">Title of the MessageBox</param>
  ''' <returns>Name of the button which was pressed by the user</returns>
  ''' <remarks></remarks>
  Public Shared Function MsgBox(ByVal Prompt As Object, _
                             Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, _
                             Optional ByVal Title As Object = Nothing) As MsgBoxResult

    ' Only Nothing is replaced; an empty string is passed on as given.
    If Title Is Nothing Then
      Title = cTitle
    End If
    State.DialogStart([Call].DialogNoOnTop)
    ' Qualified on purpose, to reach the framework MsgBox. Unqualified, this line would call
    ' this function again and never return.
    MsgBox = Microsoft.VisualBasic.MsgBox(Prompt, Buttons, Title)
    State.Free()
  End Function

  ''' <summary>
  ''' show debug message
  ''' </summary>
  ''' <param name="iAdditionalInformation"></param>
  ''' <remarks></remarks>
  Public Shared Sub DebugStep(ByVal iAdditionalInformation As String)
    ' Off unless the registry flag is set, so in normal use a call costs only this check.
    If cShowDebugSteps = True Then
      State.DialogStart([Call].DialogNoOnTop)
      ' No title is passed, so this dialog shows the framework default caption instead of
      ' cTitle.
      Microsoft.VisualBasic.MsgBox(iAdditionalInformation)
      State.Free()
    End If
  End Sub

End Class
