''' <summary>
''' Routes the message tables returned by remote function calls to user dialogs. The public entry
''' points take a message table (RZX2 directly, or RSWAD after copying into RZX2 form), a return
''' code and a maximum-severity type. ProcessRFCResultInternal then runs three passes in a fixed
''' order: critical messages, system messages ("M"), and everything left. After each pass
''' GetRestMessages removes the messages that pass consumed. Display goes through OutputMessages,
''' which can add an explanatory portal text chosen from message IDs and the RFC name, and the
''' shared l_t_handled_system_messages table keeps system messages from being shown twice.
''' </summary>
Public Class WADRFCMessageDisplay
    ''' <summary>
    ''' Single-letter message type codes matched against MSGTY. CheckCriticalDependency treats "A",
    ''' "X" and any code not listed here (including an empty one) as critical, and the rest as
    ''' non-critical.
    ''' </summary>
    Public Const C_MESSAGE_SEVERITY_INFORMATION = "I"
    Public Const C_MESSAGE_SEVERITY_SUCCESS = "S"
    Public Const C_MESSAGE_SEVERITY_WARNING = "W"
    Public Const C_MESSAGE_SEVERITY_ERROR = "E"
    Public Const C_MESSAGE_SEVERITY_ABORT = "A"
    Public Const C_MESSAGE_SEVERITY_XMESSAGE = "X"
    Public Const C_MESSAGE_SEVERITY_SYSTEM = "M"

    ''' <summary>
    ''' Display modes understood by OutputMessages; every call made from this class passes
    ''' BEXDIALOG.
    ''' </summary>
    Public Const C_MESSAGE_DISPLAY_TYPE_SEPARATE = -99
    Public Const C_MESSAGE_DISPLAY_TYPE_COMPACT = -98
    Public Const C_MESSAGE_DISPLAY_TYPE_ERRORWARNINGLIST = -97
    Public Const C_MESSAGE_DISPLAY_TYPE_BEXDIALOG = -96

    ''' <summary>
    ''' Passed as i_only_new to ProcessSystemMessages; while True, system messages already recorded
    ''' in l_t_handled_system_messages are filtered out before display.
    ''' </summary>
    Public Const C_DISPLAY_EACH_SYSTEM_MESSAGE_ONLY_ONCE = True

    ''' <summary>
    ''' Presentation type and button-layout codes read by OutputTextInternal; any other type or
    ''' subtype combination shows no box at all.
    ''' </summary>
    Public Const C_PRESENTATION_TYPE_MsgBox = -209
    Public Const C_PRESENTATION_SUBTYPE_MsgBox_OKONLY = -219
    Public Const C_PRESENTATION_SUBTYPE_MsgBox_ABORTRETRYIGNORE = -220

    ''' <summary>
    ''' Codes returned by CheckSpecialMessageTreatmentNecessary that select the extra text in
    ''' GetSpecialMessage; NO_SPECIAL yields an empty string, and any other value outside this set
    ''' reports a trace failure there.
    ''' </summary>
    Public Const C_SPECIAL_NO_SPECIAL = -123
    Public Const C_SPECIAL_PORTAL_ERROR = -124
    Public Const C_SPECIAL_PORTAL_ERROR_BTMP_SAVE = -125
    Public Const C_SPECIAL_PORTAL_ERROR_WEBPUB_CALL_SERVICE = -126
    Public Const C_SPECIAL_PORTAL_ERROR_BTMP_LOAD = -127
    Public Const C_SPECIAL_PORTAL_ERROR_WEBPUB_CALL_SERVICE_F4 = -128

    Private l_e_Max_Message As String
    Private l_e_t_messages As New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE


    ''' <summary>
    ''' Shared by every call for the life of the class. Each displayed system message is added here
    ''' and never removed, so the once-only filter covers all later RFC results, not just the
    ''' current one.
    ''' </summary>
    Private Shared l_t_handled_system_messages As New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE

    ''' <summary>
    ''' Overload for RZX2 tables, which are already the internal form and are passed straight on.
    ''' Because the table is ByRef all the way down, a Nothing argument leaves the caller's variable
    ''' holding a new empty table.
    ''' </summary>
    Public Shared Function processRFCResult(ByRef l_e_t_messages_rzx2 As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                            ByVal l_e_subrc As Integer, _
                                            ByVal l_e_max_Message As String, _
                                            Optional ByVal iRFCName As String = "") As Integer

        Call ProcessRFCResultInternal(l_e_t_messages_rzx2, l_e_subrc, l_e_max_Message, iRFCName)

    End Function

    ''' <summary>
    ''' Overload for RSWAD tables. ConvertR3MessagesToInternal copies them into new RZX2 message
    ''' objects first, so the display passes and the system-message history work on copies, not on
    ''' the caller's entries.
    ''' </summary>
    Public Shared Function processRFCResult(ByRef l_e_t_messages_rswad As dramevel.bi.et.Communication.RSWAD.BICS_PROV_T_MESSAGE, _
                                            ByVal l_e_subrc As Integer, _
                                            ByVal l_e_max_Message As String, _
                                            Optional ByVal iRFCName As String = "") As Boolean

        Dim l_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        l_t_messages = ConvertR3MessagesToInternal(l_e_t_messages_rswad)

        Call ProcessRFCResultInternal(l_t_messages, l_e_subrc, l_e_max_Message, iRFCName)
    End Function

    ''' <summary>
    ''' Shows a failed RFC call that ended in an exception: a localized header (text 670, with
    ''' &amp;1 the RFC name and &amp;2 the return code), then the exception message, in an OK-only
    ''' box. The returned code is never 0, so a caller testing for nonzero always sees a failure.
    ''' Example: subrc 0 returns 99, subrc 4 returns 4.
    ''' </summary>
    Public Shared Function ProcessRFCException(ByRef i_exception As System.Exception, ByVal i_subrc As Integer, ByVal i_rfc_name As String) As Integer

        ' When verbose tracing is on, the stack trace is appended to the box text as well.
        Dim trace_verbose As Boolean = dramevel.bi.et.common.BExTrace.TrcApp.TraceVerbose
        Dim message As String

        message = dramevel.bi.et.wad.wadconst.WADR3Text.WADText("670", "RFC Call &1 failed (SUBRC=&2): ", i_rfc_name, i_subrc.ToString)
        If trace_verbose Then
            WADRFCMessageDisplay.OutputTextInternal(message & vbCrLf & i_exception.Message & vbCrLf & i_exception.StackTrace, _
                                        WADRFCMessageDisplay.C_PRESENTATION_TYPE_MsgBox, _
                                        WADRFCMessageDisplay.C_SPECIAL_NO_SPECIAL, _
                                        "", _
                                        WADRFCMessageDisplay.C_PRESENTATION_SUBTYPE_MsgBox_OKONLY)
        Else
            WADRFCMessageDisplay.OutputTextInternal(message & vbCrLf & i_exception.Message, _
                                        WADRFCMessageDisplay.C_PRESENTATION_TYPE_MsgBox, _
                                        WADRFCMessageDisplay.C_SPECIAL_NO_SPECIAL, _
                                        "", _
                                        WADRFCMessageDisplay.C_PRESENTATION_SUBTYPE_MsgBox_OKONLY)
        End If

        'processing. 99= nonzero message according to BICS
        If i_subrc = 0 Then
            ' A zero subrc is replaced by 99 because the exception itself already proves the call
            ' failed.
            Return 99
        Else
            Return i_subrc
        End If
    End Function


    ''' <summary>
    ''' The pass order matters. Critical messages go first so they appear together in their own
    ''' dialog. System messages go next so the once-only filter applies before the catch-all pass.
    ''' Each pass returns the entries it consumed, and GetRestMessages drops them so no message is
    ''' shown by two passes.
    ''' </summary>
    Private Shared Function ProcessRFCResultInternal(ByRef i_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                                     ByVal i_subrc As Integer, _
                                                     ByVal i_max_Message As String, _
                                                     Optional ByVal iRFCName As String = "") _
                                                                    As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE

        ' Later passes call Count and For Each on the table, so Nothing is swapped for an empty
        ' table; being ByRef, the caller's variable changes too.
        If i_t_messages Is Nothing Then
            i_t_messages = New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        End If

        Dim result_list As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE


        Dim fatal_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        ' Returns an empty table unless the maximum type is critical; in that case it returns the
        ' critical messages it has just displayed.
        fatal_messages = ProcessFatalMessagesNew(i_t_messages, i_subrc, i_max_Message, iRFCName)
        Dim rest_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        rest_messages = GetRestMessages(i_t_messages, fatal_messages)

        ' The system pass returns every "M" message, including those skipped as already shown.
        ' Removing all of them here keeps the catch-all pass below from displaying a repeated
        ' system message after all.
        fatal_messages = ProcessSystemMessages(rest_messages, i_subrc, iRFCName, C_DISPLAY_EACH_SYSTEM_MESSAGE_ONLY_ONCE)
        rest_messages = GetRestMessages(rest_messages, fatal_messages)

        ' The catch-all pass returns its whole input, so the remainder computed next is empty
        ' whenever that pass runs.
        fatal_messages = ProcessNormalMessages(rest_messages, i_subrc, iRFCName)
        rest_messages = GetRestMessages(rest_messages, fatal_messages)

        ' Checks that every incoming message was claimed by one of the three passes.
        dramevel.bi.et.common.appl.Log.Trace.Assert(rest_messages.Count = 0, "No information provided")

        Return result_list
    End Function

    ''' <summary>
    ''' Collects the "M" messages and, when i_only_new is set, drops those deep-equal to one already
    ''' recorded. It shows the rest together in one BEx dialog, records them, and returns all "M"
    ''' messages so the caller can remove them. Example: incoming system messages P and Q, with P
    ''' shown earlier: only Q is displayed and recorded, and {P, Q} is returned.
    ''' </summary>
    Private Shared Function ProcessSystemMessages(ByRef i_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                                  ByVal i_subrc As Integer, _
                                                  Optional ByVal i_rfc_name As String = "", _
                                                  Optional ByVal i_only_new As Boolean = True) _
                                                                    As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE

        Dim l_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        l_t_messages = GetMessagesOfType(i_t_messages, C_MESSAGE_SEVERITY_SYSTEM)

        Dim l_t_new_system_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        If i_only_new Then
            l_t_new_system_messages = GetNewSystemMessages(l_t_messages)
        Else
            l_t_new_system_messages = l_t_messages
        End If

        ' A nonzero Count converts to True, so nothing is shown or recorded when every system
        ' message was filtered out.
        If l_t_new_system_messages.Count Then
            OutputMessages(l_t_new_system_messages, C_MESSAGE_DISPLAY_TYPE_BEXDIALOG, i_subrc, i_rfc_name)
            ' Recording happens after display, so an identical message in any later RFC result is
            ' suppressed.
            SetProcessedSystemMessages(l_t_new_system_messages)
        End If

        Return l_t_messages
    End Function

    ''' <summary>
    ''' Shows whatever the earlier passes left (errors, warnings, information, success) in one
    ''' dialog, and returns the whole input so the caller's remainder becomes empty.
    ''' </summary>
    Private Shared Function ProcessNormalMessages(ByRef i_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                                  ByVal i_subrc As Integer, _
                                                  Optional ByVal i_rfc_name As String = "") _
                                                                    As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE


        If i_t_messages.Count Then
            OutputMessages(i_t_messages, C_MESSAGE_DISPLAY_TYPE_BEXDIALOG, i_subrc, i_rfc_name)
        End If

        Return i_t_messages
    End Function

    ''' <summary>
    ''' Decides from the maximum type alone whether critical messages exist; the per-message filter
    ''' runs only after that. Example: max "E" with one E message is not critical here, so the
    ''' message is shown later by the normal pass. Example: max "A" with an A and a W message shows
    ''' only the A message here, and the W message follows in a second dialog.
    ''' </summary>
    Private Shared Function ProcessFatalMessagesNew(ByRef i_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                                    ByVal i_subrc As Integer, _
                                                    ByVal i_max_message As String, _
                                                    Optional ByVal iRFCName As String = "") _
                                                         As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE

        Dim result_list As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        Dim fatal_messages As New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE

        ' In Visual Basic a Nothing string compares equal to String.Empty, so a Nothing maximum
        ' type also takes this branch and the next one.
        If i_t_messages.Count = 0 AndAlso i_subrc = 0 AndAlso i_max_message = String.Empty Then
            Return fatal_messages
        ElseIf i_max_message = String.Empty Or i_max_message Is Nothing Then
            If i_t_messages.Count = 0 Then
                If i_subrc = 0 Then
                    Return fatal_messages
                Else

                    ' A nonzero return code with no messages and no maximum type is only written
                    ' to the log; no dialog appears.
                    dramevel.bi.et.common.appl.Log.Push("RFC Call " & iRFCName & " with nonzero subrc (" & i_subrc.ToString & "); No messages provided)")
                    Return fatal_messages
                End If
            End If
        ElseIf Not CriticalMessageExists(i_max_message, i_t_messages, iRFCName) Then
            Return fatal_messages
        Else
            ' Each message is filtered by its own MSGTY. A message with an empty or unknown type
            ' counts as critical and appears in this dialog.
            fatal_messages = GetCriticalMessages(i_t_messages, iRFCName)
            OutputMessages(fatal_messages, _
                                C_MESSAGE_DISPLAY_TYPE_BEXDIALOG, _
                                i_subrc, iRFCName)

            Return fatal_messages
        End If

        ' Reached when the maximum type is empty but messages exist; returning an empty table
        ' passes all of them on to the system and normal passes.
        Return fatal_messages

    End Function

    '
    ' Takes all external RZX2 Messages and outputs them to the given format.
    '


    Private Shared Function OutputMessages(ByRef i_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                           ByVal i_type As Integer, _
                                           ByVal i_subrc As Integer, _
                                           Optional ByVal i_rfc_name As String = "") _
                                           As Boolean
        ' Computes the special-treatment code once for the whole table, then presents the messages
        ' in the requested mode. In the message-box modes, verbose tracing switches the buttons
        ' from OK to Abort/Retry/Ignore; the button the user presses is not read here.
        Dim trace_verbose As Boolean = dramevel.bi.et.common.BExTrace.TrcApp.TraceVerbose

        Dim special_necessity As Integer
        ' The first message in the table that matches a special rule decides the code for the
        ' entire display.
        special_necessity = CheckSpecialMessageTreatmentNecessary(i_t_messages, i_subrc, i_rfc_name)

        Select Case i_type
            ' Compact mode builds one text holding one line per message, in the form "type number
            ' (id) text", with TEXT and MSGV1 to MSGV4 passed to ReplaceParametersAsInMessages.
            ' All lines appear in a single box.
            Case C_MESSAGE_DISPLAY_TYPE_COMPACT
                Dim l_s_message As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE
                Dim l_e_Message_fully_expanded As String = ""

                For Each l_s_message In i_t_messages
                    Try
                        ' If building a line throws, the catch logs the message and appends a
                        ' "number?text" fallback line, so one bad message does not hide the
                        ' others.
                        l_e_Message_fully_expanded = l_e_Message_fully_expanded & _
                                                     l_s_message.MSGTY & " " & _
                                                     l_s_message.MSGNO & " " & _
                                                     "(" & l_s_message.MSGID & ") " & _
                                                     dramevel.bi.et.Communication.BExTextPool.ReplaceParametersAsInMessages(l_s_message.TEXT, _
                                                                                                                           New String() {l_s_message.MSGV1, l_s_message.MSGV2, l_s_message.MSGV3, _
                                                                                                                                           l_s_message.MSGV4}) & vbCrLf
                    Catch ex As Exception
                        dramevel.bi.et.common.appl.Log.Debug.Assert(False, "Bad message ? " & l_s_message.MSGNO)
                        dramevel.bi.et.common.appl.Log.Debug.Exception("Bad Message ", ex)
                        ' append a default-text message
                        l_e_Message_fully_expanded = l_e_Message_fully_expanded & _
                                                     l_s_message.MSGNO & "?" & _
                                                     l_s_message.TEXT & vbCrLf
                    End Try

                Next

                If trace_verbose Then
                    WADRFCMessageDisplay.OutputTextInternal(dramevel.bi.et.wad.wadconst.WADR3Text.WADText("670", "RFC Call &1 reported (SUBRC=&2): ", i_rfc_name, i_subrc.ToString) & vbCrLf & _
                        l_e_Message_fully_expanded, _
                        WADRFCMessageDisplay.C_PRESENTATION_TYPE_MsgBox, _
                        special_necessity, _
                        i_rfc_name, _
                        WADRFCMessageDisplay.C_PRESENTATION_SUBTYPE_MsgBox_ABORTRETRYIGNORE)
                Else
                    WADRFCMessageDisplay.OutputTextInternal(dramevel.bi.et.wad.wadconst.WADR3Text.WADText("670", "RFC Call &1 reported (SUBRC=&2): ", i_rfc_name, i_subrc.ToString) & vbCrLf & _
                                                            l_e_Message_fully_expanded, _
                                                            WADRFCMessageDisplay.C_PRESENTATION_TYPE_MsgBox, _
                                                            special_necessity, _
                                                            i_rfc_name, _
                                                            WADRFCMessageDisplay.C_PRESENTATION_SUBTYPE_MsgBox_OKONLY)
                End If
            ' Separate mode shows one box per message; the expanded text is reassigned, not
            ' appended, on each successful iteration, so each box holds a single message.
            Case C_MESSAGE_DISPLAY_TYPE_SEPARATE
                Dim l_s_message As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE
                Dim l_e_Message_fully_expanded As String = ""
                For Each l_s_message In i_t_messages
                    Try
                        l_e_Message_fully_expanded = l_s_message.MSGTY & " " & _
                                                     l_s_message.MSGNO & " " & _
                                                     "(" & l_s_message.MSGID & ") " & _
                                                     dramevel.bi.et.Communication.BExTextPool.ReplaceParametersAsInMessages(l_s_message.TEXT, _
                                                                                                                           New String() {l_s_message.MSGV1, l_s_message.MSGV2, l_s_message.MSGV3, _
                                                                                                                                           l_s_message.MSGV4}) & vbCrLf

                        If trace_verbose Then
                            WADRFCMessageDisplay.OutputTextInternal(dramevel.bi.et.wad.wadconst.WADR3Text.WADText("670", "RFC Call &1 reported (SUBRC=&2): ", i_rfc_name, i_subrc.ToString) & vbCrLf & _
                                                    l_e_Message_fully_expanded, _
                                                   WADRFCMessageDisplay.C_PRESENTATION_TYPE_MsgBox, _
                                                   special_necessity, _
                                                   i_rfc_name, _
                                                   WADRFCMessageDisplay.C_PRESENTATION_SUBTYPE_MsgBox_ABORTRETRYIGNORE)
                        Else
                            WADRFCMessageDisplay.OutputTextInternal(dramevel.bi.et.wad.wadconst.WADR3Text.WADText("670", "RFC Call &1 reported (SUBRC=&2): ", i_rfc_name, i_subrc.ToString) & vbCrLf & _
                                                                    l_e_Message_fully_expanded, _
                                                                    WADRFCMessageDisplay.C_PRESENTATION_TYPE_MsgBox, _
                                                                    special_necessity, _
                                                                    i_rfc_name, _
                                                                    WADRFCMessageDisplay.C_PRESENTATION_SUBTYPE_MsgBox_OKONLY)
                        End If
                    Catch ex As Exception
                        ' The fallback box from this catch always uses Abort/Retry/Ignore,
                        ' whatever the trace setting.
                        dramevel.bi.et.common.appl.Log.Debug.Assert(False, "Bad message ? " & l_s_message.MSGNO)
                        dramevel.bi.et.common.appl.Log.Debug.Exception("Bad Message ", ex)
                        ' append a default-text message
                        l_e_Message_fully_expanded = l_e_Message_fully_expanded & _
                                                     l_s_message.MSGNO & "?" & _
                                                     l_s_message.TEXT & vbCrLf

                        WADRFCMessageDisplay.OutputTextInternal(dramevel.bi.et.wad.wadconst.WADR3Text.WADText("670", "RFC Call &1 reported (SUBRC=&2): ", i_rfc_name, i_subrc.ToString) & vbCrLf & _
                                                                 l_e_Message_fully_expanded & vbCrLf, _
                                                                 WADRFCMessageDisplay.C_PRESENTATION_TYPE_MsgBox, _
                                                                 special_necessity, _
                                                                 i_rfc_name, _
                                                                 WADRFCMessageDisplay.C_PRESENTATION_SUBTYPE_MsgBox_ABORTRETRYIGNORE)
                    End Try
                Next


            ' Wraps the whole table in a BExMessages object and shows it in one dialog. The
            ' special portal text is passed alongside, and the window title is localized text 337.
            Case C_MESSAGE_DISPLAY_TYPE_BEXDIALOG
                Dim l_e_message_for_messagebox As dramevel.bi.et.common.BExMsg.BExMessages = New dramevel.bi.et.common.BExMsg.BExMessages(i_t_messages, False)

                dramevel.bi.et.common.BExMsg.BExMessageGlobal.BExMsgBox(l_e_message_for_messagebox, _
                                                                       GetSpecialMessage(special_necessity), _
                                                                       dramevel.bi.et.wad.wadconst.WADR3Text.WADText("337", "BEx Web Application Designer"), _
                                                                       Nothing, _
                                                                       False, _
                                                                       "", _
                                                                       False)

            Case C_MESSAGE_DISPLAY_TYPE_ERRORWARNINGLIST
                dramevel.bi.et.common.appl.Log.Trace.Fail("NIY")

        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Scans messages in order and returns on the first rule that matches. MSGID and the RFC name
    ''' are upper-cased first, but MSGNO must match exactly, so "15" does not match "015". Example:
    ''' RFC "rzx2_btmp_set" with message RSBOLAP 017 gives PORTAL_ERROR_BTMP_SAVE. MSGID, MSGNO and
    ''' the RFC name must not be Nothing here; the converters below turn Nothing fields into
    ''' String.Empty.
    ''' </summary>
    Private Shared Function CheckSpecialMessageTreatmentNecessary(ByRef i_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                                                  ByVal i_subrc As Integer, _
                                                                  Optional ByVal i_rfc_name As String = "") _
                                                                 As Integer


        Dim l_s_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE
        For Each l_s_messages In i_t_messages
            ' An RSBOLAP message with any other number does not return, so the scan goes on to the
            ' next message.
            If l_s_messages.MSGID.ToUpper.Equals("RSBOLAP") Then
                If l_s_messages.MSGNO.Equals("015") OrElse _
                   l_s_messages.MSGNO.Equals("017") OrElse _
                   l_s_messages.MSGNO.Equals("018") Then
                    ' The RFC name picks the specific explanation; the default empty name matches
                    ' none and falls through to the general portal error.
                    If i_rfc_name.ToUpper.Equals("RZX2_BTMP_SET") Then
                        Return C_SPECIAL_PORTAL_ERROR_BTMP_SAVE
                    ElseIf i_rfc_name.ToUpper.Equals("RSWAD_WEBPUB_CALL_SERVICE") Then
                        Return C_SPECIAL_PORTAL_ERROR_WEBPUB_CALL_SERVICE
                    ElseIf i_rfc_name.ToUpper.Equals("RRXWS_WEBPUBGETVH") Then
                        Return C_SPECIAL_PORTAL_ERROR_WEBPUB_CALL_SERVICE_F4
                    ElseIf i_rfc_name.ToUpper.Equals("RZX2_BTMP_GET") Then
                        Return C_SPECIAL_PORTAL_ERROR_BTMP_LOAD
                    Else
                        Return C_SPECIAL_PORTAL_ERROR
                    End If
                End If
            ElseIf l_s_messages.MSGID.ToUpper.Equals("RSWADPREXEC") Then
                ' RSWADPREXEC 006 always maps to the general portal error, whatever the RFC.
                If l_s_messages.MSGNO.Equals("006") Then
                    Return C_SPECIAL_PORTAL_ERROR
                End If
            End If
        Next

        Return C_SPECIAL_NO_SPECIAL
    End Function

    ''' <summary>
    ''' Appends the special text after a line break (for NO_SPECIAL this is just a trailing line
    ''' break), then shows the text through Message.MsgBox with the style chosen by the subtype.
    ''' </summary>
    Private Shared Function OutputTextInternal(ByVal i_text As String, _
                                                   ByVal i_type As Integer, _
                                                   ByVal i_special As Integer, _
                                                   Optional ByVal i_rfc_type As String = "", _
                                                   Optional ByVal i_sub_type As Integer = C_PRESENTATION_SUBTYPE_MsgBox_OKONLY) _
                                                       As Boolean
        i_text = i_text & vbCrLf & GetSpecialMessage(i_special)

        Select Case i_type
            Case C_PRESENTATION_TYPE_MsgBox
                Select Case i_sub_type
                    Case C_PRESENTATION_SUBTYPE_MsgBox_OKONLY
                        dramevel.bi.et.wad.Message.MsgBox(i_text, MsgBoxStyle.OkOnly, Nothing)
                    Case C_PRESENTATION_SUBTYPE_MsgBox_ABORTRETRYIGNORE
                        dramevel.bi.et.wad.Message.MsgBox(i_text, MsgBoxStyle.AbortRetryIgnore, Nothing)
                End Select
        End Select

    End Function

    ''' <summary>
    ''' Builds the text in two steps. PORTAL_ERROR, BTMP_SAVE and the F4 code first get the three
    ''' general sentences 675, 676 and 674; then a code-specific part is added. WEBPUB_CALL_SERVICE
    ''' and BTMP_LOAD get only their own sentence. Example: BTMP_SAVE yields 675 676 674 followed by
    ''' " " and 677 678 679.
    ''' </summary>
    Private Shared Function GetSpecialMessage(ByVal i_special As Integer) As String
        Dim l_e_text As String = ""


        If i_special = C_SPECIAL_PORTAL_ERROR OrElse _
           i_special = C_SPECIAL_PORTAL_ERROR_BTMP_SAVE OrElse _
           i_special = C_SPECIAL_PORTAL_ERROR_WEBPUB_CALL_SERVICE_F4 Then
            l_e_text = l_e_text & dramevel.bi.et.wad.wadconst.WADR3Text.WADText("675", "There seems to be an error in the portal communication that may at least partly cause this issue.") & " " & _
                                  dramevel.bi.et.wad.wadconst.WADR3Text.WADText("676", "This is likely to be caused by portal unavailability or a configuration issue.") & " " & _
                                  dramevel.bi.et.wad.wadconst.WADR3Text.WADText("674", "Please contact an administrator.")
        End If

        If i_special = C_SPECIAL_PORTAL_ERROR Then
            'the general text above is all
        ElseIf i_special = C_SPECIAL_PORTAL_ERROR_BTMP_SAVE Then
            ' The leading space separates this part from the general sentences that always come
            ' before it for this code; the same holds for the F4 case below.
            l_e_text = l_e_text & " " & dramevel.bi.et.wad.wadconst.WADR3Text.WADText("677", "The template source has probably been saved to the server.") & " " & _
                                  dramevel.bi.et.wad.wadconst.WADR3Text.WADText("678", "However, it has neither been validated nor deployed to the portal server.") & " " & _
                                  dramevel.bi.et.wad.wadconst.WADR3Text.WADText("679", "Consequently, when executed, it will not present the changes until it has been successfully deployed.")
        ElseIf i_special = C_SPECIAL_PORTAL_ERROR_WEBPUB_CALL_SERVICE Then
            l_e_text = l_e_text & dramevel.bi.et.wad.wadconst.WADR3Text.WADText("680", "The requested operation could not be performed due to a portal communication error.")
        ElseIf i_special = C_SPECIAL_PORTAL_ERROR_BTMP_LOAD Then
            l_e_text = l_e_text & dramevel.bi.et.wad.wadconst.WADR3Text.WADText("681", "The template can still be loaded, modified and saved, but not validated or deployed to the portal server.")
        ElseIf i_special = C_SPECIAL_PORTAL_ERROR_WEBPUB_CALL_SERVICE_F4 Then
            l_e_text = l_e_text & " " & dramevel.bi.et.wad.wadconst.WADR3Text.WADText("682", "No value help can be provided without a working portal connection. Please enter the values manually.")
        ElseIf i_special = C_SPECIAL_NO_SPECIAL Then
            ' NO_SPECIAL returns at once, so no extra text reaches the dialogs.
            Return ""
        Else
            ' An unrecognised code reports a trace failure and falls through to return the
            ' still-empty text.
            dramevel.bi.et.common.appl.Log.Trace.Fail("what is it")
        End If

        Return l_e_text
    End Function

    ''' <summary>
    ''' Keeps, in their original order, the messages whose own MSGTY CheckCriticalDependency marks
    ''' as critical.
    ''' </summary>
    Private Shared Function GetCriticalMessages(ByRef i_t_message As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                                Optional ByVal i_rfc_name As String = "") As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        'SAP_E_LOG_VERBOSE: infos can be returned
        Dim result_list As New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        Dim message_entry As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE

        For Each message_entry In i_t_message
            If CheckCriticalDependency(message_entry.MSGTY, i_rfc_name) Then
                result_list.Add(message_entry)
            End If
        Next

        Return result_list
    End Function

    ''' <summary>
    ''' Returns the entries of the full list not found in the part list, in their original order.
    ''' The part lists are built from the same message objects, so Contains finds them whatever
    ''' equality the table type uses. A message that appears twice in the full list is dropped twice
    ''' if it is in the part list.
    ''' </summary>
    Private Shared Function GetRestMessages(ByRef i_t_full_list As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                            ByRef i_t_part_list As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE) _
                                             As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        Dim result_list As New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        Dim message_entry As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE

        For Each message_entry In i_t_full_list
            If Not i_t_part_list.Contains(message_entry) Then
                result_list.Add(message_entry)
            End If
        Next
        Return result_list
    End Function


    ''' <summary>
    ''' Filters by MSGTY with the = operator and keeps order; the result is a new table, and the
    ''' input is not changed.
    ''' </summary>
    Private Shared Function GetMessagesOfType(ByRef i_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                               ByVal i_type As String) _
                                                As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE

        Dim result_list As New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        Dim single_message As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE

        For Each single_message In i_t_messages
            If single_message.MSGTY = i_type Then
                result_list.Add(single_message)
            End If
        Next

        Return result_list

    End Function

    ''' <summary>
    ''' Copies RRXWS messages field by field into new RZX2 messages, keeping their order. Because
    ''' Nothing = String.Empty is True in Visual Basic, a Nothing string field comes out as
    ''' String.Empty. Later String.Equals and ToUpper calls on converted messages therefore do not
    ''' meet Nothing. A Nothing table is replaced by an empty one, including in the caller's ByRef
    ''' variable.
    ''' </summary>
    Public Shared Function ConvertRRXWSMessagesToRZX2Messages(ByRef i_t_messages As dramevel.bi.et.Communication.RRXWS.BICS_PROV_T_MESSAGE) _
                                                                           As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE

        If i_t_messages Is Nothing Then
            i_t_messages = New dramevel.bi.et.Communication.RRXWS.BICS_PROV_T_MESSAGE
        End If

        Dim l_t_internal_messages As New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        Dim l_s_internal_message As New dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE
        Dim l_s_message As dramevel.bi.et.Communication.RRXWS.BICS_PROV_MESSAGE

        For Each l_s_message In i_t_messages
            ' A fresh object on each iteration is required; reusing one instance would leave every
            ' table entry pointing at the last message copied.
            l_s_internal_message = New dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE

            If Not (l_s_message.MSGID = String.Empty) Then
                l_s_internal_message.MSGID = l_s_message.MSGID
            Else
                l_s_internal_message.MSGID = String.Empty
            End If

            If Not (l_s_message.MSGNO = String.Empty) Then
                l_s_internal_message.MSGNO = l_s_message.MSGNO
            Else
                l_s_internal_message.MSGNO = String.Empty
            End If

            If Not (l_s_message.MSGTY = String.Empty) Then
                l_s_internal_message.MSGTY = l_s_message.MSGTY
            Else
                l_s_internal_message.MSGTY = String.Empty
            End If

            If Not (l_s_message.MSGV1 = String.Empty) Then
                l_s_internal_message.MSGV1 = l_s_message.MSGV1
            Else
                l_s_internal_message.MSGV1 = String.Empty
            End If

            If Not (l_s_message.MSGV2 = String.Empty) Then
                l_s_internal_message.MSGV2 = l_s_message.MSGV2
            Else
                l_s_internal_message.MSGV2 = String.Empty
            End If


            If Not (l_s_message.MSGV3 = String.Empty) Then
                l_s_internal_message.MSGV3 = l_s_message.MSGV3
            Else
                l_s_internal_message.MSGV3 = String.Empty
            End If

            If Not (l_s_message.MSGV4 = String.Empty) Then
                l_s_internal_message.MSGV4 = l_s_message.MSGV4
            Else
                l_s_internal_message.MSGV4 = String.Empty
            End If

            If Not (l_s_message.TEXT = String.Empty) Then
                l_s_internal_message.TEXT = l_s_message.TEXT
            Else
                l_s_internal_message.TEXT = String.Empty
            End If

            ' CONTEXT_ID is an integer copied as is; 0 stays 0.
            If Not (l_s_message.CONTEXT_ID = 0) Then
                l_s_internal_message.CONTEXT_ID = l_s_message.CONTEXT_ID
            Else
                l_s_internal_message.CONTEXT_ID = 0
            End If

            l_t_internal_messages.Add(l_s_internal_message)
        Next

        Return l_t_internal_messages
    End Function

    ''' <summary>
    ''' Same copying and Nothing-to-String.Empty rule as the RRXWS converter, for RSWAD tables; used
    ''' by the RSWAD overload of processRFCResult.
    ''' </summary>
    Private Shared Function ConvertR3MessagesToInternal(ByRef i_t_messages As dramevel.bi.et.Communication.RSWAD.BICS_PROV_T_MESSAGE) _
                                                                        As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE

        If i_t_messages Is Nothing Then
            i_t_messages = New dramevel.bi.et.Communication.RSWAD.BICS_PROV_T_MESSAGE
        End If

        Dim l_t_internal_messages As New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        Dim l_s_internal_message As New dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE
        Dim l_s_message As dramevel.bi.et.Communication.RSWAD.BICS_PROV_MESSAGE

        For Each l_s_message In i_t_messages
            ' New object per message for the same reason as in the RRXWS converter.
            l_s_internal_message = New dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE

            If Not (l_s_message.MSGID = String.Empty) Then
                l_s_internal_message.MSGID = l_s_message.MSGID
            Else
                l_s_internal_message.MSGID = String.Empty
            End If

            If Not (l_s_message.MSGNO = String.Empty) Then
                l_s_internal_message.MSGNO = l_s_message.MSGNO
            Else
                l_s_internal_message.MSGNO = String.Empty
            End If

            If Not (l_s_message.MSGTY = String.Empty) Then
                l_s_internal_message.MSGTY = l_s_message.MSGTY
            Else
                l_s_internal_message.MSGTY = String.Empty
            End If

            If Not (l_s_message.MSGV1 = String.Empty) Then
                l_s_internal_message.MSGV1 = l_s_message.MSGV1
            Else
                l_s_internal_message.MSGV1 = String.Empty
            End If

            If Not (l_s_message.MSGV2 = String.Empty) Then
                l_s_internal_message.MSGV2 = l_s_message.MSGV2
            Else
                l_s_internal_message.MSGV2 = String.Empty
            End If

            If Not (l_s_message.MSGV3 = String.Empty) Then
                l_s_internal_message.MSGV3 = l_s_message.MSGV3
            Else
                l_s_internal_message.MSGV3 = String.Empty
            End If

            If Not (l_s_message.MSGV4 = String.Empty) Then
                l_s_internal_message.MSGV4 = l_s_message.MSGV4
            Else
                l_s_internal_message.MSGV4 = String.Empty
            End If

            If Not (l_s_message.TEXT = String.Empty) Then
                l_s_internal_message.TEXT = l_s_message.TEXT
            Else
                l_s_internal_message.TEXT = String.Empty
            End If

            If Not (l_s_message.CONTEXT_ID = 0) Then
                l_s_internal_message.CONTEXT_ID = l_s_message.CONTEXT_ID
            Else
                l_s_internal_message.CONTEXT_ID = 0
            End If

            l_t_internal_messages.Add(l_s_internal_message)
        Next

        Return l_t_internal_messages
    End Function

    ''' <summary>
    ''' Answers from the maximum type alone through CheckCriticalDependency; neither the message
    ''' table nor the RFC name changes the result.
    ''' </summary>
    Private Shared Function CriticalMessageExists(ByVal l_e_max_Message As String, _
                                                  ByRef l_e_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE, _
                                                      Optional ByVal iRFCName As String = "") As Boolean
        dramevel.bi.et.common.appl.Log.Debug.Assert(l_e_max_Message IsNot Nothing OrElse _
                                                                l_e_max_Message <> String.Empty, _
                                                                "No information provided")

        Return CheckCriticalDependency(l_e_max_Message, iRFCName)
    End Function

    ''' <summary>
    ''' Ignores the maximum-type argument and decides from the message's own MSGTY.
    ''' </summary>
    Private Shared Function IsCriticalMessage(ByRef i_s_message As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE, _
                                              ByVal l_e_max_message As String, _
                                              Optional ByVal iRFCName As String = "") As Boolean
        Return CheckCriticalDependency(i_s_message.MSGTY, iRFCName)
    End Function

    ''' <summary>
    ''' Critical means "A", "X", or any type not listed, such as an empty string. Example: a
    ''' converted message whose MSGTY was Nothing becomes "", hits Case Else, and is treated as
    ''' critical. "E", "W", "I", "S" and "M" are never critical.
    ''' </summary>
    Private Shared Function CheckCriticalDependency(ByVal i_message_type As String, Optional ByVal iRFCName As String = "") As Boolean
        Select Case i_message_type
            Case C_MESSAGE_SEVERITY_ABORT
                Return True
            Case C_MESSAGE_SEVERITY_XMESSAGE
                Return True
            Case C_MESSAGE_SEVERITY_ERROR
                Return False
            Case C_MESSAGE_SEVERITY_WARNING
                Return False
            Case C_MESSAGE_SEVERITY_INFORMATION
                Return False
            Case C_MESSAGE_SEVERITY_SUCCESS
                Return False
            Case C_MESSAGE_SEVERITY_SYSTEM
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Adds only "M" entries to the shared history, without checking for duplicates;
    ''' ProcessSystemMessages passes only messages that GetNewSystemMessages found to be new.
    ''' </summary>
    Private Shared Function SetProcessedSystemMessages(ByRef i_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE) As Boolean
        Dim l_s_message As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE
        For Each l_s_message In i_t_messages
            If l_s_message.MSGTY.Equals(C_MESSAGE_SEVERITY_SYSTEM) Then
                l_t_handled_system_messages.Add(l_s_message)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the incoming messages that deep-equal no recorded message, in order. Each message is
    ''' compared with the whole history, so the work grows as incoming count times history size. Two
    ''' identical messages in the same batch are both returned, because the batch is not checked
    ''' against itself.
    ''' </summary>
    Private Shared Function GetNewSystemMessages(ByRef i_t_messages As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE) As dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        Dim l_t_new_system_messages As New dramevel.bi.et.Communication.RZX2.BICS_PROV_T_MESSAGE
        Dim l_s_message As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE

        For Each l_s_message In i_t_messages
            Dim l_b_already_handled As Boolean = False
            For Each l_s_old_message As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE In l_t_handled_system_messages
                ' The inner loop keeps running after a match; one match is enough to mark the
                ' message as already handled.
                If CompareMessagesDeep(l_s_old_message, l_s_message) Then
                    l_b_already_handled = True
                End If
            Next
            If Not l_b_already_handled Then
                l_t_new_system_messages.Add(l_s_message)
            End If
        Next
        Return l_t_new_system_messages
    End Function

    ''' <summary>
    ''' Two messages match when they are the same object or when all nine fields are equal. Equals
    ''' is called on the first message's string fields, so those must not be Nothing. Example:
    ''' messages that differ only in MSGV1 do not match, so a system message with a new parameter
    ''' value is shown again.
    ''' </summary>
    Private Shared Function CompareMessagesDeep(ByVal i_s_message1 As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE, _
                                                ByVal i_s_message2 As dramevel.bi.et.Communication.RZX2.BICS_PROV_MESSAGE) As Boolean

        If (i_s_message1 Is i_s_message2) OrElse _
                                    (i_s_message1.CONTEXT_ID.Equals(i_s_message2.CONTEXT_ID) AndAlso _
                                    i_s_message1.MSGID.Equals(i_s_message2.MSGID) AndAlso _
                                    i_s_message1.MSGNO.Equals(i_s_message2.MSGNO) AndAlso _
                                    i_s_message1.MSGTY.Equals(i_s_message2.MSGTY) AndAlso _
                                    i_s_message1.MSGV1.Equals(i_s_message2.MSGV1) AndAlso _
                                    i_s_message1.MSGV2.Equals(i_s_message2.MSGV2) AndAlso _
                                    i_s_message1.MSGV3.Equals(i_s_message2.MSGV3) AndAlso _
                                    i_s_message1.MSGV4.Equals(i_s_message2.MSGV4) AndAlso _
                                    i_s_message1.TEXT.Equals(i_s_message2.TEXT)) Then
            Return True
        End If
        Return False
    End Function
End Class
