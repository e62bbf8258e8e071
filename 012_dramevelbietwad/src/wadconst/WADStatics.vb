' Gives static access to session facts and localized UI captions. WADStatics takes the system,
' server version and language from the live connection when one exists, and otherwise from
' application settings or a fixed value. WADR3Text turns caption names into three-digit keys and
' looks them up in one text report through the WADText overloads, always passing an English
' default. R3Text looks keys up through BWText without a report.
Imports BExControls2
Imports dramevel.bi.et.common
Imports BExGeneratedAll.common
Imports dramevel.bi.et.common.appl
Imports BExGeneratedAll
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.wad.wadconst
Imports dramevel.bi.et.wad.premaster.wadmaster.wadtmplbwbean


Namespace wadconst
    Public Class WADStatics
        ''' <summary>
        ''' Checked again on every read, so the result switches between the connected system and the
        ''' configured default as the connection state changes.
        ''' </summary>
        Public Shared ReadOnly Property BWSystem() As String
            Get
                If dramevel.bi.et.Communication.CommunicationFactory.Connected Then
                    Return dramevel.bi.et.Communication.CommunicationFactory.SAPConnection.BWSystem
                Else
                    ' Used only while disconnected, and the value alone does not show which of the
                    ' two sources supplied it.
                    Return PubSettings.AppSettings.DefaultSystem
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other properties there is no settings fallback. While disconnected, a debug
        ''' failure is raised and a fixed version string is returned, so any offline version
        ''' comparison works on that literal.
        ''' </summary>
        Shared ReadOnly Property ServerVersion() As String
            Get
                If dramevel.bi.et.Communication.CommunicationFactory.Connected Then
                    Return dramevel.bi.et.Communication.CommunicationFactory.SAPConnection.ServerVersion
                Else
                    Log.Debug.Fail("GUESSING SERVER VERSION!", "")
                    Return "40A00"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same rule as BWSystem: the connection's language while connected, otherwise
        ''' the configured default ISO language.
        ''' </summary>
        Public Shared ReadOnly Property CurrentISOLang() As String
            Get
                If dramevel.bi.et.Communication.CommunicationFactory.Connected Then
                    Return dramevel.bi.et.Communication.CommunicationFactory.SAPConnection.BWLanguage
                Else
                    Return PubSettings.AppSettings.DefaultIsoLang
                End If
            End Get
        End Property

        ''' <summary>
        ''' Creates a new, empty local-text table on each call, so nothing is shared between
        ''' callers.
        ''' </summary>
        Public Shared Function New_TMPLTEXTTABLE() As WADTmplLocalTexts.LOCALTEXTDataTable
            Return New WADTmplLocalTexts.LOCALTEXTDataTable
        End Function
    End Class

    ''' <summary>
    ''' Each caption property looks up its text again on every access instead of caching it, so
    ''' repeated reads repeat the lookup in BExTextPool.
    ''' </summary>
    Public Class WADR3Text
        ''' <summary>
        ''' Three-digit keys into the report named by cWADTextReport. Keys 001 through 018 run
        ''' consecutively, and the default caption sits apart at 090. Each key must stay unique,
        ''' since two captions sharing a key would show the same text.
        ''' </summary>
        Private Class txt
            Public Shared cOK As String = "001"
            Public Shared cCANCEL As String = "002"
            Public Shared cNEXT As String = "003"
            Public Shared cBACK As String = "004"
            Public Shared cHelp As String = "005"
            Public Shared cAPPLY As String = "006"
            Public Shared cAPPLYTooltip As String = "007"
            Public Shared cEXIT As String = "008"
            Public Shared cEXITTooltip As String = "009"
            Public Shared cCLOSE As String = "010"
            Public Shared cCloseTooltip As String = "011"
            Public Shared cIMPOSSIBLENOTCON As String = "012"
            Public Shared cCUT As String = "013"
            Public Shared cCOPY As String = "014"
            Public Shared cPASTE As String = "015"
            Public Shared cDELETE As String = "016"
            Public Shared cSAVE As String = "017"
            Public Shared cSAVEAsDDD As String = "018"
            Public Shared cDEFAULT As String = "090"
        End Class

        ''' <summary>
        ''' The report name passed by every WADText overload. Because it is a writable shared field,
        ''' assigning it sends all caption lookups in this class to another report.
        ''' </summary>
        Public Shared cWADTextReport As String = "RSWADWADTEXTS"


        ''' <summary>
        ''' Wrapper around BWTextReport(cWADTextReport,...)
        ''' </summary>
        Public Shared Function WADText(ByVal iKey As String, _
                                       ByVal iDefault As String) As String
            ' Passes the key and default unchanged to BWTextReport, scoped to cWADTextReport. The
            ' overloads that follow differ only in how many substitution strings they forward,
            ' from one up to five, in the given order.
            Return BExTextPool.BWTextReport(cWADTextReport, iKey, iDefault)
        End Function

        ''' <summary>
        ''' Wrapper around BWTextReport(cWADTextReport,...)
        ''' </summary>
        Public Shared Function WADText(ByVal iKey As String, _
                                       ByVal iDefault As String, ByVal iSubs1 As String) As String
            ' Forwards one substitution string after the default; how it is placed into the text
            ' is decided by BWTextReport.
            Return BExTextPool.BWTextReport(cWADTextReport, iKey, iDefault, iSubs1)
        End Function

        ''' <summary>
        ''' Wrapper around BWTextReport(cWADTextReport,...)
        ''' </summary>
        Public Shared Function WADText(ByVal iKey As String, _
                                       ByVal iDefault As String, _
                                       ByVal iSubs1 As String, ByVal iSubs2 As String) As String
            Return BExTextPool.BWTextReport(cWADTextReport, iKey, iDefault, iSubs1, iSubs2)
        End Function

        ''' <summary>
        ''' Wrapper around BWTextReport(cWADTextReport,...)
        ''' </summary>
        Public Shared Function WADText(ByVal iKey As String, _
                                       ByVal iDefault As String, _
                                       ByVal iSubs1 As String, ByVal iSubs2 As String, _
                                       ByVal iSubs3 As String) As String
            Return BExTextPool.BWTextReport(cWADTextReport, iKey, iDefault, iSubs1, iSubs2, iSubs3)
        End Function

        ''' <summary>
        ''' Wrapper around BWTextReport(cWADTextReport,...)
        ''' </summary>
        Public Shared Function WADText(ByVal iKey As String, _
                                       ByVal iDefault As String, _
                                       ByVal iSubs1 As String, ByVal iSubs2 As String, _
                                       ByVal iSubs3 As String, ByVal iSubs4 As String) As String
            Return BExTextPool.BWTextReport(cWADTextReport, iKey, iDefault, iSubs1, iSubs2, iSubs3, iSubs4)
        End Function

        ''' <summary>
        ''' Wrapper around BWTextReport(cWADTextReport,...)
        ''' </summary>
        Public Shared Function WADText(ByVal iKey As String, _
                                       ByVal iDefault As String, _
                                       ByVal iSubs1 As String, ByVal iSubs2 As String, _
                                       ByVal iSubs3 As String, ByVal iSubs4 As String, _
                                       ByVal iSubs5 As String) As String
            ' With five substitution strings this is the widest overload; the strings reach
            ' BWTextReport in positional order.
            Return BExTextPool.BWTextReport(cWADTextReport, iKey, iDefault, iSubs1, iSubs2, iSubs3, iSubs4, iSubs5)
        End Function

        ''' <summary>
        ''' generic Wrapper (without report) around BWText(iKey...)
        ''' </summary>
        ''' <param name="iKey">key for text</param>
        ''' <param name="iDefault">default value</param>
        ''' <returns>retrieved string or default value if BW text could not be retrieved</returns>
        Public Shared Function R3Text(ByVal iKey As String, _
                                      ByVal iDefault As String) As String
            ' Unlike WADText, no report name is passed here, so the key is resolved through BWText
            ' alone and is not tied to cWADTextReport.
            Return BExTextPool.BWText(iKey, iDefault)
        End Function

        ''' <summary>
        ''' generic Wrapper (without report) around BWText(iKey...)
        ''' </summary>
        ''' <param name="iKey">key for text</param>
        ''' <param name="iDefault">default value</param>
        ''' <param name="iPar1">first parameter</param>
        ''' <returns>retrieved string or default value if BW text could not be retrieved</returns>
        Public Shared Function R3Text(ByVal iKey As String, _
                                      ByVal iDefault As String, _
                                      ByVal iPar1 As String) As String
            Return BExTextPool.BWText(iKey, iDefault, iPar1)
        End Function

        ''' <summary>
        ''' generic Wrapper (without report) around BWText(iKey...)
        ''' </summary>
        ''' <param name="iKey">key for text</param>
        ''' <param name="iDefault">default value</param>
        ''' <param name="iPar1">first parameter</param>
        ''' <param name="iPar2">second parameter</param>
        ''' <returns>retrieved string or default value if BW text could not be retrieved</returns>
        Public Shared Function R3Text(ByVal iKey As String, _
                                      ByVal iDefault As String, _
                                      ByVal iPar1 As String, ByVal iPar2 As String) As String
            ' Two parameters are passed in order after the default; R3Text stops at two while
            ' WADText goes up to five.
            Return BExTextPool.BWText(iKey, iDefault, iPar1, iPar2)
        End Function

        Public Shared ReadOnly Property cOK() As String
            Get
                ' Key 001 with the English fallback "OK". The caption properties below follow the
                ' same pattern, each pairing one txt key with its own fallback.
                Return WADText(txt.cOK, "OK")
            End Get
        End Property

        Public Shared ReadOnly Property cCANCEL() As String
            Get
                Return WADText(txt.cCANCEL, "Cancel")
            End Get
        End Property

        Public Shared ReadOnly Property cNEXT() As String
            Get
                Return WADText(txt.cNEXT, "Next")
            End Get
        End Property

        Public Shared ReadOnly Property cBACK() As String
            Get
                Return WADText(txt.cBACK, "Back")
            End Get
        End Property

        Public Shared ReadOnly Property cHELP() As String
            Get
                Return WADText(txt.cHelp, "Help")
            End Get
        End Property

        Public Shared ReadOnly Property cAPPLY() As String
            Get
                Return WADText(txt.cAPPLY, "Apply")
            End Get
        End Property

        Public Shared ReadOnly Property cCLOSE() As String
            Get
                Return WADText(txt.cCLOSE, "Close")
            End Get
        End Property

        Public Shared ReadOnly Property cCLOSETooltip() As String
            Get
                ' Tooltip texts have their own keys, 011 here and 007 for the apply tooltip,
                ' separate from the keys of their button captions.
                Return WADText(txt.cCloseTooltip, "Close dialog")
            End Get
        End Property

        Public Shared ReadOnly Property cAPPLYTooltip() As String
            Get
                Return WADText(txt.cAPPLYTooltip, "Apply Changes without closing dialog")
            End Get
        End Property

        Public Shared ReadOnly Property cExit() As String
            Get
                ' Visual Basic matches names without regard to case, so cExit and txt.cEXIT are
                ' separate members only by scope; this one reads key 008.
                Return WADText(txt.cEXIT, "Exit")
            End Get
        End Property

        Public Shared ReadOnly Property cEXITTooltip() As String
            Get
                Return WADText(txt.cEXITTooltip, "Exit dialog")
            End Get
        End Property

        Public Shared ReadOnly Property cIMPOSSIBLENOTCON() As String
            Get
                ' Only supplies the message text; nothing here checks the connection state, so
                ' callers decide when to show it.
                Return WADText(txt.cIMPOSSIBLENOTCON, "Impossible, not connected")
            End Get
        End Property

        Public Shared ReadOnly Property cSAVE() As String
            Get
                Return WADText(txt.cSAVE, "Save")
            End Get
        End Property

        Public Shared ReadOnly Property cSAVEAsDDD() As String
            Get
                ' Key 018 is the highest key in the consecutive run in txt.
                Return WADText(txt.cSAVEAsDDD, "Save as ...")
            End Get
        End Property

        Public Shared ReadOnly Property cCUT() As String
            Get
                Return WADText(txt.cCUT, "Cut")
            End Get
        End Property

        Public Shared ReadOnly Property cCOPY() As String
            Get
                Return WADText(txt.cCOPY, "Copy")
            End Get
        End Property

        Public Shared ReadOnly Property cPASTE() As String
            Get
                Return WADText(txt.cPASTE, "Paste")
            End Get
        End Property

        Public Shared ReadOnly Property cDELETE() As String
            Get
                Return WADText(txt.cDELETE, "Delete")
            End Get
        End Property

        Public Shared ReadOnly Property cDEFAULT() As String
            Get
                ' Key 090 lies outside the consecutive run, so keys added after 018 up to 089 do
                ' not collide with it.
                Return WADText(txt.cDEFAULT, "Default")
            End Get
        End Property

    End Class
End Namespace
