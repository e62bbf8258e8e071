' Hosts the chart designer control in a dialog that edits the chart settings stored in a web
' item's XML node. MaintainChart is the entry point: it sets the item and library nodes, which
' parses their CHART_CUSTOMIZING parameter into ChartBlobInfo objects. It then reshapes the
' legend, axis title and axis unit parameters into the flat form the dialog edits, and calls Run,
' which picks a starting blob, configures the control and shows it modally. Finish or a Yes on the
' close prompt calls CopyChartDataFromOCXToWADData, which writes the control's customizing and
' simple attributes back into the item node. After Run, MaintainChart folds the flat parameters
' back into their composite form on Ok, or restores the originals otherwise; the shared
' mLegendTypeElement carries the original legend type between those steps.
Option Strict Off
Option Explicit On

Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.wad.pageobjects
Imports dramevel.bi.et.wad.wadconst
Imports dramevel.bi.et.wad.WADServices

Partial Public Class WADfChartControlHost
	Inherits dramevel.bi.et.wad.ui.Forms.Form
	

	''' <summary>
	''' Registers a default instance as well as building the form. When DefInstance's getter is
	''' constructing (m_InitializingDefInstance is True), that new instance becomes the default.
	''' Otherwise only an instance of the assembly's start-up type is taken. Any exception from the
	''' entry-point lookup is swallowed so construction always reaches InitializeComponent; for
	''' example, Assembly.EntryPoint is Nothing for a library assembly.
	''' </summary>
	Public Sub New()
		MyBase.New()
		' An existing default instance is never replaced from here; only the DefInstance setter
		' can replace it.
		If m_vb6FormDefInstance Is Nothing Then
			If m_InitializingDefInstance Then
				m_vb6FormDefInstance = Me
			Else
				Try
					'For the start-up form, the first instance created is the default instance.
					If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
						m_vb6FormDefInstance = Me
					End If
				Catch
				End Try
			End If
		End If
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	
	'UPGRADE_NOTE: DefInstance wird nicht mehr aktualisiert. Klicken Sie hier, um weitere Informationen zu erhalten: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
	Private Shared m_vb6FormDefInstance As WADfChartControlHost
	''' <summary>
	''' True only while DefInstance's getter runs New. The constructor then registers itself without
	''' consulting the entry point.
	''' </summary>
	Private Shared m_InitializingDefInstance As Boolean
	''' <summary>
	''' Creates the instance lazily, and creates it again when the last default form was disposed,
	''' for example after Close. The getter therefore never returns a disposed form. The setter only
	''' swaps the reference.
	''' </summary>
	Public Shared Property DefInstance() As WADfChartControlHost
		Get
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				' The flag is set around New so the constructor's own check stores the same
				' instance that the getter returns.
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New WADfChartControlHost()
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set
			m_vb6FormDefInstance = Value
		End Set
	End Property


	
	''' <summary>
	''' Sets the item blob directly, without XML parsing. A later ItemTagNode assignment overwrites
	''' it with a freshly parsed blob.
	''' </summary>
	Public WriteOnly Property ChartBlobItem() As ChartBlobInfo
		Set(ByVal Value As ChartBlobInfo)
			mChartBlobItem = Value
		End Set
	End Property
	''' <summary>
	''' Storing the library node also parses its CHART_CUSTOMIZING parameter into mChartBlobLibrary.
	''' Run relies on both node setters having been called first. A Nothing node still yields a blob
	''' object, but its pNode is Nothing.
	''' </summary>
	Public WriteOnly Property LibItemTagNode() As System.Xml.XmlElement
		Set(ByVal Value As System.Xml.XmlElement)
			mLibItemTagNode = Value
			' getChartBlob never returns Nothing, so IsValidChartBLob later decides validity only
			' from pNode.
			mChartBlobLibrary = getChartBlob(mLibItemTagNode)
		End Set
	End Property
	''' <summary>
	''' Same as LibItemTagNode, but for the item itself. mItemTagNode is also the element that every
	''' parameter read and write in this class targets, so it must be set before Run.
	''' </summary>
	Public WriteOnly Property ItemTagNode() As System.Xml.XmlElement
		Set(ByVal Value As System.Xml.XmlElement)
			mItemTagNode = Value
			mChartBlobItem = getChartBlob(mItemTagNode)
		End Set
	End Property
	''' <summary>
	''' Sets the library blob directly, bypassing LibItemTagNode parsing.
	''' </summary>
	Public WriteOnly Property ChartBlobLibrary() As ChartBlobInfo
		Set(ByVal Value As ChartBlobInfo)
			mChartBlobLibrary = Value
		End Set
	End Property

	''' <summary>
	''' Pulls the edited state back out of the control and writes it into mItemTagNode. The full
	''' customizing becomes mChartBlob and the CHART_CUSTOMIZING parameter. Then sixteen simple
	''' attributes are each read from the control, merged by pm and written back as bi:param
	''' elements. It depends on Run having set mChartBlob and created pm, so it is only reached from
	''' the open dialog, through Finish or the close prompt's Yes.
	''' </summary>
	Private Sub CopyChartDataFromOCXToWADData()
		Log.Push("ChartFormN:CopyChartDataFromOCXToWADData Enter")
		' Stores the current wizard mode. Run reads this key (default True) to decide whether the
		' next session starts in the wizard or in refine mode.
		BExRegistryServices.RegistrySetBool("WAD", "CDEnterInDesigerMode", mWizardActive)
		
		' Diagnostic path, active only when the registry trace switch is on: the customizing is
		' also handed to the save routine under a fixed default name.
		If BExRegistryServices.RegistryGetBool("WAD", "CDTraceCD", False) Then
			mnuFileSaveCustomizing("c:\chart_customizing_post.xml")
		End If
		Dim bCustomizing() As Byte
		' The control returns UTF-8 bytes. Decoding them and reparsing keeps only the document
		' element's OuterXml, so the stored blob holds the bare customizing element without any
		' XML declaration.
		bCustomizing = ocxChartControl.GetCustomizing(False, "utf-8", True)
		Dim utf8Encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding
        Dim encodedString As String = utf8Encoding.GetString(bCustomizing)
        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.LoadXml(encodedString)
        Dim lCustomizing As String = xmlDoc.DocumentElement.OuterXml
		ChartGetProperty("GlobalSettings|ChartType")
		
        ' mChartBlob is the blob Run chose; it may be the item's own blob or a clone of the
        ' library's. Its node is replaced with the freshly parsed customizing, and it is flagged
        ' Changed and Used. The series and category counts are refreshed from the control.
        With mChartBlob
            Dim xDocument As New dramevel.bi.et.common.BExXMLServices.BExXMLDoc
            xDocument.LoadXml(lCustomizing)
            .pNode = xDocument.DocumentElement
            .Changed = True
            .NumOfDatapoints = ocxChartControl.DataCategoryCount
            .NumOfSeries = ocxChartControl.DataSeriesCount
            Log.Push("ChartFormN Read DataCategoryCount= " & CInt(.NumOfDatapoints) & " and Num of Series=" & CInt(.NumOfSeries))
            .Used = True
        End With
        ' CBool("False") evaluates to False, so as at the start of this method the dump only
        ' happens when the trace switch is explicitly on.
        If BExRegistryServices.RegistryGetBool("WAD", "CDTraceCD", CBool("False")) Then
            DumpTrace(mChartBlob, "c:\chart_post_data.dat")
        End If
        ' Only written when an item node exists. setChartBlob removes the CHART_CUSTOMIZING
        ' parameter instead when pNode is Nothing, but here pNode was just set.
        If Not (mItemTagNode Is Nothing) Then
            setChartBlob(mItemTagNode, mChartBlob)
        End If

        ' Each init registers one WAD attribute together with what the control now shows.
        ' ChartGetPropertySafe falls back to the attribute's current WAD value (item, then
        ' library, else empty) when the control raises an error for that property path. A property
        ' the control cannot report therefore keeps its stored value instead of being cleared.
        pm.init("TITLE", True, ChartGetPropertySafe("Title|Caption", getChartAttrib("TITLE")))
		pm.init("SUBTITLE", True, ChartGetPropertySafe("Subtitle|Caption", getChartAttrib("SUBTITLE")))
		pm.init("TITLE_VALUE_AXIS", True, ChartGetPropertySafe("ValueAxis.Title|Caption", getChartAttrib("TITLE_VALUE_AXIS")))
		pm.init("UNIT_VALUE_AXIS", True, ChartGetPropertySafe("ValueAxis.Unit|Caption", getChartAttrib("UNIT_VALUE_AXIS")))
		pm.init("TITLE_CATEGORY_AXIS", True, ChartGetPropertySafe("CategoryAxis.Title|Caption", getChartAttrib("TITLE_CATEGORY_AXIS")))
		pm.init("UNIT_CATEGORY_AXIS", True, ChartGetPropertySafe("CategoryAxis.Unit|Caption", getChartAttrib("UNIT_CATEGORY_AXIS")))
		
		' Secondary value and category axes follow the same pattern as the primary ones above.
		pm.init("TITLE_SEC_VALUE_AXIS", True, ChartGetPropertySafe("ValueAxisSec.Title|Caption", getChartAttrib("TITLE_SEC_VALUE_AXIS")))
		pm.init("UNIT_SEC_VALUE_AXIS", True, ChartGetPropertySafe("ValueAxisSec.Unit|Caption", getChartAttrib("UNIT_SEC_VALUE_AXIS")))
		pm.init("TITLE_SEC_CATEGORY_AXIS", True, ChartGetPropertySafe("CategoryAxisSec.Title|Caption", getChartAttrib("TITLE_SEC_CATEGORY_AXIS")))
		pm.init("UNIT_SEC_CATEGORY_AXIS", True, ChartGetPropertySafe("CategoryAxisSec.Unit|Caption", getChartAttrib("UNIT_SEC_CATEGORY_AXIS")))
		
		' The chart type and legend position come out in the control's vocabulary.
		' RaiseEvent_SimpleAttribChanged passes them through the conversion helpers before they
		' are stored.
		pm.init("CHART_TYPE", True, ChartGetPropertySafe("GlobalSettings|ChartType", getChartAttrib("CHART_TYPE")))
		pm.init("TITLE_LEGEND", True, ChartGetPropertySafe("Legend|Caption", getChartAttrib("TITLE_LEGEND")))
		pm.init("LEGEND_VISIBLE", True, ChartGetPropertySafe("Legend|Visibility", getChartAttrib("LEGEND_VISIBLE")))
		pm.init("LEGEND_POSITION", True, ChartGetPropertySafe("Legend|Position", getChartAttrib("LEGEND_POSITION")))
		' LEGEND_ONLY and LEGEND_ALIGNMENT are read back here but are not among the properties Run
		' pushes into the control. MixChartNodesAfterEdit_LegendType later uses LEGEND_ALIGNMENT
		' and discards LEGEND_ONLY.
		pm.init("LEGEND_ONLY", True, ChartGetPropertySafe("Layout|LegendOnly", getChartAttrib("LEGEND_ONLY")))
		pm.init("LEGEND_ALIGNMENT", True, ChartGetPropertySafe("Legend|Alignment", getChartAttrib("LEGEND_ALIGNMENT")))
		
		' Merging must happen after every init call and before any getResultParameter call below,
		' because the results are only read from the merger.
		pm.mergeParameters(False)
		
		' Writes each merged result into mItemTagNode in turn. All sixteen attributes registered
		' above are written here, so adding an attribute needs both an init line and a line here.
		RaiseEvent_SimpleAttribChanged("TITLE", pm.getResultParameter("TITLE"), "")
		RaiseEvent_SimpleAttribChanged("SUBTITLE", pm.getResultParameter("SUBTITLE"), "")
		RaiseEvent_SimpleAttribChanged("TITLE_VALUE_AXIS", pm.getResultParameter("TITLE_VALUE_AXIS"), "")
		RaiseEvent_SimpleAttribChanged("UNIT_VALUE_AXIS", pm.getResultParameter("UNIT_VALUE_AXIS"), "")
		RaiseEvent_SimpleAttribChanged("TITLE_CATEGORY_AXIS", pm.getResultParameter("TITLE_CATEGORY_AXIS"), "")
		RaiseEvent_SimpleAttribChanged("UNIT_CATEGORY_AXIS", pm.getResultParameter("UNIT_CATEGORY_AXIS"), "")
		
		RaiseEvent_SimpleAttribChanged("TITLE_SEC_VALUE_AXIS", pm.getResultParameter("TITLE_SEC_VALUE_AXIS"), "")
		RaiseEvent_SimpleAttribChanged("UNIT_SEC_VALUE_AXIS", pm.getResultParameter("UNIT_SEC_VALUE_AXIS"), "")
		RaiseEvent_SimpleAttribChanged("TITLE_SEC_CATEGORY_AXIS", pm.getResultParameter("TITLE_SEC_CATEGORY_AXIS"), "")
		RaiseEvent_SimpleAttribChanged("UNIT_SEC_CATEGORY_AXIS", pm.getResultParameter("UNIT_SEC_CATEGORY_AXIS"), "")
		
		RaiseEvent_SimpleAttribChanged("CHART_TYPE", pm.getResultParameter("CHART_TYPE"), "")
		RaiseEvent_SimpleAttribChanged("TITLE_LEGEND", pm.getResultParameter("TITLE_LEGEND"), "")
		RaiseEvent_SimpleAttribChanged("LEGEND_POSITION", pm.getResultParameter("LEGEND_POSITION"), "")
		RaiseEvent_SimpleAttribChanged("LEGEND_VISIBLE", pm.getResultParameter("LEGEND_VISIBLE"), "")
		RaiseEvent_SimpleAttribChanged("LEGEND_ONLY", pm.getResultParameter("LEGEND_ONLY"), "")
		RaiseEvent_SimpleAttribChanged("LEGEND_ALIGNMENT", pm.getResultParameter("LEGEND_ALIGNMENT"), "")
		On Error Resume Next
		On Error GoTo 0
		Log.Push("ChartFormN:CopyChartDataFromOCXToWADData Leave")
	End Sub
	
	''' <summary>
	''' Writes one attribute into mItemTagNode as a bi:param. A canonic string is split into tokens
	''' and stored as child content, and the value attribute is removed. A plain string goes into
	''' the value attribute, and the param's first child is dropped. When iValue is Nothing, the
	''' item node is left unchanged.
	''' </summary>
	Private Sub RaiseEvent_SimpleAttribChanged(ByVal iAttrNAme As String, ByVal iValue As String, ByVal iOut As String)
		Log.Debug.Assert(Not (mItemTagNode Is Nothing), "No information provided", "")
		' Convert the legend position values from WAD to Model
		If iAttrNAme = "LEGEND_POSITION" Then WADChartUtilities.ConvertLegendpositionFromChartDesigner2WAD(iValue)
		If iAttrNAme = "CHART_TYPE" Then WADChartUtilities.ConvertCharttypeFromChartDesigner2WAD(iValue)
		If Not iValue Is Nothing Then
			' The canonic-string test decides whether the value is stored as token content under
			' the param or as a plain attribute.
			If WADBiTextNodes.isCanonicString(iValue) Then
				Dim lTokens() As String
				lTokens = WADChartUtilities.getTokens(iValue)
				Dim attrNodes As System.Xml.XmlNode
				' The attribute name is spliced into a quoted XPath literal, so it must not
				' contain an apostrophe. All callers here pass fixed upper-case names.
				attrNodes = mItemTagNode.SelectSingleNode("bi:param[@name='" & iAttrNAme & "']", BINamespaceManager.xmlnsmgr)
				If Not (attrNodes Is Nothing) Then
					' update the param element
					If attrNodes.HasChildNodes Then
						WADChartUtilities.update(attrNodes, lTokens)
					Else
						WADChartUtilities.insert(attrNodes, lTokens)
					End If
					' After the tokens are in place, the value attribute is removed so the child
					' content is the only value the param carries.
					CType(attrNodes, System.Xml.XmlElement).RemoveAttribute("value")
				Else
					' No param exists yet. setParameter with Nothing is relied on to create the
					' element, which is then looked up again to receive the tokens.
					WADsBIXDoc.Simple.setParameter(mItemTagNode, iAttrNAme, Nothing)
					Dim lParamNode As System.Xml.XmlNode
					lParamNode = mItemTagNode.SelectSingleNode("bi:param[@name='" & iAttrNAme & "']", BINamespaceManager.xmlnsmgr)
					WADChartUtilities.insert(lParamNode, lTokens)
					CType(lParamNode, System.Xml.XmlElement).RemoveAttribute("value")
				End If
			Else
				' Plain value: setParameter stores it as the value attribute. Then only the first
				' child, typically token content from an earlier canonic value, is removed; any
				' further children stay.
				WADsBIXDoc.Simple.setParameter(mItemTagNode, iAttrNAme, iValue)
				Dim lParamNode As System.Xml.XmlNode
				lParamNode = mItemTagNode.SelectSingleNode("bi:param[@name='" & iAttrNAme & "']", BINamespaceManager.xmlnsmgr)
				If lParamNode.HasChildNodes Then
					Dim lTextNode As System.Xml.XmlNode
					lTextNode = lParamNode.FirstChild
					lParamNode.RemoveChild(lTextNode)
				End If
			End If
		End If
	End Sub
	
	''' <summary>
	''' Returns the attribute's current WAD value: the item's own parameter, else the library
	''' item's, else an empty string. %NV% marks "no value" in the library lookup. For example, if
	''' the item lacks TITLE and the library has "Sales", the result is "Sales"; if neither has it,
	''' the result is "".
	''' </summary>
	Private Function getChartAttrib(ByVal iAttrName As String) As String
		Log.Debug.Assert(Not (mItemTagNode Is Nothing), "No information provided", "")
		Dim l_value As Object
		' The library value is computed first and passed as the default, so the library node is
		' consulted on every call even when the item has the parameter.
		l_value = WADsBIXDoc.Simple.getParameterValueOrDefault(mItemTagNode, iAttrName, WADsBIXDoc.GetParamValue(mLibItemTagNode, iAttrName, "%NV%"))
		If l_value = "%NV%" Then
			getChartAttrib = ""
		Else
			getChartAttrib = l_value
		End If
	End Function


    ''' <summary>
    ''' Prepares and shows the modal editor and returns the dialog result, or Cancel when the launch
    ''' is refused or aborted. The order matters. It picks the blob, fixes its counts, initialises
    ''' the dialog once, configures the control, creates data before loading the customizing,
    ''' creates pm and pushes WAD attributes, reconciles legend alignment, and finally selects
    ''' wizard or refine mode. Each return path releases the State.Busy taken at the start.
    ''' </summary>
    Public Function Run() As MsgBoxResult

        State.Busy([Call].UIControl, Me.Text, Nothing)

        Log.Push("ChartFormN Activate 1")
		
		' The version is compared as text, so the check is lexical rather than numeric. Below the
		' minimum the user is told, and Run returns Cancel without showing the form.
		If ChartGetProperty("Control|Version") < "6205.5.39.0" Then
        	Dim bcv As String
			bcv = ChartGetProperty("Control|Version")
        	Message.MsgBox("Please install the minimum required Chart Control Version 6205.5.39.0 (You may run sapbexc.xla to obtain the current version).", MsgBoxStyle.OkOnly, Nothing)
    	    Log.Push("ChartFormN Launch Refused, bad chart version " & bcv)
	        State.Free()
	        Run = MsgBoxResult.Cancel
	        Exit Function
		End If
        ' Get new tag node and remember initial WAD legend type
        Dim lLegendTypeTemp As System.Xml.XmlElement
        ' LEGEND_TYPE_TEMP was appended by MixChartNodesBeforeEdit_LegendType before Run and holds
        ' the legend type from before editing. It is removed later in Run, or in RunExitProcedure
        ' on abort, so it is not left in the item.
        lLegendTypeTemp = mItemTagNode.SelectSingleNode("bi:param[@name='LEGEND_TYPE_TEMP']", BINamespaceManager.xmlnsmgr)
        Dim lStoredLegendType As String
        lStoredLegendType = "%NV%"
        Dim lLibItemMode As Boolean
        Dim lWP As String
        ' An element edited as a library item itself carries islibitem="true" and never gets the
        ' reuse question below.
        lLibItemMode = (mItemTagNode.GetAttribute("islibitem") = "true")
        ' An item that references a reusable web item and is not itself a library item must choose
        ' whose customizing to start from. Note that And evaluates both operands.
        If mItemTagNode.HasAttribute("webitem") And (Not lLibItemMode) Then
            lWP = WADR3Text.WADText("A12", "Editing Cutomizing of Reusable Web Item")

            Dim lMsg As String
            lMsg = WADR3Text.WADText("921", "This Chart Web Item is based on a Reusable Web Item.") & vbNewLine
            lMsg = lMsg & vbNewLine & WADR3Text.WADText("A32", "If you are attempting to change the local chart customizing press 'Yes'")
            lMsg = lMsg & vbNewLine & WADR3Text.WADText("A33", "If you want to affect other Web Templates using this Reusable Web Item press 'No'")
            lMsg = lMsg & vbNewLine & WADR3Text.WADText("A34", "and change the customizing of the Reusable Web Item editing it in Reusable Web Items area.")

            ' Decision table. If the item already has its own customizing, that is used without
            ' asking. Otherwise the user is asked: Yes starts from a clone of the library
            ' customizing, or from the empty item blob when the library has none, and No aborts
            ' with Cancel.
            If IsValidChartBLob(mChartBlobLibrary) Then
                If IsValidChartBLob(mChartBlobItem) Then
                    mChartBlob = mChartBlobItem
                Else
                    Dim lAns As MsgBoxResult
                    lAns = Message.QuestionYesNo(lWP, lMsg)
                    Select Case lAns
                        Case MsgBoxResult.Yes
                            'Item Data To be reused
                            mChartBlob = mChartBlobLibrary.Clone
                        Case MsgBoxResult.No
                            RunExitProcedure(lLegendTypeTemp)
                            State.Free()
                            Run = MsgBoxResult.Cancel
                            Exit Function
                        Case Else
                            ' QuestionYesNo is expected to return only Yes or No. Any other result
                            ' is logged, and Run continues with whatever mChartBlob already holds.
                            Log.Trace.Fail("not supported", "")
                    End Select
                End If
            ElseIf IsValidChartBLob(mChartBlobItem) Then
                mChartBlob = mChartBlobItem
            Else
                Dim lAns As MsgBoxResult
                lAns = Message.QuestionYesNo(lWP, lMsg)
                Select Case lAns
                    Case MsgBoxResult.Yes
                        mChartBlob = mChartBlobItem
                    Case MsgBoxResult.No
                        RunExitProcedure(lLegendTypeTemp)
                        State.Free()
                        Run = MsgBoxResult.Cancel
                        Exit Function
                    Case Else
                        Log.Trace.Fail("not supported", "")
                End Select
            End If
        Else
            ' Items that do not reference a reusable item always edit their own blob, even when it
            ' has no customizing yet.
            mChartBlob = mChartBlobItem
        End If



        ' lLocalOK means the chosen blob has parsed customizing XML whose ids can be counted.
        Dim lLocalOK As Boolean
        lLocalOK = False
        If mChartBlob.pNode Is Nothing Then
            lLocalOK = False
        Else
            lLocalOK = True
        End If

        If lLocalOK Then
            Dim lNumPoints As Integer
            ' Counts are taken from the customizing itself, from every cc:Series or cc:Point with
            ' an id anywhere in the document, since the XPath starts with //. For example, 3
            ' series ids and 12 point ids while the control reports 10 categories give NumOfSeries
            ' 3 and NumOfDatapoints 12. With no point ids, the control's category count is used.
            ' CShort throws OverflowException above 32767.
            lNumPoints = mChartBlob.pNode.SelectNodes("//cc:Series[@id]", BINamespaceManager.xmlnsmgr).Count
            mChartBlob.NumOfSeries = CShort(lNumPoints)
            lNumPoints = mChartBlob.pNode.SelectNodes("//cc:Point[@id]", BINamespaceManager.xmlnsmgr).Count
            If lNumPoints <> 0 Then
                If ocxChartControl.DataCategoryCount <> lNumPoints Then
                    mChartBlob.NumOfDatapoints = CShort(lNumPoints)
                Else
                    mChartBlob.NumOfDatapoints = ocxChartControl.DataCategoryCount
                End If
            Else
                mChartBlob.NumOfDatapoints = ocxChartControl.DataCategoryCount
            End If
        Else
            ' Without customizing, only the data point count is taken from the control;
            ' NumOfSeries keeps whatever the blob already holds.
            mChartBlob.NumOfDatapoints = ocxChartControl.DataCategoryCount
        End If

		' InitDialog acutally should be called on prelaod. But some procedure require On to exist
		If Not onceInit Then
			Log.Push("ChartFormN pre init Dialog")
			' onceInit makes repeated Run calls on the same instance, for example through
			' DefInstance, initialise the dialog only once.
			BExGlobal.InitDialog(Me, Nothing, True, True, False, False)
			Log.Push("ChartFormN post init Dialog")
			onceInit = True
		End If
		
		' Captions come from the text pool with English fallbacks. The Help button is hidden but
		' still gets its tooltip.
		Text = BExTextPool.R3Text("ID_DLG_PUB_GRAFITTICHART_TITLE", "Edit chart")
		cmdFinish.Text = BExTextPool.R3Text("ID_DLG_FINISH", "Finish")
		cmdToggle.Text = BExTextPool.R3Text("ID_DLG_REFINE", "Refine")
		cmdNext.Text = BExTextPool.R3Text("ID_DLG_NEXT", "Next >")
		cmdBack.Text = BExTextPool.R3Text("ID_DLG_BACK", "< Back")
		cmdCancel.Text = BExTextPool.R3Text("ID_DLG_CANCEL", "Cancel")
		cmdHelp.Text = BExTextPool.R3Text("ID_WP_MNU_HELP", "Help")
		cmdHelp.Visible = False
		ToolTip1.SetToolTip(cmdHelp, BExTextPool.R3Text("ID_WP_MNU_HELP", "Help"))

		' Trace switches may replace the chosen blob's node from a file and dump it, both before
		' anything is sent to the control.
		If BExRegistryServices.RegistryGetBool("WAD", "CDTraceLoadCD", False) Then
			LoadTrace(mChartBlob, "c:\chart_load_pre_data.dat")
		End If
		If BExRegistryServices.RegistryGetBool("WAD", "CDTraceCD", False) Then
			DumpTrace(mChartBlob, "c:\chart_pre_data.dat")
		End If

		Log.Push("ChartFormN:Run pre Set TemplatesFilePath")

        ' A server release of 720 or higher also selects customizing version 2.1. An empty release
        ' skips that check, and a non-numeric one makes Convert.ToInt32 throw FormatException.
        ocxChartControl.SetProperty("Control", "UseNewCustomizing", "true")
        If CommunicationFactory.SAPConnection.ServerRelease <> "" Then
            If Convert.ToInt32(CommunicationFactory.SAPConnection.ServerRelease) >= 720 Then
                ocxChartControl.SetProperty("Control", "CustomizingVersion", "2.1")
            End If
        End If

		' The colour palette is always forced to Tradeshow before the customizing is applied, so a
		' palette stored in the customizing loaded below can take its place.
		ocxChartControl.SetProperty("GlobalSettings", "ColorPalette", "Tradeshow")

		Log.Push("ChartFormN:Run pre Set Language")

        ' The control language follows the server connection's language, with EN as the fallback
        ' for an empty value.
        setChartLanguage()

		Log.Push("ChartFormN:Set Run pre HideProperteis/HidePoints")
		' These control settings only shape the designer's UI: listed property groups are hidden,
		' points are hidden, and chart types outside the list cannot be chosen.
		ocxChartControl.SetProperty("Control", "HideProperties", "Extension|VariableCategories|Label|CuID|CenteredPointCu")
		ocxChartControl.SetProperty("Control", "HidePoints", "true")
		Log.Push("ChartFormN:Run pre set Data")
		
		Log.Push("ChartFormN:Run pre Restrict Types")

        ocxChartControl.RestrictChartTypes("Lines|StackedLines|Profiles|StackedProfiles|" + _
                                           "Bars|StackedBars|Columns|StackedColumns|" + _
                                           "Area|StackedArea|ProfileArea|StackedProfileArea|" + _
                                           "Pie|Doughnut|SplitPie|" + _
                                           "Polar|Radar|StackedRadar|" + _
                                           "Scatter|TimeScatter|Speedometer|Portfolio|" + _
                                           "Histogram|Gantt|MTA|" + _
                                           "SmartMap|DeltaChart")

        Log.Push("ChartFormN:Run pre set Data")
        Log.Push("ChartFormN:Create Data  NumDP=" & CInt(mChartBlob.NumOfDatapoints) & " Series=" & CInt(mChartBlob.NumOfSeries))
        ' Data slots are created with the counts fixed above before SetCustomizing, so the
        ' customizing is applied to a data set of matching size.
        ocxChartControl.CreateData(mChartBlob.NumOfSeries, mChartBlob.NumOfDatapoints)

		Log.Push("ChartFormN:Run pre set Customizing Data")
		If Not (mChartBlob.pNode Is Nothing) Then
			Dim encodedCustomizingContent As String
			' The customizing markup goes through an entity conversion helper and is prefixed with
			' a UTF-8 declaration before being handed to the control as a string. A blob without
			' customizing leaves the control with its defaults.
			encodedCustomizingContent = WADHTMLEntities.UCChars2UCNumberEntities(mChartBlob.pNode.OuterXml)
			Dim nCustomizing As String
			nCustomizing = "<?xml version=""1.0"" encoding=""utf-8""?>" & encodedCustomizingContent
			ocxChartControl.SetCustomizing(nCustomizing)
		End If
		' initialize the parameter Merger object - gives the object a Wad and Lib Item Node reference
		pm = New WADChartParameterMerger(mItemTagNode, mLibItemTagNode)

        ' Pushes the fourteen WAD attributes into the control on top of the loaded customizing.
        ' The WAD values win over those inside the blob. Errors are swallowed per property by
        ' ChartSetProperty, so an unknown property keeps the customizing's value. LEGEND_ONLY and
        ' LEGEND_ALIGNMENT are not pushed; alignment is reconciled below instead.
        ChartSetProperty("Title|Caption", pm.getCdParameter("TITLE"))
		ChartSetProperty("Subtitle|Caption", pm.getCdParameter("SUBTITLE"))
		ChartSetProperty("ValueAxis.Title|Caption", pm.getCdParameter("TITLE_VALUE_AXIS"))
		ChartSetProperty("ValueAxis.Unit|Caption", pm.getCdParameter("UNIT_VALUE_AXIS"))
		ChartSetProperty("CategoryAxis.Title|Caption", pm.getCdParameter("TITLE_CATEGORY_AXIS"))
		ChartSetProperty("CategoryAxis.Unit|Caption", pm.getCdParameter("UNIT_CATEGORY_AXIS"))
		
		ChartSetProperty("ValueAxisSec.Title|Caption", pm.getCdParameter("TITLE_SEC_VALUE_AXIS"))
		ChartSetProperty("ValueAxisSec.Unit|Caption", pm.getCdParameter("UNIT_SEC_VALUE_AXIS"))
		ChartSetProperty("CategoryAxisSec.Title|Caption", pm.getCdParameter("TITLE_SEC_CATEGORY_AXIS"))
		ChartSetProperty("CategoryAxisSec.Unit|Caption", pm.getCdParameter("UNIT_SEC_CATEGORY_AXIS"))
		
		ChartSetProperty("GlobalSettings|ChartType", pm.getCdParameter("CHART_TYPE"))
		ChartSetProperty("Legend|Caption", pm.getCdParameter("TITLE_LEGEND"))
		ChartSetProperty("Legend|Position", pm.getCdParameter("LEGEND_POSITION"))
		ChartSetProperty("Legend|Visibility", pm.getCdParameter("LEGEND_VISIBLE"))

        If lLegendTypeTemp Is Nothing Then
            Log.Trace.Fail("Nothing?", "")

        Else
            ' Reads the legend type recorded before editing, then removes the temporary parameter
            ' so it is not written back with the item. A failed removal is only logged.
            lStoredLegendType = BExXMLServices.BExXMLShared.ParseAttrStringVal(lLegendTypeTemp, "value", "%NV%")
            Try
                mItemTagNode.RemoveChild(lLegendTypeTemp)
            Catch exp As Exception
                Log.Trace.Exception(exp, Nothing)
            End Try
        End If


        Dim lLegendAlig As String
        Dim lLegendVisi As String

        ' Keeps the control's legend-only mode in line with the legend type recorded before
        ' editing. For example, if the control shows OnlyLegend but the type was LEGEND_POSITION,
        ' alignment becomes ToPlotArea; if the type was LEGEND_ONLY and the control shows
        ' ToPlotArea, it becomes OnlyLegend. If either property cannot be read (%NV%), nothing is
        ' changed.
        lLegendAlig = ChartGetPropertySafe("Legend|Alignment", "%NV%")
        lLegendVisi = ChartGetPropertySafe("Legend|Visibility", "%NV%")

        If lLegendAlig = "%NV%" Or lLegendVisi = "%NV%" Then
            Log.Trace.Fail("%NV%", "")

        ElseIf (lLegendAlig = "OnlyLegend") AndAlso (lStoredLegendType <> "LEGEND_ONLY") Then
            ChartSetProperty("Legend|Alignment", "ToPlotArea")
        ElseIf (lLegendAlig <> "OnlyLegend") AndAlso (lStoredLegendType = "LEGEND_ONLY") Then
            ChartSetProperty("Legend|Alignment", "OnlyLegend")
        End If

		Dim lWizardActive As Boolean
		mWizardPage = 1
		' Starts in the mode saved at the last close (default wizard). A chart without customizing
		' always starts in the wizard on page 1.
		lWizardActive = BExRegistryServices.RegistryGetBool("WAD", "CDEnterInDesigerMode", True)
		
		If mChartBlob Is Nothing Then
			lWizardActive = True
			mWizardPage = 1
		ElseIf mChartBlob.pNode Is Nothing Then
			lWizardActive = True
			mWizardPage = 1
		End If
		Log.Push("ChartFormN ActivationWizard" & lWizardActive)
		' ActivateWizard records the mode in mWizardActive, and UpdateWizardButtons then derives
		' Back and Next from it and from mWizardPage.
		ActivateWizard(lWizardActive)
		
		UpdateWizardButtons()
		
		' With the load trace on, the control's customizing can be replaced from a file just
		' before the dialog appears.
		If BExRegistryServices.RegistryGetBool("WAD", "CDTraceLoadCD", CBool("False")) Then
			mnuFileOpenCustomizing("c:\chart_load_pre_data.xml")
		End If
		
		If BExRegistryServices.RegistryGetBool("WAD", "CDTraceCD", CBool("False")) Then
			mnuFileSaveCustomizing("c:\chart_pre_data.xml")
		End If
        Log.Push("ChartFormN:Run pre showmodal")
        ' The dialog runs modally here. Finish, Cancel and the Closing handler only hide the form,
        ' which ends the modal loop, and the result is returned to MaintainChart.
        Run = WADDialogStarter.ShowDialog(Me, Nothing, Nothing, Nothing)

		Log.Push("ChartFormN:Run Unload")
        ' The form is closed and State released after the modal loop, so each MaintainChart call
        ' uses a fresh form.
        Close()
        State.Free()
    End Function
	
	
	''' <summary>
	''' Called when the user declines to start from the library customizing. It removes the
	''' temporary legend parameter so Run leaves no trace in the item. MaintainChart then takes its
	''' cancel path for the other parameters.
	''' </summary>
	Private Sub RunExitProcedure(ByVal lLegendTypeTemp As System.Xml.XmlElement)
		Log.Push("ChartFormN Launch aborted. No Overwrite Libitem")
		If lLegendTypeTemp Is Nothing Then
			Log.Trace.Fail("Nothing?", "")
		Else
			Try
				mItemTagNode.RemoveChild(lLegendTypeTemp)
			Catch exp As Exception
				Log.Trace.Exception(exp, Nothing)
			End Try
		End If
	End Sub
	
	Private Sub PubChartFormN_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
	End Sub
	
	Private Sub PubChartFormN_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
	End Sub
	
	''' <summary>
	''' Closing without Finish or Cancel, for example from the window's close box, asks whether to
	''' save. Yes copies the control data back and hides the form, No hides it without copying, and
	''' Cancel keeps it open by setting eventArgs.Cancel. CInt(True) is -1 and CBool of any non-zero
	''' value is True, so the Integer round trip keeps the flag.
	''' </summary>
	Private Sub PubChartFormN_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		Dim Cancel As Integer = CInt(eventArgs.Cancel)
		
		Log.Push("ChartFormN:Form_QueryUnload Cancel=" & Cancel & " UnloadMode=")
		If Not mDeliberateClosing Then
			Select Case Message.MsgBox(BExTextPool.R3Text("ID_DLG_PUB_FQUESTSAVEITEM_LABEL2", "Do you want to save changes?"), MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, Me.Text)
				Case MsgBoxResult.Yes
					CopyChartDataFromOCXToWADData()
				Case MsgBoxResult.Cancel
					Cancel = 1
					GoTo EventExitSub
			End Select
			Log.Push("ChartFormN:Form_QueryUnload Hide")
			Hide()
		End If
EventExitSub:
		eventArgs.Cancel = CBool(Cancel)
	End Sub
	
	''' <summary>
	''' Setting the flag first stops the Closing handler from prompting. ExitDialog then copies the
	''' data and hides the form.
	''' </summary>
	Private Sub cmdFinish_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFinish.Click
		mDeliberateClosing = True
		ExitDialog()
	End Sub
	
	''' <summary>
	''' Switches between wizard and refine mode. Only the button state and the control change;
	''' nothing is written to the item until the data is copied back.
	''' </summary>
	Private Sub cmdToggle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdToggle.Click
		Dim l_activate As Boolean
		Log.Push("Chart:cmdToggle_Click() change to " & Not mWizardActive)
		l_activate = Not mWizardActive
        ActivateWizard(l_activate)
		UpdateWizardButtons()
	End Sub
	
	Private Sub cmdNext_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNext.Click
		Log.Push("Chart:cmdNext_Click() change to " & mWizardPage + 1)
		' PageWizard returns the page actually shown, and that becomes mWizardPage. For example,
		' going from page 5 to page 6 (cWizardPages) disables Next and moves focus to Finish.
		mWizardPage = ocxChartControl.PageWizard(CShort(mWizardPage + 1))
		UpdateWizardButtons()
		If mWizardPage = cWizardPages Then
			cmdFinish.Focus()
		End If
	End Sub
	
	Private Sub cmdBack_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBack.Click
		Log.Push("Chart:cmdBack_Click() change to " & mWizardPage - 1)
		' Mirrors Next. On reaching page 1, Back becomes disabled, so focus moves to Next.
		mWizardPage = ocxChartControl.PageWizard(CShort(mWizardPage - 1))
		UpdateWizardButtons()
		If mWizardPage = 1 Then
			cmdNext.Focus()
		End If
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		' Cancel hides the form without copying any control data into the item. The flag
		' suppresses the save prompt in the Closing handler.
		mDeliberateClosing = True
		Me.Hide()
	End Sub
	
	Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
        ' The event is Shared, so handlers attached to the class receive it whichever instance
        ' raised it. The fixed help identifier is passed through unchanged.
        RaiseEvent DisplayHelpRequest("0C95C83956852B51E10000000A114084")
	End Sub

    Public Shared Event DisplayHelpRequest(ByVal eHelpID As String)

    ''' <summary>
    ''' The control data is copied back before hiding, so the caller sees the updated item node once
    ''' the modal loop ends.
    ''' </summary>
    Private Sub ExitDialog()
		CopyChartDataFromOCXToWADData()
		Me.Hide()
    End Sub

    ''' <summary>
    ''' The blob being edited: either the item's own blob, a clone of the library blob, or the empty
    ''' item blob. CopyChartDataFromOCXToWADData writes the result into it.
    ''' </summary>
    Private mChartBlob As ChartBlobInfo
    ''' <summary>
    ''' Parsed from the item's CHART_CUSTOMIZING when ItemTagNode is set; pNode is Nothing when the
    ''' item has none.
    ''' </summary>
    Private mChartBlobItem As ChartBlobInfo
    ''' <summary>
    ''' Parsed from the library item's CHART_CUSTOMIZING. Run only reads it, except to clone it.
    ''' </summary>
    Private mChartBlobLibrary As ChartBlobInfo
	''' <summary>
	''' True while the control is in wizard mode. It is persisted to the registry on copy-back so
	''' the next session starts the same way.
	''' </summary>
	Private mWizardActive As Boolean
	''' <summary>
	''' Current wizard page, 1-based, as last returned by the control's PageWizard.
	''' </summary>
	Private mWizardPage As Integer
	''' <summary>
	''' Number of wizard pages; Next is disabled and focus moves to Finish when this page is
	''' reached.
	''' </summary>
	Private Const cWizardPages As Integer = 6
	Private onceInit As Boolean
	''' <summary>
	''' Created in Run from the item and library nodes. It supplies values to push into the control
	''' and merges the values read back, so it must exist before any copy-back.
	''' </summary>
	Private pm As WADChartParameterMerger
	Private Const S_OK As Integer = 0
	Private Const CP_ACP As Integer = 0
	Private Const CP_UTF8 As Integer = 65001
	Private Const CP_UCS2LE As Integer = 1200
	Private mLibItemTagNode As System.Xml.XmlElement
	Private mItemTagNode As System.Xml.XmlElement

	''' <summary>
	''' Wizard mode calls RaiseWizard, then jumps to mWizardPage. Refine mode calls FinishWizard.
	''' The toggle caption always names the other mode, the one a click switches to. The new mode is
	''' stored only after the control call returns.
	''' </summary>
	Private Sub ActivateWizard(ByRef iActivate As Boolean)
		If iActivate Then
			Log.Push("Wizard Activated" & mWizardPage)
			ocxChartControl.RaiseWizard()
			Log.Push("Setting page : " & mWizardPage)
			ocxChartControl.PageWizard(CShort(mWizardPage))
			cmdToggle.Text = BExTextPool.R3Text("ID_DLG_REFINE", "Refine")
		Else
			Log.Push("Wizard Finished")
			ocxChartControl.FinishWizard()
			cmdToggle.Text = BExTextPool.R3Text("ID_DLG_WIZARD", "Wizard")
		End If
		mWizardActive = iActivate
		BExTrace.TraceLog("Wizard Activation changed : " & mWizardActive)
	End Sub
	''' <summary>
	''' Back is enabled above page 1 and Next below page 6; in refine mode both are off. For
	''' example, page 1 gives Back off and Next on, and page 6 gives Back on and Next off.
	''' </summary>
	Private Sub UpdateWizardButtons()
		If mWizardActive Then
			cmdBack.Enabled = (mWizardPage > 1)
			cmdNext.Enabled = (mWizardPage < cWizardPages)
		Else
			cmdNext.Enabled = False
			cmdBack.Enabled = False
		End If
	End Sub
	
	''' <summary>
	''' Splits a "Section|Name" path at the pipe and reads that property from the control. A path
	''' without a pipe makes l_name(1) throw IndexOutOfRangeException. Errors raised by the control
	''' also reach the caller.
	''' </summary>
	Private Function ChartGetProperty(ByRef iFPN As String) As String
		Dim l_name As String()
		l_name = Split(iFPN, "|")
		ChartGetProperty = ocxChartControl.GetProperty(l_name(0), l_name(1))
	End Function

	''' <summary>
	''' Same lookup as ChartGetProperty, but any error jumps to DefaultText and returns iOldText.
	''' For example, a property path the control does not support yields the caller's fallback
	''' instead of an exception.
	''' </summary>
	Private Function ChartGetPropertySafe(ByRef iFPN As String, ByRef iOldText As String) As String
		Dim l_name As String()
		l_name = Split(iFPN, "|")

		On Error GoTo DefaultText
		ChartGetPropertySafe = ocxChartControl.GetProperty(l_name(0), l_name(1))
		On Error Resume Next
		Exit Function

DefaultText:
		ChartGetPropertySafe = iOldText

	End Function

	''' <summary>
	''' Converts legend position and chart type from the WAD vocabulary before writing, and swallows
	''' any error by jumping to protectedAccess. A value the control rejects therefore leaves the
	''' property unchanged without telling the caller.
	''' </summary>
	Private Sub ChartSetProperty(ByRef iFPN As String, ByRef iValue As String)
		Dim l_name As String()
		l_name = Split(iFPN, "|")
		On Error GoTo protectedAccess
		' Convert the legend position values from WAD to Model
		If iFPN = "Legend|Position" Then WADChartUtilities.ConvertLegendpositionFromWAD2ChartDesigner(iValue)
		If iFPN = "GlobalSettings|ChartType" Then WADChartUtilities.ConvertCharttypeFromWAD2ChartDesigner(iValue)
		ocxChartControl.SetProperty(l_name(0), l_name(1), iValue)
		On Error GoTo 0
		Exit Sub
		
protectedAccess: 
	End Sub

	''' <summary>
	''' Integer form of ChartSetProperty: the value is sent as its CStr text, for example 3 becomes
	''' "3".
	''' </summary>
	Private Sub ChartSetPropertyInt(ByRef iFPN As String, ByRef iValue As Integer)
		ChartSetProperty(iFPN, CStr(iValue))
	End Sub

    Private Sub setChartLanguage()
        ' Without a server connection the control keeps its current language.
        If Not (CommunicationFactory.SAPConnection Is Nothing) Then
            Dim locale As String
            locale = CommunicationFactory.SAPConnection.BWLanguage
            If locale = String.Empty Then
                locale = "EN"
            End If
            Me.ocxChartControl.Language = locale
        End If
    End Sub

	''' <summary>
	''' The UTF-8 bytes are converted to UTF-16 (UCS-2) with System.Text.Encoding.
	''' </summary>
	Private Function UTF8ToString(ByRef src() As Byte) As String
		Dim srcLen As Integer
		srcLen = UBound(src) + 1
		Dim dstLen As Integer
		dstLen = srcLen * 2
		Dim dst(dstLen - 1) As Byte
        Dim r As Integer
		' Encoding.Convert allocates its own result, so the buffer sized srcLen*2 above is
		' replaced and dstLen is reset to the real length. For example, the 3 bytes of "abc"
		' become 6 UTF-16LE bytes, and a 2-byte UTF-8 "é" becomes 2.
		dst = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.Unicode, src, 0, srcLen)
		dstLen = dst.Length
		r = S_OK
		If r = S_OK Then
			ReDim Preserve dst(dstLen - 1)
			UTF8ToString = System.Text.Encoding.Unicode.GetString(dst)
		Else
			UTF8ToString = ""
		End If
	End Function
	
	Private Function StringToUTF8(ByRef iStr As String) As Byte()
		Dim unicodeData() As Byte
		unicodeData = System.Text.Encoding.Unicode.GetBytes(iStr)
		Dim srcLen As Integer
		srcLen = UBound(unicodeData) + 1
		Dim dstLen As Integer
		' The UTF-16 (UCS-2) bytes are converted to UTF-8 with System.Text.Encoding.
		dstLen = Len(iStr) * 3
        Dim dst(dstLen - 1) As Byte
        Dim utf8Data() As Byte
        Dim r As Integer
		dst = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.UTF8, unicodeData, 0, srcLen)
		dstLen = dst.Length
		r = S_OK
		If r = S_OK Then
			ReDim Preserve dst(dstLen - 1)
			' The exact-length result is copied into a fresh array before being returned.
			ReDim utf8Data(dstLen - 1)
			Array.Copy(dst, utf8Data, dst.Length)
			StringToUTF8 = utf8Data
		Else
			StringToUTF8 = System.Text.Encoding.Unicode.GetBytes("")
		End If
	End Function
	
	''' <summary>
	''' Offers iFN as the default name. Before a file is chosen, errors jump to the end silently.
	''' After On Error GoTo 0, errors while reading the file or applying it with SetCustomizing
	''' reach the caller.
	''' </summary>
	Private Sub mnuFileOpenCustomizing(ByRef iFN As String)
		On Error GoTo protectedAccess
		Dim l_filename As String
		l_filename = iFN
		If WADfChartControlHost.GetSourceFileName(l_filename, "Load Chart XML", "xml") Then
			If Len(l_filename) Then
				On Error GoTo 0
				Dim cust As String
				cust = LoadFileAsString(l_filename)
				ocxChartControl.SetCustomizing(cust)
			End If
		End If
protectedAccess: 
	End Sub
	
	''' <summary>
	''' Writes the control's current customizing to a chosen file. As in the copy-back, the bytes
	''' are decoded and reparsed so only the root element's markup is saved. Errors before a file is
	''' chosen are swallowed.
	''' </summary>
	Private Sub mnuFileSaveCustomizing(ByRef iFN As String)
		On Error GoTo protectedAccess
		Dim l_filename As String
		Dim utf8CustomizingBytes() As Byte
		l_filename = (iFN)
		
		If WADfChartControlHost.GetTargetFileName(l_filename, "Save Chart XML", "xml") Then
			If Len(l_filename) Then
				On Error GoTo 0
				utf8CustomizingBytes = ocxChartControl.GetCustomizing(False, "utf-8", True)
				Dim utf8Encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding
                Dim encodedString As String = utf8Encoding.GetString(utf8CustomizingBytes)
				Dim xmlDoc As New System.Xml.XmlDocument
                xmlDoc.LoadXml(encodedString)
                Dim xmlCachingWidgets As String = xmlDoc.DocumentElement.OuterXml
                SaveStringAsFile(l_filename, xmlCachingWidgets)
			End If
		End If
protectedAccess: 
	End Sub
	
	''' <summary>
	''' Uses the fixed file number 1, so it must not run while another file is open under that
	''' number. Any error returns False.
	''' </summary>
	Private Function SaveStringAsFile(ByRef filename As String, ByRef content As String) As Boolean
		On Error GoTo openError
		FileOpen(1, filename, OpenMode.Binary)
		FilePut(1, content)
		FileClose(1)
		SaveStringAsFile = True
		Exit Function
openError: 
		SaveStringAsFile = False
	End Function
	
	Private Function LoadFileAsString(ByRef filename As String) As String
		Dim lContent As String
		On Error GoTo openError
		FileOpen(1, filename, OpenMode.Binary)
		Dim tLenght As Integer
        ' The string is preallocated to the file length because FileGet fills a string only up to
        ' its current length. If opening fails, the result is whatever lContent holds at that
        ' point.
        tLenght = LOF(1)
		lContent = New String(" "c, tLenght)
		FileGet(1, lContent)
		FileClose(1)
openError: 
		LoadFileAsString = lContent
	End Function
	
	Private Sub ocxChartControl_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ocxChartControl.Enter
		' Focus changes of the control are only logged.
		Log.Push("Chart Got Focus")
	End Sub
	
	Private Sub ocxChartControl_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ocxChartControl.Leave
		Log.Push("Chart Lost Focus")
	End Sub
	
	''' <summary>
	''' True when the selection box returns a non-empty name. The chosen name is not copied back
	''' into the ByRef argument here.
	''' </summary>
	Private Shared Function GetSourceFileName(ByRef iFilename As String, ByVal iCaption As String, ByVal iExtensionlist As String) As Boolean
        If BExControls.BExFileSelectBox.GetExistingFile(Nothing, iFilename, iExtensionlist) = String.Empty Then
			GetSourceFileName = False
		Else
			GetSourceFileName = True
		End If
	End Function
	
	''' <summary>
	''' Same as GetSourceFileName, but allows choosing a new or existing file for saving.
	''' </summary>
	Private Shared Function GetTargetFileName(ByVal iFilename As String, ByVal iCaption As String, ByVal iExtensionlist As String) As Boolean
        If BExControls.BExFileSelectBox.GetNewOrOldFile(Nothing, iFilename, iExtensionlist) = String.Empty Then
			GetTargetFileName = False
		Else
			GetTargetFileName = True
		End If
	End Function
	
	' Implement Chart Attribute Persistency
	Private Shared Function DumpTrace(ByVal iXMLElement As ChartBlobInfo, ByVal iFN As String)
		' A Nothing blob writes an empty file, so the dump file exists in every case.
		If Not iXMLElement Is Nothing Then
			BExFileServices.StringToFileFN(iFN, iXMLElement.pNode.OuterXml)
		Else
			BExFileServices.StringToFileFN(iFN, "")
        End If
    End Function


    ''' <summary>
    ''' Replaces the blob's node with the XML root loaded from the file; the caller's blob object is
    ''' changed in place.
    ''' </summary>
    Private Shared Function LoadTrace(ByRef iXMLElement As ChartBlobInfo, ByVal iFN As String)
        Dim sm As New BExXMLServices.BExXMLDoc
        sm.LoadFileFN(iFN)
        iXMLElement.pNode = sm.DocumentElement
    End Function

    ''' <summary>
    ''' A blob counts as valid only when both the object and its parsed customizing node exist.
    ''' getChartBlob returns blobs with a Nothing node for missing or unparsable content.
    ''' </summary>
    Private Shared Function IsValidChartBLob(ByVal iChartBlobINfo As ChartBlobInfo) As Boolean
        If Not (iChartBlobINfo Is Nothing) Then
            If iChartBlobINfo.pNode Is Nothing Then
                IsValidChartBLob = False
            Else
                IsValidChartBLob = True
            End If
        Else
            IsValidChartBLob = False
        End If
    End Function

    ''' <summary>
    ''' Always returns a blob object. It is empty when the node or its CHART_CUSTOMIZING parameter
    ''' is missing, or when the content does not parse as XML, in which case the exception is
    ''' swallowed and pNode stays Nothing. The content is read through WADsLargeData with the chart
    ''' customizing namespace.
    ''' </summary>
    Private Shared Function getChartBlob(ByVal iXMLNode As System.Xml.XmlElement) As ChartBlobInfo
        If iXMLNode Is Nothing Then
            ' if there is no xml node then create an empty chart blob
            getChartBlob = New ChartBlobInfo
        Else
            Dim chartCustomizingParamNode As System.Xml.XmlElement
            chartCustomizingParamNode = WADsBIXDoc.Simple.getExistingParameterNode(iXMLNode, "bi:param[@name='CHART_CUSTOMIZING']")
            If chartCustomizingParamNode Is Nothing Then
                getChartBlob = New ChartBlobInfo
            Else
                Dim xmlContent As String
                Dim myChart As ChartBlobInfo
                ' get the ChartBlob from the xmlContent.  use function to also handle PO's if present.
                xmlContent = WADsLargeData.getParamValueXMLContent(chartCustomizingParamNode, "http://xml.sap.com/2005/01/graphics/chartengine/cu")
                myChart = New ChartBlobInfo
                Dim xDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
                Try
                    xDoc.LoadXml(xmlContent)
                    myChart.pNode = xDoc.DocumentElement
                Catch exp As System.Exception
                End Try

                getChartBlob = myChart
            End If
        End If
    End Function

	
	
	''' <summary>
	''' Counterpart of getChartBlob. A blob without customizing removes the CHART_CUSTOMIZING
	''' parameter, so no empty parameter is stored. Otherwise the parameter is created if needed and
	''' filled through WADsLargeData.
	''' </summary>
	Private Shared Sub setChartBlob(ByVal iItemNode As System.Xml.XmlElement, ByVal iChartBlob As ChartBlobInfo)
		Log.Debug.Assert(Not (iChartBlob Is Nothing), "No information provided", "")
		Log.Debug.Assert(Not (iItemNode Is Nothing), "No information provided", "")
		If iChartBlob.pNode Is Nothing Then
			' Do NOT save an empty node - remove the node and delete any child objects
            WADsBIXDoc.RemoveXPathNodes(iItemNode, "bi:param[@name='CHART_CUSTOMIZING']")
		Else
			Dim xmlContent As String
			xmlContent = iChartBlob.pNode.OuterXml
			' get the large-data capable parameter node with child paramobject segment elements
			Dim CustomizingParameter As System.Xml.XmlElement
			CustomizingParameter = WADsBIXDoc.Simple.getParameterNodeCreating(iItemNode, "bi:param[@name='CHART_CUSTOMIZING']")
			' The cc prefix given here is the prefix Run's XPath expressions use to count Series
			' and Point elements.
			WADsLargeData.setParameterXMLContent(CustomizingParameter, xmlContent, "cc", "http://xml.sap.com/2005/01/graphics/chartengine/cu")
		End If
	End Sub
	
	''' <summary>
	''' Entry point, and the order matters. It sets the nodes (parsing both blobs), reshapes the
	''' legend, axis title and axis unit parameters into the flat form the dialog edits, and runs
	''' the dialog. On Ok it folds them back and reports a new layout. On any other result it
	''' restores the originals and reports Cancel.
	''' </summary>
	Public Shared Function MaintainChart(ByRef iItemTagNode As System.Xml.XmlElement, ByRef iLibItemTagNode As System.Xml.XmlElement, Optional ByVal iLIbItemMode As Boolean = False) As dramevel.bi.et.wad.hosted.IWADHostedForm.EnumMaintainItemRc
		Dim l_formEditChart As WADfChartControlHost = New WADfChartControlHost
		l_formEditChart.ItemTagNode = iItemTagNode
		l_formEditChart.LibItemTagNode = iLibItemTagNode
		
		Dim lLegendTypeOrg As System.Xml.XmlElement
        Dim lLIbItemLegendAndTitleExists As Boolean
        ' When the item has no LEGEND_TYPE, the library item's is used and the flag is set. The
        ' flag is set even if the library has none either, so lLegendTypeOrg can still be Nothing.
        lLegendTypeOrg = iItemTagNode.SelectSingleNode("bi:param[@name='LEGEND_TYPE']", BINamespaceManager.xmlnsmgr)
        lLIbItemLegendAndTitleExists = False
        If lLegendTypeOrg Is Nothing Then
            lLegendTypeOrg = iLibItemTagNode.SelectSingleNode("bi:param[@name='LEGEND_TYPE']", BINamespaceManager.xmlnsmgr)
            lLIbItemLegendAndTitleExists = True
        End If
        ' Must run before Run, which expects the LEGEND_TYPE_TEMP, LEGEND_VISIBLE and
        ' LEGEND_POSITION parameters this call appends.
        MixChartNodesBeforeEdit_LegendType(iLibItemTagNode, iItemTagNode, lLegendTypeOrg, lLIbItemLegendAndTitleExists)

        ' Receives, ByRef, the OVERRIDE_AXIS_DESC element detached from the item, or Nothing. The
        ' after-edit and cancel steps need it to restore or rebuild that element.
        Dim lAxisTitleExists As System.Xml.XmlElement = Nothing
        MixChartNodesBeforeEdit_TitleAxis(iLibItemTagNode, iItemTagNode, lAxisTitleExists)

        Dim lAxisUnitExists As System.Xml.XmlElement = Nothing
        MixChartNodesBeforeEdit_UnitAxis(iLibItemTagNode, iItemTagNode, lAxisUnitExists)

        Dim lRC As MsgBoxResult
        lRC = l_formEditChart.Run
        ' Only Ok keeps the edits; Cancel and any unexpected result take the same restore steps.
        Select Case lRC
            Case MsgBoxResult.Ok
                MixChartNodesAfterEdit_LegendType(iLibItemTagNode, iItemTagNode, lLegendTypeOrg)
                MixChartNodesAfterEdit_TitleAxis(iLibItemTagNode, iItemTagNode, lAxisTitleExists)
                MixChartNodesAfterEdit_UnitAxis(iLibItemTagNode, iItemTagNode, lAxisUnitExists)

            Case MsgBoxResult.Cancel
                ' delete the "new" legend parameter nodes and re-set the original legend type node - if there is a library default
                If lLIbItemLegendAndTitleExists Then
                    ' When the legend type came from the library, Nothing is passed so the
                    ' library's element is not appended to the item.
                    MixChartNodesAfterCancel_LegendType(iLibItemTagNode, iItemTagNode, Nothing)
                Else
                    MixChartNodesAfterCancel_LegendType(iLibItemTagNode, iItemTagNode, lLegendTypeOrg)
                End If
                MixChartNodesAfterCancel_TitleAxis(iLibItemTagNode, iItemTagNode, lAxisTitleExists)
                MixChartNodesAfterCancel_UnitAxis(iLibItemTagNode, iItemTagNode, lAxisUnitExists)

            Case Else
                Log.Trace.Fail("Unexpected Result. Performing Cancel", "")
                If lLIbItemLegendAndTitleExists Then
                    MixChartNodesAfterCancel_LegendType(iLibItemTagNode, iItemTagNode, Nothing)
                Else
                    MixChartNodesAfterCancel_LegendType(iLibItemTagNode, iItemTagNode, lLegendTypeOrg)
                End If
                MixChartNodesAfterCancel_TitleAxis(iLibItemTagNode, iItemTagNode, lAxisTitleExists)
                MixChartNodesAfterCancel_UnitAxis(iLibItemTagNode, iItemTagNode, lAxisUnitExists)

        End Select

        ' Ok maps to a new layout; every other result, including the unexpected ones above, is
        ' reported as Cancel.
        If lRC = MsgBoxResult.Ok Then
            MaintainChart = dramevel.bi.et.wad.hosted.IWADHostedForm.EnumMaintainItemRc.EnumMaintainItemRcNewLayout
        Else
            MaintainChart = dramevel.bi.et.wad.hosted.IWADHostedForm.EnumMaintainItemRc.EnumMaintainItemRcCancel
        End If

	End Function


    ' Delegate to help merge the statement titles and axis titles and units for backward compatibility
    Private Shared Sub MixChartNodesBeforeEdit_UnitAxis(ByRef lDefaultOrLibNode As System.Xml.XmlNode, ByRef lItemNode As System.Xml.XmlElement, ByRef lOverrideAxisLabel As System.Xml.XmlNode)
        ' Flattens the composite unit override. The item's OVERRIDE_AXIS_LABEL is detached and
        ' returned through lOverrideAxisLabel. Each of the four unit params under its
        ' CONT_AXIS_LABEL child is copied as a top-level bi:param of the item, carrying its
        ' bi:text when the source has no value attribute. Without an OVERRIDE_AXIS_LABEL, nothing
        ' changes. Any exception is logged and stops the copying.
        Try
            lOverrideAxisLabel = lItemNode.SelectSingleNode("bi:param[@name='OVERRIDE_AXIS_LABEL']", BINamespaceManager.xmlnsmgr)
            If Not lOverrideAxisLabel Is Nothing Then

                BExXMLServices.BExXMLShared.ParseAttrStringVal(lOverrideAxisLabel, "value", "%NV%")
                Try
                    lItemNode.RemoveChild(lOverrideAxisLabel)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            Else
                Exit Sub
            End If
            Dim lOverrideAxisLabelCeck As System.Xml.XmlElement
            ' The composite's children are read from the detached element, which still holds them
            ' after RemoveChild.
            lOverrideAxisLabelCeck = lOverrideAxisLabel.SelectSingleNode("bi:param[@name='CONT_AXIS_LABEL']", BINamespaceManager.xmlnsmgr)
            If Not lOverrideAxisLabelCeck Is Nothing Then
                Dim lTempCatParam As System.Xml.XmlElement
                lTempCatParam = lOverrideAxisLabelCeck.SelectSingleNode("bi:param[@name='UNIT_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)

                If Not lTempCatParam Is Nothing Then
                    ' write the temp parameter onto the WAD - the wizard will write the new value on the WIzardNode
                    Dim lTarCatParam As System.Xml.XmlElement
                    ' The copy is created in the item's document. GetAttribute returns "" for a
                    ' missing attribute, so a source without value gets value="" here until
                    ' AppendBiTextNodeBefore removes it.
                    lTarCatParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarCatParam.SetAttribute("name", lTempCatParam.GetAttribute("name"))
                    lTarCatParam.SetAttribute("value", lTempCatParam.GetAttribute("value"))
                    ' The bi:text is copied before the param is appended, so the item never holds
                    ' the copy without its text.
                    AppendBiTextNodeBefore(lTempCatParam, lTarCatParam)
                    lItemNode.AppendChild(lTarCatParam)
                End If

                Dim lTempValueParam As System.Xml.XmlElement
                lTempValueParam = lOverrideAxisLabelCeck.SelectSingleNode("bi:param[@name='UNIT_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)

                If Not lTempValueParam Is Nothing Then
                    ' write the temp parameter onto the WAD - the wizard will wrtie the new value on the WIzardNode
                    Dim lTarValueParam As System.Xml.XmlElement
                    lTarValueParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarValueParam.SetAttribute("name", lTempValueParam.GetAttribute("name"))
                    lTarValueParam.SetAttribute("value", lTempValueParam.GetAttribute("value"))
                    AppendBiTextNodeBefore(lTempValueParam, lTarValueParam)
                    lItemNode.AppendChild(lTarValueParam)
                End If

                Dim lTempCatSecParam As System.Xml.XmlElement
                lTempCatSecParam = lOverrideAxisLabelCeck.SelectSingleNode("bi:param[@name='UNIT_SEC_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)

                If Not lTempCatSecParam Is Nothing Then
                    ' write the temp parameter onto the WAD - the wizard will write the new value on the WIzardNode
                    Dim lTarCatSecParam As System.Xml.XmlElement
                    lTarCatSecParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarCatSecParam.SetAttribute("name", lTempCatSecParam.GetAttribute("name"))
                    lTarCatSecParam.SetAttribute("value", lTempCatSecParam.GetAttribute("value"))
                    AppendBiTextNodeBefore(lTempCatSecParam, lTarCatSecParam)
                    lItemNode.AppendChild(lTarCatSecParam)
                End If

                Dim lTempValueSecParam As System.Xml.XmlElement
                lTempValueSecParam = lOverrideAxisLabelCeck.SelectSingleNode("bi:param[@name='UNIT_SEC_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)

                If Not lTempValueSecParam Is Nothing Then
                    ' write the temp parameter onto the WAD - the wizard will wrtie the new value on the WIzardNode
                    Dim lTarValueSecParam As System.Xml.XmlElement
                    lTarValueSecParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarValueSecParam.SetAttribute("name", lTempValueSecParam.GetAttribute("name"))
                    lTarValueSecParam.SetAttribute("value", lTempValueSecParam.GetAttribute("value"))
                    AppendBiTextNodeBefore(lTempValueSecParam, lTarValueSecParam)
                    lItemNode.AppendChild(lTarValueSecParam)
                End If
            End If
        Catch exp As Exception
            Log.Trace.Exception(exp, Nothing)
        End Try
    End Sub

    ' Delegate to help merge the statement titles and axis titles and units for backward compatibility
    Private Shared Sub MixChartNodesAfterEdit_UnitAxis(ByRef lDefaultOrLibNode As System.Xml.XmlNode, ByRef lItemNode As System.Xml.XmlElement, ByRef lOverrideAxisLabel As System.Xml.XmlNode)
        ' Folds the flat unit params back into OVERRIDE_AXIS_LABEL. Each of the four top-level
        ' params is removed and counts as set if it has a value other than %NV% or any child.
        ' UNIT_CATEGORY_AXIS and UNIT_SEC_CATEGORY_AXIS set one flag, and UNIT_VALUE_AXIS and
        ' UNIT_SEC_VALUE_AXIS set the other. The removed nodes are still read afterwards for their
        ' bi:text children.
        Try
            Dim lOverrideAxisLabelValue As String
            lOverrideAxisLabelValue = "%NV%"
            ' The detached element from before the edit only decides the fallback value when no
            ' unit param is set.
            If Not lOverrideAxisLabel Is Nothing Then
                lOverrideAxisLabelValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lOverrideAxisLabel, "value", "%NV%")
            End If

            Dim lTempValueParamExists As Boolean
            Dim lTempValueParam As System.Xml.XmlElement
            lTempValueParamExists = False
            lTempValueParam = lItemNode.SelectSingleNode("bi:param[@name='UNIT_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)
            Dim lTempValueValue As String
            lTempValueValue = "%NV%"
            If Not lTempValueParam Is Nothing Then
                lTempValueValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lTempValueParam, "value", "%NV%")
                If lTempValueValue <> "%NV%" OrElse lTempValueParam.HasChildNodes Then
                    lTempValueParamExists = True
                End If
                Try
                    lItemNode.RemoveChild(lTempValueParam)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try

            End If


            Dim lTempSecValueParamExists As Boolean
            Dim lTempSecValueParam As System.Xml.XmlElement
            lTempSecValueParamExists = False
            lTempSecValueParam = lItemNode.SelectSingleNode("bi:param[@name='UNIT_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)
            Dim lTempSecValueValue As String
            lTempSecValueValue = "%NV%"
            If Not lTempSecValueParam Is Nothing Then
                lTempSecValueValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lTempSecValueParam, "value", "%NV%")
                If lTempSecValueValue <> "%NV%" OrElse lTempSecValueParam.HasChildNodes Then
                    lTempSecValueParamExists = True
                End If
                Try
                    lItemNode.RemoveChild(lTempSecValueParam)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try

            End If

            Dim lTempCatParam As System.Xml.XmlElement
            lTempCatParam = lItemNode.SelectSingleNode("bi:param[@name='UNIT_SEC_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)
            Dim lTempCatParamValue As String
            lTempCatParamValue = "%NV%"
            If Not lTempCatParam Is Nothing Then
                lTempCatParamValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lTempCatParam, "value", "%NV%")
                If lTempCatParamValue <> "%NV%" OrElse lTempCatParam.HasChildNodes Then
                    lTempValueParamExists = True
                End If
                Try
                    lItemNode.RemoveChild(lTempCatParam)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try

            End If
            Dim lTempCatSecParam As System.Xml.XmlElement
            lTempCatSecParam = lItemNode.SelectSingleNode("bi:param[@name='UNIT_SEC_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)
            Dim lTempCatSecParamValue As String
            lTempCatSecParamValue = "%NV%"
            If Not lTempCatSecParam Is Nothing Then
                lTempCatSecParamValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lTempCatSecParam, "value", "%NV%")
                If lTempCatSecParamValue <> "%NV%" OrElse lTempCatSecParam.HasChildNodes Then
                    lTempSecValueParamExists = True
                End If
                Try
                    lItemNode.RemoveChild(lTempCatSecParam)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If
            ' A new element is always built and appended, so after Ok the item has exactly one
            ' OVERRIDE_AXIS_LABEL, placed as its last child.
            Dim lOverrideAxisLabelBI As System.Xml.XmlElement
            lOverrideAxisLabelBI = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lOverrideAxisLabelBI.SetAttribute("name", "OVERRIDE_AXIS_LABEL")
            lOverrideAxisLabelBI.SetAttribute("type", "CHOICE")

            ' Example: UNIT_VALUE_AXIS with value EUR gives OVERRIDE_AXIS_LABEL value X, holding
            ' CONT_AXIS_LABEL, which holds UNIT_VALUE_AXIS with value EUR. Only params that are
            ' set are nested.
            If lTempValueParamExists Or lTempSecValueParamExists Then
                lOverrideAxisLabelBI.SetAttribute("value", "X")
                Dim lTempVal As System.Xml.XmlElement
                lTempVal = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                lTempVal.SetAttribute("name", "CONT_AXIS_LABEL")
                lTempVal.SetAttribute("type", "COMPOSITE")
                lOverrideAxisLabelBI.AppendChild(lTempVal)

                If lTempValueValue <> "%NV%" OrElse (Not lTempValueParam Is Nothing AndAlso lTempValueParam.HasChildNodes) Then
                    Dim lTarCatParam As System.Xml.XmlElement
                    lTarCatParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarCatParam.SetAttribute("name", "UNIT_CATEGORY_AXIS")
                    lTarCatParam.SetAttribute("value", lTempValueValue)
                    ' For a value that starts with @, is empty or is %NV%, the bi:text of the
                    ' removed flat param is carried over and the value attribute dropped.
                    AppendBiTextNodeAfter(lTempValueParam, lTarCatParam)
                    lTempVal.AppendChild(lTarCatParam)
                End If

                If lTempSecValueValue <> "%NV%" OrElse (Not lTempSecValueParam Is Nothing AndAlso lTempSecValueParam.HasChildNodes) Then
                    Dim lTarValueParam As System.Xml.XmlElement
                    lTarValueParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarValueParam.SetAttribute("name", "UNIT_VALUE_AXIS")
                    lTarValueParam.SetAttribute("value", lTempSecValueValue)
                    AppendBiTextNodeAfter(lTempSecValueParam, lTarValueParam)
                    lTempVal.AppendChild(lTarValueParam)
                End If

                If lTempCatParamValue <> "%NV%" OrElse (Not lTempCatParam Is Nothing AndAlso lTempCatParam.HasChildNodes) Then
                    Dim lTarCatSecParam As System.Xml.XmlElement
                    lTarCatSecParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarCatSecParam.SetAttribute("name", "UNIT_SEC_CATEGORY_AXIS")
                    lTarCatSecParam.SetAttribute("value", lTempCatParamValue)
                    AppendBiTextNodeAfter(lTempCatParam, lTarCatSecParam)
                    lTempVal.AppendChild(lTarCatSecParam)
                End If

                If lTempCatSecParamValue <> "%NV%" OrElse (Not lTempCatSecParam Is Nothing AndAlso lTempCatSecParam.HasChildNodes) Then
                    Dim lTarValueSecParam As System.Xml.XmlElement
                    lTarValueSecParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarValueSecParam.SetAttribute("name", "UNIT_SEC_VALUE_AXIS")
                    lTarValueSecParam.SetAttribute("value", lTempCatSecParamValue)
                    AppendBiTextNodeAfter(lTempCatSecParam, lTarValueSecParam)
                    lTempVal.AppendChild(lTarValueSecParam)
                End If
            ElseIf lOverrideAxisLabelValue <> "%NV%" Then
                lOverrideAxisLabelBI.SetAttribute("value", " ")
            Else
                lOverrideAxisLabelBI.SetAttribute("value", lOverrideAxisLabelValue)
            End If
            lItemNode.AppendChild(lOverrideAxisLabelBI)
        Catch exp As Exception
            Log.Trace.Exception(exp, Nothing)
        End Try
    End Sub
    ' Delegate to help merge the statement titles and axis titles and units for backward compatibility
    Private Shared Sub MixChartNodesAfterCancel_UnitAxis(ByRef lDefaultOrLibNode As System.Xml.XmlNode, ByRef lItemNode As System.Xml.XmlElement, ByRef lOverrideAxisLabel As System.Xml.XmlNode)
        ' Undoes the before-edit step. The detached OVERRIDE_AXIS_LABEL is re-appended, and the
        ' four top-level unit params are removed, whether they came from the before-edit copy or
        ' from the dialog.
        Try
            If Not lOverrideAxisLabel Is Nothing Then
                lItemNode.AppendChild(lOverrideAxisLabel)
            End If
            Dim lTempValueParamExists As System.Xml.XmlElement
            lTempValueParamExists = lItemNode.SelectSingleNode("bi:param[@name='UNIT_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)
            If Not lTempValueParamExists Is Nothing Then
                Try
                    lItemNode.RemoveChild(lTempValueParamExists)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If
            Dim lTempSecValueParamExists As System.Xml.XmlElement
            lTempSecValueParamExists = lItemNode.SelectSingleNode("bi:param[@name='UNIT_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)
            If Not lTempSecValueParamExists Is Nothing Then
                Try
                    lItemNode.RemoveChild(lTempSecValueParamExists)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If
            Dim lTempCatParamExists As System.Xml.XmlElement
            lTempCatParamExists = lItemNode.SelectSingleNode("bi:param[@name='UNIT_SEC_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)
            If Not lTempCatParamExists Is Nothing Then
                Try
                    lItemNode.RemoveChild(lTempCatParamExists)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If

            Dim lTempCatSecParamExists As System.Xml.XmlElement
            lTempCatSecParamExists = lItemNode.SelectSingleNode("bi:param[@name='UNIT_SEC_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)
            If Not lTempCatSecParamExists Is Nothing Then
                Try
                    lItemNode.RemoveChild(lTempCatSecParamExists)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If
        Catch exp As Exception
            Log.Trace.Exception(exp, Nothing)
        End Try
    End Sub


    ' Delegate to help merge the statement titles and axis titles and units for backward compatibility
    Private Shared Sub MixChartNodesBeforeEdit_TitleAxis(ByRef lDefaultOrLibNode As System.Xml.XmlNode, ByRef lItemNode As System.Xml.XmlElement, ByRef lOverrideAxisTitle As System.Xml.XmlElement)
        ' Same flattening as MixChartNodesBeforeEdit_UnitAxis, for axis titles. OVERRIDE_AXIS_DESC
        ' is detached and returned, and TITLE_CATEGORY_AXIS, TITLE_VALUE_AXIS and their secondary
        ' counterparts are copied from its CONT_AXIS_DESC child to top level.
        Try
            lOverrideAxisTitle = lItemNode.SelectSingleNode("bi:param[@name='OVERRIDE_AXIS_DESC']", BINamespaceManager.xmlnsmgr)
            If Not lOverrideAxisTitle Is Nothing Then
                BExXMLServices.BExXMLShared.ParseAttrStringVal(lOverrideAxisTitle, "value", "%NV%")
                Try
                    lItemNode.RemoveChild(lOverrideAxisTitle)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            Else
                Exit Sub
            End If

            Dim lOverrideAxisTitleCheck As System.Xml.XmlElement
            ' The composite is searched on the detached element, which keeps its children after
            ' removal.
            lOverrideAxisTitleCheck = lOverrideAxisTitle.SelectSingleNode("bi:param[@name='CONT_AXIS_DESC']", BINamespaceManager.xmlnsmgr)
            If Not lOverrideAxisTitleCheck Is Nothing Then
                Dim lTempCatParam As System.Xml.XmlElement
                lTempCatParam = lOverrideAxisTitleCheck.SelectSingleNode("bi:param[@name='TITLE_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)

                If Not lTempCatParam Is Nothing Then
                    ' write the temp parameter onto the WAD - the wizard will write the new value on the WIzardNode
                    Dim lTarCatParam As System.Xml.XmlElement
                    lTarCatParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarCatParam.SetAttribute("name", lTempCatParam.GetAttribute("name"))
                    lTarCatParam.SetAttribute("value", lTempCatParam.GetAttribute("value"))
                    AppendBiTextNodeBefore(lTempCatParam, lTarCatParam)
                    lItemNode.AppendChild(lTarCatParam)
                End If

                Dim lTempValueParam As System.Xml.XmlElement
                lTempValueParam = lOverrideAxisTitleCheck.SelectSingleNode("bi:param[@name='TITLE_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)


                If Not lTempValueParam Is Nothing Then
                    ' write the temp parameter onto the WAD - the wizard will wrtie the new value on the WIzardNode
                    Dim lTarValueParam As System.Xml.XmlElement
                    lTarValueParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarValueParam.SetAttribute("name", lTempValueParam.GetAttribute("name"))
                    lTarValueParam.SetAttribute("value", lTempValueParam.GetAttribute("value"))
                    AppendBiTextNodeBefore(lTempValueParam, lTarValueParam)
                    lItemNode.AppendChild(lTarValueParam)
                End If


                Dim lTempCatSecParam As System.Xml.XmlElement
                lTempCatSecParam = lOverrideAxisTitleCheck.SelectSingleNode("bi:param[@name='TITLE_SEC_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)

                If Not lTempCatSecParam Is Nothing Then
                    ' write the temp parameter onto the WAD - the wizard will write the new value on the WIzardNode
                    Dim lTarCatSecParam As System.Xml.XmlElement
                    lTarCatSecParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarCatSecParam.SetAttribute("name", lTempCatSecParam.GetAttribute("name"))
                    lTarCatSecParam.SetAttribute("value", lTempCatSecParam.GetAttribute("value"))
                    AppendBiTextNodeBefore(lTempCatSecParam, lTarCatSecParam)
                    lItemNode.AppendChild(lTarCatSecParam)
                End If

                Dim lTempValueSecParam As System.Xml.XmlElement
                lTempValueSecParam = lOverrideAxisTitleCheck.SelectSingleNode("bi:param[@name='TITLE_SEC_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)


                If Not lTempValueSecParam Is Nothing Then
                    ' write the temp parameter onto the WAD - the wizard will wrtie the new value on the WIzardNode
                    Dim lTarValueSecParam As System.Xml.XmlElement
                    lTarValueSecParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarValueSecParam.SetAttribute("name", lTempValueSecParam.GetAttribute("name"))
                    lTarValueSecParam.SetAttribute("value", lTempValueSecParam.GetAttribute("value"))
                    AppendBiTextNodeBefore(lTempValueSecParam, lTarValueSecParam)
                    lItemNode.AppendChild(lTarValueSecParam)
                End If

            End If
        Catch exp As Exception
            Log.Trace.Exception(exp, Nothing)
        End Try
    End Sub

    ' Delegate to help merge the statement titles and axis titles and units for backward compatibility
    Private Shared Sub MixChartNodesAfterEdit_TitleAxis(ByRef lDefaultOrLibNode As System.Xml.XmlNode, ByRef lItemNode As System.Xml.XmlElement, ByRef lOverrideAxisTitle As System.Xml.XmlNode)
        ' Title counterpart of MixChartNodesAfterEdit_UnitAxis. TITLE_CATEGORY_AXIS and
        ' TITLE_SEC_CATEGORY_AXIS set one flag, and TITLE_VALUE_AXIS and TITLE_SEC_VALUE_AXIS set
        ' the other. Either flag yields OVERRIDE_AXIS_DESC with value X holding CONT_AXIS_DESC and
        ' the set params. Otherwise the value is a space when an override existed before, else
        ' %NV%.
        Try
            Dim lOverrideAxisTitleValue As String
            lOverrideAxisTitleValue = "%NV%"
            If Not lOverrideAxisTitle Is Nothing Then
                lOverrideAxisTitleValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lOverrideAxisTitle, "value", "%NV%")
            End If
            Dim lTempValueExists As Boolean
            Dim lTempValue As System.Xml.XmlElement
            lTempValueExists = False
            lTempValue = lItemNode.SelectSingleNode("bi:param[@name='TITLE_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)
            Dim lTempValueValue As String
            lTempValueValue = "%NV%"
            If Not lTempValue Is Nothing Then
                lTempValueValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lTempValue, "value", "%NV%")
                If lTempValueValue <> "%NV%" OrElse lTempValue.HasChildNodes Then
                    lTempValueExists = True
                End If
                Try
                    lItemNode.RemoveChild(lTempValue)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try

            End If
            Dim lTempSecValueExists As Boolean
            Dim lTempSecValue As System.Xml.XmlElement
            lTempSecValueExists = False
            lTempSecValue = lItemNode.SelectSingleNode("bi:param[@name='TITLE_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)
            Dim lTempSecValueValue As String
            lTempSecValueValue = "%NV%"
            If Not lTempSecValue Is Nothing Then
                lTempSecValueValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lTempSecValue, "value", "%NV%")
                If lTempSecValueValue <> "%NV%" OrElse lTempSecValue.HasChildNodes Then
                    lTempSecValueExists = True
                End If
                Try
                    lItemNode.RemoveChild(lTempSecValue)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try

            End If

            Dim lTempCatValue As System.Xml.XmlElement
            lTempCatValue = lItemNode.SelectSingleNode("bi:param[@name='TITLE_SEC_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)
            Dim lTempCatValueValue As String
            lTempCatValueValue = "%NV%"
            If Not lTempCatValue Is Nothing Then
                lTempCatValueValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lTempCatValue, "value", "%NV%")
                If lTempCatValueValue <> "%NV%" OrElse lTempCatValue.HasChildNodes Then
                    lTempValueExists = True
                End If
                Try
                    lItemNode.RemoveChild(lTempCatValue)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If
            Dim lTempCatSecValue As System.Xml.XmlElement
            lTempCatSecValue = lItemNode.SelectSingleNode("bi:param[@name='TITLE_SEC_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)
            Dim lTempCatSecValueValue As String
            lTempCatSecValueValue = "%NV%"
            If Not lTempCatSecValue Is Nothing Then
                lTempCatSecValueValue = BExXMLServices.BExXMLShared.ParseAttrStringVal(lTempCatSecValue, "value", "%NV%")
                If lTempCatSecValueValue <> "%NV%" OrElse lTempCatSecValue.HasChildNodes Then
                    lTempSecValueExists = True
                End If
                Try
                    lItemNode.RemoveChild(lTempCatSecValue)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If

            ' Always appended as the item's last child, replacing the detached original, which is
            ' not re-attached on this path.
            Dim lOverrideAxisTitleBI As System.Xml.XmlElement
            lOverrideAxisTitleBI = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lOverrideAxisTitleBI.SetAttribute("name", "OVERRIDE_AXIS_DESC")
            lOverrideAxisTitleBI.SetAttribute("type", "CHOICE")

            If lTempValueExists Or lTempSecValueExists Then
                lOverrideAxisTitleBI.SetAttribute("value", "X")
                Dim lTempVal As System.Xml.XmlElement
                lTempVal = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                lTempVal.SetAttribute("name", "CONT_AXIS_DESC")
                lTempVal.SetAttribute("type", "COMPOSITE")
                lOverrideAxisTitleBI.AppendChild(lTempVal)

                If lTempValueValue <> "%NV%" OrElse (Not lTempValue Is Nothing AndAlso lTempValue.HasChildNodes) Then
                    Dim lTarCatParam As System.Xml.XmlElement
                    lTarCatParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarCatParam.SetAttribute("name", "TITLE_CATEGORY_AXIS")
                    lTarCatParam.SetAttribute("value", lTempValueValue)
                    AppendBiTextNodeAfter(lTempValue, lTarCatParam)
                    lTempVal.AppendChild(lTarCatParam)
                End If
                If lTempSecValueValue <> "%NV%" OrElse (Not lTempSecValue Is Nothing AndAlso lTempSecValue.HasChildNodes) Then
                    Dim lTarValueParam As System.Xml.XmlElement
                    lTarValueParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarValueParam.SetAttribute("name", "TITLE_VALUE_AXIS")
                    lTarValueParam.SetAttribute("value", lTempSecValueValue)
                    AppendBiTextNodeAfter(lTempSecValue, lTarValueParam)
                    lTempVal.AppendChild(lTarValueParam)
                End If

                If lTempCatValueValue <> "%NV%" OrElse (Not lTempCatValue Is Nothing AndAlso lTempCatValue.HasChildNodes) Then
                    Dim lTarCatSecParam As System.Xml.XmlElement
                    lTarCatSecParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarCatSecParam.SetAttribute("name", "TITLE_SEC_CATEGORY_AXIS")
                    lTarCatSecParam.SetAttribute("value", lTempCatValueValue)
                    AppendBiTextNodeAfter(lTempCatValue, lTarCatSecParam)
                    lTempVal.AppendChild(lTarCatSecParam)
                End If

                If lTempCatSecValueValue <> "%NV%" OrElse (Not lTempCatSecValue Is Nothing AndAlso lTempCatSecValue.HasChildNodes) Then
                    Dim lTarValueSecParam As System.Xml.XmlElement
                    lTarValueSecParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lTarValueSecParam.SetAttribute("name", "TITLE_SEC_VALUE_AXIS")
                    lTarValueSecParam.SetAttribute("value", lTempCatSecValueValue)
                    AppendBiTextNodeAfter(lTempCatSecValue, lTarValueSecParam)
                    lTempVal.AppendChild(lTarValueSecParam)
                End If

            ElseIf lOverrideAxisTitleValue <> "%NV%" Then
                lOverrideAxisTitleBI.SetAttribute("value", " ")
            Else
                lOverrideAxisTitleBI.SetAttribute("value", lOverrideAxisTitleValue)
            End If
            lItemNode.AppendChild(lOverrideAxisTitleBI)
        Catch exp As Exception
            Log.Trace.Exception(exp, Nothing)
        End Try
    End Sub

    ' Delegate to help merge the statement titles and axis titles and units for backward compatibility
    Private Shared Sub MixChartNodesAfterCancel_TitleAxis(ByRef lDefaultOrLibNode As System.Xml.XmlNode, ByRef lItemNode As System.Xml.XmlElement, ByRef lOverrideAxisTitle As System.Xml.XmlNode)
        ' Restores the detached OVERRIDE_AXIS_DESC and removes the four flat title params, leaving
        ' the titles as they were before editing.
        Try
            If Not lOverrideAxisTitle Is Nothing Then
                lItemNode.AppendChild(lOverrideAxisTitle)
            End If
            Dim lTempValueExists As System.Xml.XmlElement
            lTempValueExists = lItemNode.SelectSingleNode("bi:param[@name='TITLE_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)
            If Not lTempValueExists Is Nothing Then
                Try
                    lItemNode.RemoveChild(lTempValueExists)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If
            Dim lTempSecValueExists As System.Xml.XmlElement
            lTempSecValueExists = lItemNode.SelectSingleNode("bi:param[@name='TITLE_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)
            If Not lTempSecValueExists Is Nothing Then
                Try
                    lItemNode.RemoveChild(lTempSecValueExists)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If
            Dim lTempCatExists As System.Xml.XmlElement
            lTempCatExists = lItemNode.SelectSingleNode("bi:param[@name='TITLE_SEC_CATEGORY_AXIS']", BINamespaceManager.xmlnsmgr)
            If Not lTempCatExists Is Nothing Then
                Try
                    lItemNode.RemoveChild(lTempCatExists)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If

            Dim lTempCatSecExists As System.Xml.XmlElement
            lTempCatSecExists = lItemNode.SelectSingleNode("bi:param[@name='TITLE_SEC_VALUE_AXIS']", BINamespaceManager.xmlnsmgr)
            If Not lTempCatSecExists Is Nothing Then
                Try
                    lItemNode.RemoveChild(lTempCatSecExists)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If
        Catch exp As Exception
            Log.Trace.Exception(exp, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Shared across all instances: holds the legend type element captured before editing until the
    ''' cancel path re-appends it. A later MaintainChart call overwrites it, and it is not cleared
    ''' after use.
    ''' </summary>
    Private Shared Property mLegendTypeElement() As System.Xml.XmlElement
        Get
            mLegendTypeElement = lLegendTypeElement
        End Get
        Set(ByVal Value As System.Xml.XmlElement)
            lLegendTypeElement = Value
        End Set
    End Property
    Private Shared lLegendTypeElement As System.Xml.XmlElement

    ' Delegate to help merge the statement titles and axis titles and units for backward compatibility
    Private Shared Sub MixChartNodesBeforeEdit_LegendType(ByRef lDefaultOrLibNode As System.Xml.XmlNode, ByRef lItemNode As System.Xml.XmlElement, ByRef lLegendTypeOrg As System.Xml.XmlElement, ByVal iLegendtypeOrgIsFromLibItem As Boolean)
        ' Replaces the item's LEGEND_TYPE with three flat params the dialog understands.
        ' LEGEND_TYPE_TEMP carries the original type for Run, LEGEND_VISIBLE is derived from the
        ' type, and LEGEND_POSITION is taken from the type's LEGEND_POSITION child. When the type
        ' came from the library, RemoveChild fails because it is not the item's child, and that
        ' error is not logged.
        Try


            If lLegendTypeOrg Is Nothing Then
                Log.Trace.Fail("Nothing?", "")
            Else
                mLegendTypeElement = lLegendTypeOrg
            End If

            Try
                lItemNode.RemoveChild(lLegendTypeOrg)
            Catch exp As Exception
                If iLegendtypeOrgIsFromLibItem = False Then
                    Log.Trace.Exception(exp, Nothing)
                End If
            End Try

            Dim lTempLegendType As String
            ' A type element without a value attribute yields %NV%, which is treated as a visible
            ' legend below.
            lTempLegendType = BExXMLServices.BExXMLShared.ParseAttrStringVal(lLegendTypeOrg, "value", "%NV%")

            Dim lTempParam As System.Xml.XmlElement
            lTempParam = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lTempParam.SetAttribute("name", "LEGEND_TYPE_TEMP")
            lTempParam.SetAttribute("value", lTempLegendType)
            lItemNode.AppendChild(lTempParam)

            Dim lDefaultLegendPositionParam As System.Xml.XmlElement
            ' The default position comes from a LEGEND_POSITION child nested inside the legend
            ' type element, not from a top-level param.
            lDefaultLegendPositionParam = lLegendTypeOrg.SelectSingleNode("bi:param[@name='LEGEND_POSITION']", BINamespaceManager.xmlnsmgr)

            Dim lDefaultLegendPosition As String
            lDefaultLegendPosition = "%NV%"
            If Not lDefaultLegendPositionParam Is Nothing OrElse lTempLegendType <> "LEGEND_POSITION" Then
                lDefaultLegendPosition = BExXMLServices.BExXMLShared.ParseAttrStringVal(lDefaultLegendPositionParam, "value", "%NV%")
            End If

            Dim lNewLegendBoolean As System.Xml.XmlElement
			lNewLegendBoolean = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
			lNewLegendBoolean.SetAttribute("name", "LEGEND_VISIBLE")

            ' Mapping: DATATABLE and NONE give false; LEGEND_POSITION, LEGEND_ONLY, no value, and
            ' any unknown type give true, the last also with a trace failure.
            If lTempLegendType = "DATATABLE" Then
                lNewLegendBoolean.SetAttribute("value", "false")
            ElseIf lTempLegendType = "LEGEND_POSITION" Then
                lNewLegendBoolean.SetAttribute("value", "true")
            ElseIf lTempLegendType = "NONE" Then
                lNewLegendBoolean.SetAttribute("value", "false")
            ElseIf lTempLegendType = "LEGEND_ONLY" Then
                lNewLegendBoolean.SetAttribute("value", "true")
            ElseIf lTempLegendType = "%NV%" Then
                lNewLegendBoolean.SetAttribute("value", "true")
            Else
                lNewLegendBoolean.SetAttribute("value", "true")
                Log.Trace.Fail("Unknown Legent Type " & lTempLegendType, "")
            End If
			
			Dim lNewLegendPos As System.Xml.XmlElement
			lNewLegendPos = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
			lNewLegendPos.SetAttribute("name", "LEGEND_POSITION")
			lNewLegendPos.SetAttribute("value", lDefaultLegendPosition)
			
            ' Visibility is appended before position, both after LEGEND_TYPE_TEMP, and all of them
            ' at the end of the item's children.
            lItemNode.AppendChild(lNewLegendBoolean)
            lItemNode.AppendChild(lNewLegendPos)
        Catch exp As Exception
            Log.Trace.Exception(exp, Nothing)

        End Try
    End Sub

    ' Delegate to help merge the statement titles and axis titles and units for backward compatibility
    Private Shared Sub MixChartNodesAfterEdit_LegendType(ByRef lDefaultOrLibNode As System.Xml.XmlNode, ByRef lItemNode As System.Xml.XmlElement, ByRef lLegendTypeOrg As System.Xml.XmlElement)
        ' Rebuilds one legend type element from the dialog's LEGEND_VISIBLE, LEGEND_POSITION and
        ' LEGEND_ALIGNMENT params, and drops LEGEND_ONLY. The new element first copies the
        ' original name and value. It is inserted where LEGEND_VISIBLE was, and then only its
        ' value and nested position child are adjusted per case below.
        Try
            Dim lLegenTypeCorrection As System.Xml.XmlElement
            lLegenTypeCorrection = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            Dim lLegendPositionCorrection As System.Xml.XmlElement
            lLegendPositionCorrection = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")

            Dim lDefaultLegendType As String
            lDefaultLegendType = "%NV%"

            If lLegendTypeOrg Is Nothing Then
                Log.Trace.Fail("Nothing?", "")
            Else
                Try
                    ' The original may already be detached (or belong to the library), so a failed
                    ' removal is ignored.
                    lItemNode.RemoveChild(lLegendTypeOrg)
                Catch e As Exception
                End Try
                lLegenTypeCorrection.SetAttribute("name", lLegendTypeOrg.GetAttribute("name"))
                lLegenTypeCorrection.SetAttribute("value", lLegendTypeOrg.GetAttribute("value"))

                lDefaultLegendType = BExXMLServices.BExXMLShared.ParseAttrStringVal(lLegendTypeOrg, "value", "%NV%")

            End If

            Dim lLegendVisiblityParam As System.Xml.XmlElement
            lLegendVisiblityParam = lItemNode.SelectSingleNode("bi:param[@name='LEGEND_VISIBLE']", BINamespaceManager.xmlnsmgr)
            If lLegendVisiblityParam Is Nothing Then
                Log.Trace.Fail("Nothing? Not allowed!", "")
            End If
            Dim lLegendVisibleBoolean As Boolean
            ' A missing or unparsable visibility value reads as False, which leads to a NONE type
            ' in most branches below.
            lLegendVisibleBoolean = BExXMLServices.BExXMLShared.ParseAttrBoolVal(lLegendVisiblityParam, "value", False)

            Dim lLegendPositionParam As System.Xml.XmlElement
            lLegendPositionParam = lItemNode.SelectSingleNode("bi:param[@name='LEGEND_POSITION']", BINamespaceManager.xmlnsmgr)
            If lLegendPositionParam Is Nothing Then
                Log.Trace.Fail("Nothing? Not allowed!", "")
            End If
            Dim lLegendPos As String
            lLegendPos = BExXMLServices.BExXMLShared.ParseAttrStringVal(lLegendPositionParam, "value", "%NV%")


            Dim lLegendAlignParam As System.Xml.XmlElement
            lLegendAlignParam = lItemNode.SelectSingleNode("bi:param[@name='LEGEND_ALIGNMENT']", BINamespaceManager.xmlnsmgr)
            If lLegendAlignParam Is Nothing Then
                Log.Trace.Fail("Nothing? Not allowed!", "")
            End If
            Dim lLegendAlingment As String
            lLegendAlingment = BExXMLServices.BExXMLShared.ParseAttrStringVal(lLegendAlignParam, "value", "%NV%")

            ' Inserted before the flat params are removed, because InsertAfter needs
            ' LEGEND_VISIBLE still in the item as its reference node.
            lItemNode.InsertAfter(lLegenTypeCorrection, lLegendVisiblityParam)
            Try
                lItemNode.RemoveChild(lLegendVisiblityParam)
            Catch e As Exception
                Log.Debug.Exception(e, Nothing)
            End Try
            Try
                lItemNode.RemoveChild(lLegendPositionParam)
            Catch e As Exception
                Log.Debug.Exception(e, Nothing)
            End Try
            Try
                lItemNode.RemoveChild(lLegendAlignParam)
            Catch e As Exception
                Log.Debug.Exception(e, Nothing)
            End Try
            ' Clean also the legend only parameter of the old chart options
            Dim lOldLegendTitle As System.Xml.XmlElement
            lOldLegendTitle = lItemNode.SelectSingleNode("bi:param[@name='LEGEND_ONLY']", BINamespaceManager.xmlnsmgr)
            If Not lOldLegendTitle Is Nothing Then
                Try
                    lItemNode.RemoveChild(lOldLegendTitle)
                Catch e As Exception
                    Log.Debug.Exception(e, Nothing)
                End Try
            End If
            ' A DATATABLE type that stays hidden keeps the copied value DATATABLE. A visible
            ' DATATABLE becomes LEGEND_ONLY or LEGEND_POSITION with a nested position.
            If lDefaultLegendType = "DATATABLE" Then
                If lLegendVisibleBoolean = True Then
                    If lLegendAlingment = "OnlyLegend" Then
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_ONLY")
                    Else
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("name", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("value", lLegendPos)
                        lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                    End If
                End If

            ElseIf lDefaultLegendType = "LEGEND_POSITION" Then
                If lLegendVisibleBoolean = True Then
                    If lLegendAlingment = "OnlyLegend" Then
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_ONLY")
                    Else
                        lLegendPositionCorrection.SetAttribute("name", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("value", lLegendPos)
                        lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                    End If
                Else
                    lLegenTypeCorrection.SetAttribute("value", "NONE")
                End If
            ElseIf lDefaultLegendType = "NONE" Then
                If lLegendVisibleBoolean = True Then
                    If lLegendAlingment = "OnlyLegend" Then
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_ONLY")
                    Else
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("name", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("value", lLegendPos)
                        lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                    End If
                End If
            ElseIf lDefaultLegendType = "LEGEND_ONLY" Then
                If lLegendVisibleBoolean = True Then
                    If lLegendAlingment = "OnlyLegend" Then
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_ONLY")
                    Else
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("name", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("value", lLegendPos)
                        lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                    End If
                Else
                    lLegenTypeCorrection.SetAttribute("value", "NONE")
                    lLegendPositionCorrection.SetAttribute("name", "LEGEND_POSITION")
                    lLegendPositionCorrection.SetAttribute("value", lLegendPos)
                    lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                End If
            ElseIf lDefaultLegendType = "%NV%" Then
                If lLegendVisibleBoolean = True Then
                    If lLegendAlingment = "OnlyLegend" Then
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_ONLY")
                    Else
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("name", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("value", lLegendPos)
                        lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                    End If
                Else
                    lLegenTypeCorrection.SetAttribute("value", "NONE")
                    lLegendPositionCorrection.SetAttribute("name", "LEGEND_POSITION")
                    lLegendPositionCorrection.SetAttribute("value", lLegendPos)
                    lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                End If
            Else
                If lLegendVisibleBoolean = True Then
                    If lLegendAlingment = "OnlyLegend" Then
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_ONLY")
                    Else
                        lLegenTypeCorrection.SetAttribute("value", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("name", "LEGEND_POSITION")
                        lLegendPositionCorrection.SetAttribute("value", lLegendPos)
                        lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                    End If
                Else
                    lLegenTypeCorrection.SetAttribute("value", "NONE")
                    lLegendPositionCorrection.SetAttribute("name", "LEGEND_POSITION")
                    lLegendPositionCorrection.SetAttribute("value", lLegendPos)
                    lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                End If
                Log.Trace.Fail("Legend Type not allowed " & lDefaultLegendType, "")
            End If

        Catch exp As Exception
            Log.Trace.Exception(exp, Nothing)
        End Try
    End Sub

    ' Delegate to help merge the statement titles and axis titles and units for backward compatibility
    Private Shared Sub MixChartNodesAfterCancel_LegendType(ByRef lDefaultOrLibNode As System.Xml.XmlNode, ByRef lItemNode As System.Xml.XmlElement, ByRef lLegendTypeOrg As System.Xml.XmlElement)
        ' Undoes MixChartNodesBeforeEdit_LegendType. When an item-level original is given, it is
        ' restored after LEGEND_VISIBLE, and the dialog's LEGEND_VISIBLE and LEGEND_POSITION are
        ' then removed. When Nothing is passed, because the type came from the library, only the
        ' flat params are removed, so the item again has no LEGEND_TYPE.
        Try
            Dim lLegenTypeCorrection As System.Xml.XmlElement
            lLegenTypeCorrection = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            Dim lLegendPositionCorrection As System.Xml.XmlElement
            lLegendPositionCorrection = lItemNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            Dim lLegendVisiblityParam As System.Xml.XmlElement
            lLegendVisiblityParam = lItemNode.SelectSingleNode("bi:param[@name='LEGEND_VISIBLE']", BINamespaceManager.xmlnsmgr)
            If lLegendVisiblityParam Is Nothing Then
                Log.Trace.Fail("Nothing? Not allowed!", "")
            End If
            Dim lLegendPositionParam As System.Xml.XmlElement
            lLegendPositionParam = lItemNode.SelectSingleNode("bi:param[@name='LEGEND_POSITION']", BINamespaceManager.xmlnsmgr)
            If lLegendPositionParam Is Nothing Then
                Log.Trace.Fail("Nothing? Not allowed!", "")
            End If

            ' For an item-level type, lLegendTypeOrg and the shared element are the same node. So
            ' appending, removing and InsertAfter together leave it placed right after
            ' LEGEND_VISIBLE, which is then removed.
            If Not lLegendTypeOrg Is Nothing Then
                If Not mLegendTypeElement Is Nothing Then
                    lItemNode.AppendChild(mLegendTypeElement)
                End If

                Try
                    lItemNode.RemoveChild(lLegendTypeOrg)
                Catch e As Exception

                End Try

                lLegenTypeCorrection.SetAttribute("name", lLegendTypeOrg.GetAttribute("name"))
                lLegenTypeCorrection.SetAttribute("value", lLegendTypeOrg.GetAttribute("value"))
                Dim lDefaultLegendPositionParam As System.Xml.XmlElement
                lDefaultLegendPositionParam = lLegendTypeOrg.SelectSingleNode("bi:param[@name='LEGEND_POSITION']", BINamespaceManager.xmlnsmgr)

                ' If the original type had no nested position, the flat LEGEND_POSITION is removed
                ' here while it is still the item's child. The later removal then fails and is
                ' ignored.
                If lDefaultLegendPositionParam Is Nothing Then
                    If lLegendPositionParam.ParentNode Is lItemNode Then
                        lItemNode.RemoveChild(lLegendPositionParam)
                    End If
                Else
                    lLegendPositionCorrection.SetAttribute("name", lDefaultLegendPositionParam.GetAttribute("name"))
                    lLegendPositionCorrection.SetAttribute("value", lDefaultLegendPositionParam.GetAttribute("value"))
                    lLegenTypeCorrection.AppendChild(lLegendPositionCorrection)
                End If


                lItemNode.InsertAfter(mLegendTypeElement, lLegendVisiblityParam)
            End If
            Try
                lItemNode.RemoveChild(lLegendVisiblityParam)
            Catch e As Exception
                Log.Debug.Exception(e, Nothing)
            End Try

            Try
                lItemNode.RemoveChild(lLegendPositionParam)
            Catch exp As Exception

            End Try
        Catch exp As Exception
            Log.Trace.Exception(exp, Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Copies the source's bi:text only when the source has no value attribute. For example, a unit
    ''' param holding only a bi:text child keeps that text on the flattened copy.
    ''' </summary>
    Private Shared Sub AppendBiTextNodeBefore(ByVal iOriginalNode As System.Xml.XmlElement, ByRef iTargetNode As System.Xml.XmlElement)
        Dim lAppendTextNode As Boolean
        lAppendTextNode = False
        If iOriginalNode.Attributes.GetNamedItem("value") Is Nothing Then
            lAppendTextNode = True
        End If
        AppendBiTextNode(iOriginalNode, iTargetNode, lAppendTextNode)
    End Sub

    ''' <summary>
    ''' Decides on the target's value instead. A value starting with @, an empty value, or %NV%
    ''' makes the source's bi:text be carried over. For example, value "EUR" keeps the attribute and
    ''' copies no text.
    ''' </summary>
    Private Shared Sub AppendBiTextNodeAfter(ByVal iOriginalNode As System.Xml.XmlNode, ByRef iTargetNode As System.Xml.XmlElement)
        Dim lAppendTextNode As Boolean
        lAppendTextNode = False
        Dim lTempValue As String
        lTempValue = iTargetNode.GetAttribute("value")
        If lTempValue.StartsWith("@") OrElse lTempValue = "" OrElse lTempValue = "%NV%" Then
            lAppendTextNode = True
        End If
        AppendBiTextNode(iOriginalNode, iTargetNode, lAppendTextNode)

    End Sub
    ''' <summary>
    ''' Clones only the first bi:text child of the source into the target. It then removes the
    ''' target's value attribute, so the text element alone carries the parameter. Any exception is
    ''' swallowed, leaving the target as far as it got.
    ''' </summary>
    Private Shared Sub AppendBiTextNode(ByVal iOriginalNode As System.Xml.XmlNode, ByRef iTargetNode As System.Xml.XmlElement, ByVal lAppendTextNode As Boolean)
        Dim lBiText As System.Xml.XmlElement
        ' A source without bi:text leaves the target unchanged, keeping its value attribute even
        ' when copying was requested.
        lBiText = iOriginalNode.SelectSingleNode("./bi:text", BINamespaceManager.xmlnsmgr)
        If Not (lBiText Is Nothing) Then
            If lAppendTextNode Then
                Try
                    iTargetNode.AppendChild(lBiText.Clone)
                    Dim lNewBiText As System.Xml.XmlElement
                    lNewBiText = iTargetNode.OwnerDocument.CreateElement("bi", "text", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    For Each lAttrib As System.Xml.XmlAttribute In lBiText.Attributes
                        lNewBiText.SetAttribute(lAttrib.Name, lAttrib.Value)
                    Next
                    iTargetNode.RemoveAttribute("value")

                Catch exp As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub PubChartFormN_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Reset on each load so a form shown again prompts on close unless Finish or Cancel is
        ' used.
        mDeliberateClosing = False
    End Sub

    ''' <summary>
    ''' Set by the Finish and Cancel buttons so the Closing handler skips the save prompt.
    ''' </summary>
    Private mDeliberateClosing As Boolean = False

    Private Sub ocxChartControl_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ocxChartControl.LostFocus

    End Sub

End Class
