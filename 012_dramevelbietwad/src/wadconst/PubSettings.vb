' Holds the application's settings as one shared default instance, reachable through AppSettings,
' plus shared flags for standalone and offline mode and a clipboard format id. The shared
' constructor sets the shared flags through initDef. Unless BExTrace.APPPrefix is "WAD", it then
' loads the default instance from the per-user "WAD" registry area with ReadSettingsFromRegistry,
' and WriteSettingsToRegistry stores most values back under the same key names. Some members are
' not really per instance: the error wait time is backed by a shared field and the technical-name
' mode lives in BExTextServices, so every instance sees one value. The RTL properties turn a
' stored preference into a direction, asking the live connection when the preference is language
' based, and ExpertMode raises an event when it changes.
Option Explicit On

#Region "Imports"
Imports System

Imports dramevel.bi.et.common.appl.Log
Imports dramevel.bi.et.common


Imports System.Diagnostics


#End Region

Namespace wadconst

''' <summary>
''' Description: Representation of the properties of the application (settings)
'''              
''' </summary>
Public Class PubSettings
    ' old properties
    Public TemplateFilePath As String 'trailing back slash
    Public BrowserPath As String
    Public HTMLEditorPath As String
    Public TemplatePrefix As String
    Public GIFPath As String
    Public GIFVersion As String
    Public DefStyleSheet As String
    Public ShowHiddenTagsMsg As Boolean
    ''' <summary>
    ''' Starts True, but ReadSettingsFromRegistry uses False as its fallback, so after a read with
    ''' no stored key it ends False; CollectionsStableIndex behaves the same way.
    ''' </summary>
    Public ShortNameProposals As Boolean = true
    Public ShowBorders As Boolean = true
    ''' <summary>
    ''' Each instance gets its own object, which loads and saves itself through LoadFromRegistry and
    ''' SaveToRegistry inside the read and write methods.
    ''' </summary>
    Public MimeSyncSettings As WADMimeSyncSettings = new WADMimeSyncSettings()
    Public UnhideHidden As Boolean = False
    Public Const MFBVisualStyle As Syncfusion.Windows.Forms.VisualStyle = Syncfusion.Windows.Forms.VisualStyle.Office2007
    Public Const MFBThemesEnabled As Boolean = false
    Public Const DMGRThemesEnabled As Boolean = True
    Public Const PMNVisualStyle As Syncfusion.Windows.Forms.VisualStyle = Syncfusion.Windows.Forms.VisualStyle.Office2007
    Public Const TabbedMDIMgrThemesEnabled As Boolean = True
    Public Const GroupBarThemesEnabled As Boolean = True
    Public Const GroupBarVisualStyle As Syncfusion.Windows.Forms.VisualStyle = Syncfusion.Windows.Forms.VisualStyle.Office2007

    Public NewTemplateSkipNewDialog As Boolean
    Public NewTemplateTypeName As String
    Public DefaultSystem As String = "BR9"
    Public DefaultIsoLang As String = "EN"

    Public ArrangeDocument as Boolean = true
    Public AutoCorrectParam as Boolean = true
    Public CorrectKeyWords as Boolean = true
    Public FewerTooltips as Boolean = true
    Public ShowInitialLayoutSelection as Boolean = false
    Public MergeTNTonLoad as Boolean = true
    Public CollectionsStableIndex as Boolean = true

    ''' <summary>
    ''' Read from the registry as an integer with fallback 0, which is TraceLevel.Off, and written
    ''' back as an integer.
    ''' </summary>
    Public TraceLevel As TraceLevel

    ''' <summary>
    ''' Backed by the shared soErrorUpdateWaitTime, so setting it on any instance, including one
    ''' made by Factory, changes the value that every instance reads.
    ''' </summary>
    Public Overridable  Property ErrorUpdateWaitTime as integer 
            get
                return soErrorUpdateWaitTime
            end Get
            Set(value as integer)
                soErrorUpdateWaitTime = value
            End Set
        End Property
    ''' <summary>
    ''' Set by initDef, where Offline is forced True whenever Standalone is True.
    ''' </summary>
    Public Shared Offline As Boolean = False
    Public Shared Standalone As Boolean = True
    Public Shared NoHTTPService As Boolean = True
    ''' <summary>
    ''' Filled by initDef with the registered format id, folded into the signed 16-bit range.
    ''' </summary>
    Public Shared SAP_HTML_Format As Integer
    protected  Shared soErrorUpdateWaitTime As integer = 2 ' in seconds
    Public MDHelpPrefix As String = "\\helpserver.example\public\wadmd070\%SYS%\%LANG%"
    Public HTMLHelpPattern As String = cHTMLHelpMSDNPattern
    Public Const cHTMLHelpMSDNPattern As String = _
        "http://msdn.microsoft.com/workshop/author/dhtml/reference/objects/%TAGNAME%.asp"
    Public Const cHTMLHelpAttributePattern As String = _
      "http://de.selfhtml.org/html/referenz/attribute.htm#%TAGNAME%"
    Public Const cHTMLHelpTagNamePattern As String = _
        "http://de.selfhtml.org/html/referenz/attribute.htm#%TAGNAME%"
    ''' <summary>
    ''' Members start at 1, so a field still holding 0 matches none of them.
    ''' </summary>
    Public Enum EnumBidiPref
        LANGUAGE = 1
        RTL = 2
        LTR = 3
    End Enum
    ''' <summary>
    ''' Neither field has an initializer. ReadSettingsFromRegistry passes the current value as the
    ''' fallback, so with no stored key both stay 0.
    ''' </summary>
    Public RTLPreferenceUI As EnumBidiPref
    Public RTLPReferenceHTML As EnumBidiPref

    Public MetaDataVersion As String = "070"
    Public ThemedDisplay As Boolean = False
    Public VisualStyle As Syncfusion.Windows.Forms.VisualStyle = Syncfusion.Windows.Forms.VisualStyle.Office2007
    Public ExportFileEncoding As String
    Public CleanUpTrace As Boolean = true
    Public CleanUpScratch As Boolean = true
    Public VersionString As String

    ''' <summary>
    ''' Runs from the shared constructor after soDEF's initializer. If it is called again later, it
    ''' writes into whichever instance AppSettings holds at that moment.
    ''' </summary>
    Public Shared Sub initDef()
        ' Boolean.Parse accepts only "True" or "False" (any case). Any other stored text throws
        ' FormatException, which makes type initialization fail.
        Standalone = Boolean.Parse(BExRegistryServices.GetApplicationSetting("Standalone", "True"))
        If Standalone Then
            Offline = True
        Else
            Offline = Boolean.Parse(BExRegistryServices.GetApplicationSetting("Offline", "False"))
        End If
        soDEF.CleanUpTrace = BExRegistryServices.RegistryGetBool("WAD", "CleanUpTrace", True)
        soDEF.CleanUpScratch = BExRegistryServices.RegistryGetBool("WAD", "CleanUpScratch", True)
        soDEF.VersionString = BExTrace.GetEntryAssemblyFileVersion
        Dim lnFormat as integer
        lnFormat =  Extern.RegisterClipboardFormat("HTML Format")
        ' Ids above 32767 become lnFormat - 65536: for example 49350 gives 65536 - 49350 = 16186,
        ' which is negated to -16186. Ids up to 32767 are kept unchanged.
        If lnFormat > 32767 Then
            SAP_HTML_Format =  65536 - lnFormat
            SAP_HTML_Format =  -SAP_HTML_Format
        else 
            SAP_HTML_Format = lnFormat
        End If
    End Sub

    ''' <summary>
    ''' Shared field initializers run before the shared constructor body, so soDEF already exists
    ''' when initDef writes into it.
    ''' </summary>
    Protected Shared soDEF As New PubSettings()

    ''' <summary>
    ''' The setter swaps the shared instance; later readers and initDef calls use the new one, while
    ''' the shared flags stay as they were.
    ''' </summary>
    Public Shared Property AppSettings As PubSettings
        Get
            Return soDEF
        End Get
        Set(ByVal value As PubSettings)
            soDEF = value
        End Set
    End Property


    ''' <summary>
    ''' initDef must run first; the instance registry read follows and is skipped when
    ''' BExTrace.APPPrefix is "WAD", leaving initializer values plus what initDef set.
    ''' </summary>
    Shared Sub New()
        initDef()
        If BExTrace.APPPrefix <> "WAD" Then
            soDEF.ReadSettingsFromRegistry()
        End If
    End Sub

    ''' <summary>
    ''' Each value comes from the registry with a fallback. Where the fallback is the field itself,
    ''' a missing key keeps the current value; otherwise the literal wins. Afterwards it derives
    ''' browser and editor paths from file associations when none is stored, normalizes the template
    ''' path and fills GIFPath.
    ''' </summary>
    Public Sub ReadSettingsFromRegistry()
        ' can't get application settings from application settings file 
        ' if registry entry exists and is not different from the default
        ' value from application settings, write from Registry 
        ' to application settings file


        DefStyleSheet = BExRegistryServices.RegistryGet("WAD", "DefStyleSheet", "")
        ' In Visual Basic, comparing a String to Nothing with = also matches an empty string, so
        ' both a missing and an empty stored value get the default stylesheet name.
        If DefStyleSheet = Nothing Then
            DefStyleSheet = "BWReports.css"
        End If
        BrowserPath = BExRegistryServices.RegistryGet("WAD", "BrowserPath", "")
        ' Always taken from the temp path helper rather than the registry, and never written back.
        TemplateFilePath = BExFileServices.GetTempPathFN()
        HTMLEditorPath =  BExRegistryServices.RegistryGet("WAD", "HTMLEditorPath", "")

        GIFVersion = BExRegistryServices.RegistryGet("WAD", "GIFVersion", "")

        ShowBorders = BExRegistryServices.RegistryGetBool("WAD", "ShowBorders", True)
        ErrorUpdateWaitTime = BExRegistryServices.RegistryGetInt("WAD", "ErrorUpdateWaitTime", 2)
        ' Goes through the ExpertMode setter, so ExpertModeChanged fires here when the stored
        ' value differs from the current one.
        ExpertMode = BExRegistryServices.RegistryGetBool("WAD", "ExpertMode", False)
        ShowHiddenTagsMsg = BExRegistryServices.RegistryGetBool("WAD", "ShowHiddenTagsMsg", False)
        ShortNameProposals = BExRegistryServices.RegistryGetBool("WAD", "SHORTNAMEPROPOSALS", False)
        ShowInitialLayoutSelection = BExRegistryServices.RegistryGetBool("WAD", "SHOWINITIALLAYOUTSELECTION", TRUE)
        DefaultSystem = BExRegistryServices.RegistryGet("WAD", "DefaultDisconnectedSysID", DefaultSystem)
        DefaultIsoLang = BExRegistryServices.RegistryGet("WAD", "DefaultDisconnectedISOLANG", "EN")
        MimeSyncSettings.LoadFromRegistry()

        ' Assigning TechNameMode writes into BExTextServices, so this read changes the display
        ' mode for the whole application, not just this instance.
        TechNameMode = CType(BExRegistryServices.RegistryGetEnum("WAD", "TECHNAMEMODE", TechNameMode.GetType(), BExTextServices.EnumDisplayKeyValueMode.TEXT), BExTextServices.EnumDisplayKeyValueMode)

        NewTemplateTypeName = BExRegistryServices.RegistryGet("WAD", "NEWTEMPLATETYPENAME", "")
        NewTemplateSkipNewDialog = BExRegistryServices.RegistryGetBool("WAD", "NEWTEMPLATESKIPNEW", False)

        '		Remove the constraint on the network path - internal hint from the strange LocalMachine key
        MDHelpPrefix = BExRegistryServices.RegistryGetHKLM("WAD", "MDHELPPREFIX", MDHelpPrefix)
        ' The machine value is read first and then passed as the fallback for the per-user value,
        ' so user beats machine, which beats the field default. HTMLHelpPattern uses the same
        ' order.
        MDHelpPrefix = BExRegistryServices.RegistryGet("WAD", "MDHELPPREFIX", MDHelpPrefix)

        HTMLHelpPattern = BExRegistryServices.RegistryGetHKLM("WAD", "HTMLHELPPATTERN", HTMLHelpPattern)
        HTMLHelpPattern = BExRegistryServices.RegistryGet("WAD", "HTMLHELPPATTERN", HTMLHelpPattern)
        FewerTooltips = BExRegistryServices.RegistryGetBool("WAD", "FEWERTOOLTIPS", FewerTooltips)

        RTLPreferenceUI = CType(BExRegistryServices.RegistryGetEnum("WAD", "RTLPREFERNCEUI", RTLPreferenceUI.GetType(), RTLPreferenceUI), EnumBidiPref)
        RTLPReferenceHTML = CType(BExRegistryServices.RegistryGetEnum("WAD", "RTLPREFERNCEHTML", RTLPReferenceHTML.GetType(), RTLPReferenceHTML), EnumBidiPref)
        MetaDataVersion = BExRegistryServices.RegistryGet("WAD", "METADATAVERSION", MetaDataVersion)

        ArrangeDocument = BExRegistryServices.RegistryGetBool("WAD", "ARRANGEDOCUMENT", ArrangeDocument)
        AutoCorrectParam = BExRegistryServices.RegistryGetBool("WAD", "AUTOCORRECTPARAM", AutoCorrectParam)
        CorrectKeyWords = BExRegistryServices.RegistryGetBool("WAD", "CORRECTKEYWORDS", CorrectKeyWords)
        CollectionsStableIndex = BExRegistryServices.RegistryGetBool("WAD", "COLLECTIONSSTABLEINDEX", FALSE)
        MergeTNTonLoad = BExRegistryServices.RegistryGetBool("WAD", "MERGETNTONLOAD", TRUE)
        ThemedDisplay = BExRegistryServices.RegistryGetBool("WAD", "THEMEDDISPLAY", ThemedDisplay)
        VisualStyle = CType(BExRegistryServices.RegistryGetEnum("WAD", "THEMEVISUALSTYLE", VisualStyle.GetType(), VisualStyle), Syncfusion.Windows.Forms.VisualStyle)

        TraceLevel = CType(BExRegistryServices.RegistryGetInt("WAD", "TraceLevel", 0), TraceLevel)

        ' Falls back to the command registered for opening HTML files. A command such as
        ' "C:\b\x.exe" -nohome is cut before the closing quote and space, and then its first
        ' character, the opening quote, is dropped, giving C:\b\x.exe. A value without quotes
        ' still loses its first character.
        If BrowserPath = "" Then
            BrowserPath =  BExRegistryServices.RegistryGetHKCR("htmlfile\shell\open\command", "", "")
            If InStr(1, BrowserPath, """ ") <> 0 Then
                BrowserPath = Left(BrowserPath, InStr(1, BrowserPath, """ ") - 1)

            End If
            ' Len used as a condition converts to Boolean, so any non-zero length counts as True
            ' and an empty result is left alone.
            If Len(BrowserPath) Then BrowserPath = Right(BrowserPath, Len(BrowserPath) - 1)
        End If

        If Not (TemplateFilePath = "") Then
            ' Appends a backslash unless the path already ends in "\" or ":". For example,
            ' "C:\Temp" becomes "C:\Temp\" while "C:" stays as it is.
            If Not (Microsoft.VisualBasic.Right(TemplateFilePath, 1) = "\") And Not (Microsoft.VisualBasic.Right(TemplateFilePath, 1) = ":") Then
                TemplateFilePath = TemplateFilePath & "\"
            End If
        End If


        ' Applies the same trimming as the browser path, trying the HTML file edit command first
        ' and then the text file edit command.
        If (HTMLEditorPath = "") Then
            HTMLEditorPath = BExRegistryServices.registryEntry("htmlfile\shell\edit\command", "", FALSE)
            If (HTMLEditorPath = "") Then
                HTMLEditorPath = BExRegistryServices.registryEntry("txtfile\shell\edit\command", "", FALSE)
            End If


            If (InStr(HTMLEditorPath, """ ") > 0) Then
                HTMLEditorPath = Left(HTMLEditorPath, InStr(HTMLEditorPath, """ ") - 1)
            End If
            If Len(HTMLEditorPath) Then HTMLEditorPath = Microsoft.VisualBasic.Right(HTMLEditorPath, Len(HTMLEditorPath) - 1)
        End If

        ' GIFPath is never read from or written to the registry, so it is filled only while it is
        ' still Nothing.
        If GIFPath = Nothing Then GIFPath = BExFileServices.GetMimePathFN()

        UnhideHidden = BExRegistryServices.RegistryGetBool("WAD", "UnhideHidden", FALSE)


        Push("Read Settings From Registry:End")
    End Sub
    ''' <summary>
    ''' Writes under the key names ReadSettingsFromRegistry reads, except that TemplateFilePath,
    ''' GIFPath, GIFVersion and UnhideHidden are not stored. MDHelpPrefix and HTMLHelpPattern go to
    ''' the per-user area, so after a save they shadow any machine value on the next read.
    ''' </summary>
    Public Sub WriteSettingsToRegistry()
        BExRegistryServices.RegistrySet("WAD", "DefStyleSheet", DefStyleSheet)

        BExRegistryServices.RegistrySet("WAD", "BrowserPath", BrowserPath)
        BExRegistryServices.RegistrySet("WAD", "HTMLEditorPath", HTMLEditorPath)

        BExRegistryServices.RegistrySet("WAD", "ShowBorders", CStr(ShowBorders))

        BExRegistryServices.RegistrySetInt("WAD", "ErrorUpdateWaitTime", ErrorUpdateWaitTime)
        BExRegistryServices.RegistrySetBool("WAD", "ExpertMode", ExpertMode)
        BExRegistryServices.RegistrySetBool("WAD", "ShowHiddenTagsMsg", ShowHiddenTagsMsg)
        BExRegistryServices.RegistrySetBool("WAD", "SHORTNAMEPROPOSALS", ShortNameProposals)
        BExRegistryServices.RegistrySetBool("WAD", "SHOWINITIALLAYOUTSELECTION", ShowInitialLayoutSelection)

        BExRegistryServices.RegistrySet("WAD", "DefaultDisconnectedSysID", DefaultSystem)
        BExRegistryServices.RegistrySet("WAD", "DefaultDisconnectedISOLANG", DefaultIsoLang)
        MimeSyncSettings.SaveToRegistry()
        BExRegistryServices.RegistrySetEnum("WAD", "TECHNAMEMODE", TechNameMode)

        BExRegistryServices.RegistrySet("WAD", "NEWTEMPLATETYPENAME", NewTemplateTypeName)
        BExRegistryServices.RegistrySetBool("WAD", "NEWTEMPLATESKIPNEW", NewTemplateSkipNewDialog)

        BExRegistryServices.RegistrySet("WAD", "MDHELPPREFIX", MDHelpPrefix)

        BExRegistryServices.RegistrySet("WAD", "HTMLHELPPATTERN", HTMLHelpPattern)
        BExRegistryServices.RegistrySetEnum("WAD", "RTLPREFERNCEHTML", RTLPReferenceHTML)
        BExRegistryServices.RegistrySetEnum("WAD", "RTLPREFERNCEUI", RTLPreferenceUI)
        BExRegistryServices.RegistrySetBool("WAD", "FEWERTOOLTIPS", FewerTooltips)

        BExRegistryServices.RegistrySet("WAD", "METADATAVERSION", MetaDataVersion)
        BExRegistryServices.RegistrySetBool("WAD", "THEMEDDISPLAY", ThemedDisplay)
        BExRegistryServices.RegistrySetEnum("WAD", "THEMEVISUALSTYLE", VisualStyle)
        BExRegistryServices.RegistrySetBool("WAD", "ARRANGEDOCUMENT", ArrangeDocument)
        BExRegistryServices.RegistrySetBool("WAD", "AUTOCORRECTPARAM", AutoCorrectParam)
        BExRegistryServices.RegistrySetBool("WAD", "CORRECTKEYWORDS", CorrectKeyWords)
        BExRegistryServices.RegistrySetBool("WAD", "COLLECTIONSSTABLEINDEX", CollectionsStableIndex)
        BExRegistryServices.RegistrySetBool("WAD", "MERGETNTONLOAD", MergeTNTonLoad)

        BExRegistryServices.RegistrySet("WAD", "ShowHiddenTagsMsg", CStr(ShowHiddenTagsMsg))
        BExRegistryServices.RegistrySetInt("WAD", "TraceLevel", TraceLevel)

    End Sub
    ''' <summary>
    ''' Goes through the property setter, so ExpertModeChanged fires on every call.
    ''' </summary>
    Public Sub ToggleExpertMode()
        ExpertMode = Not ExpertMode
    End Sub

    ''' <summary>
    ''' Delegates to BExTextServices; the resulting mode shows through TechNameMode on every
    ''' instance.
    ''' </summary>
    Public Sub ToggleTechNameMode()
        BExTextServices.toggleDisplayKeyValueMode()
    End Sub

    ''' <summary>
    ''' True for BOTH or TECHNAME, and False for any other mode such as TEXT.
    ''' </summary>
    Public ReadOnly Property BoolTechNameMode() As Boolean
        get
            Return (TechNameMode = BExTextServices.EnumDisplayKeyValueMode.BOTH) _
               OrElse (TechNameMode = BExTextServices.EnumDisplayKeyValueMode.TECHNAME)
        End Get
     End Property
    ''' <summary>
    ''' Has no backing field; it reads and writes BExTextServices.DisplayKeyValueMode, which all
    ''' instances share.
    ''' </summary>
    Public Property TechNameMode() As BExTextServices.EnumDisplayKeyValueMode
        Get
             Return BExTextServices.DisplayKeyValueMode
        End Get
        Set(ByVal value as BExTextServices.EnumDisplayKeyValueMode)
             BExTextServices.DisplayKeyValueMode=value
        End Set
    End Property

    ''' <summary>
    ''' Returns False without asking the connection when CommunicationFactory reports no connection,
    ''' so a language-based preference means left to right while offline.
    ''' </summary>
    Private Function isRTLLang() As Boolean
        If dramevel.bi.et.Communication.CommunicationFactory.Connected Then
            Return dramevel.bi.et.Communication.CommunicationFactory.SAPConnection.BWisRTLLanguage
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' LANGUAGE asks isRTLLang, while LTR and RTL are fixed. A value matching no Case, including
    ''' the initial 0, falls off the end and returns False, the Boolean default.
    ''' </summary>
    Public ReadOnly  Property RTLUI as Boolean
        get
            Select case RTLPreferenceUI 
                Case EnumBidiPref.LANGUAGE
                    Return isRTLLang()
                Case EnumBidiPref.LTR
                    Return false
                Case  EnumBidiPref.RTL
                    Return  True
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Uses the same mapping as RTLUI, driven by RTLPReferenceHTML.
    ''' </summary>
    Public ReadOnly Property RTLHTML() As Boolean
        get
            Select Case RTLPReferenceHTML 
                Case EnumBidiPref.LANGUAGE
                    Return isRTLLang()
                Case EnumBidiPref.LTR
                    Return false
                Case EnumBidiPref.RTL
                    Return true
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns a fresh instance holding only field initializer values. It reads no registry and
    ''' does not replace AppSettings, yet it still shares the values backed by shared state.
    ''' </summary>
    Public Shared Function Factory() As PubSettings
        Return New PubSettings()
    End Function
    ''' <summary>
    ''' Raised by the ExpertMode setter with Nothing as the event arguments.
    ''' </summary>
    Public Event ExpertModeChanged(ByVal eSender As Object, ByVal eArgs As System.EventArgs)
    Private mExpertMode AS Boolean = False
    Public Property ExpertMode as Boolean
        Get
            Return mExpertMode
        End Get
        Set(Value As Boolean)
            ' Because of this check, assigning the current value raises no event.
            If Value <> mExpertMode Then 
                mExpertMode = Value
                RaiseEvent ExpertModeChanged(Me, nothing)
            END If
        END Set
    END Property

    Public DebugMode as boolean=false
    Public CompactDisplay  As Boolean = true

End Class
End Namespace
