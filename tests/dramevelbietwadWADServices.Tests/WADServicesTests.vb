Imports System.IO
Imports System.Xml
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.wad.WADServices
Imports dramevel.bi.et.wad.wadconst
Imports Xunit

''' <summary>
''' The shared constructor loads the installed metadata once for every fact in the class, and facts
''' that change shared state (metadata folder, item data, connection, server handlers) put it back
''' in Finally.
''' </summary>
Public Class WADServicesTests
  ''' <summary>
  ''' Namespace of the bi: prefix used in every XML fragment below.
  ''' </summary>
  Private Const cBI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
  ''' <summary>
  ''' Points to the MD folder beside the test assembly and ends with a separator, because names are
  ''' appended to it directly.
  ''' </summary>
  Private Shared ReadOnly sMD As String = Path.Combine(Path.GetDirectoryName(GetType(WADServicesTests).Assembly.Location), "MD") & Path.DirectorySeparatorChar

  ''' <summary>The metadata folder installed with the programs (out/MD).</summary>
  Shared Sub New()
    ' The folder is set before Init(Nothing), which is given no file; the CHART_ITEM facts below
    ' depend on the metadata loaded here.
    WADDirectories.SetMetadataURN(sMD)
    WADcMetadata.Init(Nothing)
  End Sub

  ''' <summary>
  ''' Minimal IWebTemplate with no include sources, which is enough for the calls below that require
  ''' a template.
  ''' </summary>
  Private Class Template
    Implements IWebTemplate
    Public ReadOnly Property IncludeTemplateSources() As IDictionary Implements IWebTemplate.IncludeTemplateSources
      Get
        Return Nothing
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Wraps param fragments in a CHART_ITEM item named C1, each in a new document, so every fact
  ''' starts from fresh XML.
  ''' </summary>
  Private Shared Function Item(ByVal iParams As String) As XmlElement
    Dim lDoc As New BExXMLDoc()
    lDoc.LoadXml("<bi:item xmlns:bi='" & cBI & "' type='CHART_ITEM' name='C1'>" & iParams & "</bi:item>")
    Return lDoc.DocumentElement
  End Function

  ''' <summary>
  ''' Lists the direct children as name=value joined by commas, and a missing attribute gives an
  ''' empty part, for example 'LAYOUT='. Every child must be an element, since the loop casts each
  ''' one to XmlElement.
  ''' </summary>
  Private Shared Function Names(ByVal iNode As XmlElement) As String
    Dim lNames As New List(Of String)
    For Each lChild As XmlElement In iNode.ChildNodes
      lNames.Add(lChild.GetAttribute("name") & "=" & lChild.GetAttribute("value"))
    Next
    Return String.Join(",", lNames.ToArray())
  End Function

  <Fact>
  Public Sub OverlayTakesEarlierValuesOnlyWhereTargetHasNone()
    ' %NV% marks WIDTH as unset in the target, while TITLE has a value of its own.
    Dim lTarget As XmlElement = Item("<bi:param name='WIDTH' value='%NV%'/><bi:param name='TITLE' value='mine'/>")
    Dim lEarlier As XmlElement = Item("<bi:param name='WIDTH' value='300'/><bi:param name='TITLE' value='theirs'/><bi:param name='HEIGHT' value='200'/>")
    WADsParameterOverride.OverlayParameterSet(lTarget, lEarlier)
    ' WIDTH takes 300 from the earlier set and TITLE keeps 'mine'. HEIGHT, which the target
    ' lacked, is added ahead of the target's own parameters.
    Assert.Equal("HEIGHT=200,WIDTH=300,TITLE=mine", Names(lTarget))
  End Sub

  <Fact>
  Public Sub OverlayCopiesTheEarlierContentOfAnUnsetParameterInItsOrder()
    Dim lTarget As XmlElement = Item("<bi:param name='CHART_CUSTOMIZING' value='%NV%'/>")
    ' Here the earlier value is held as child content, including a comment, rather than in a value
    ' attribute.
    Dim lEarlier As XmlElement = Item("<bi:param name='CHART_CUSTOMIZING'><Types/><!-- axes --><Axes/></bi:param>")
    WADsParameterOverride.OverlayParameterSet(lTarget, lEarlier)
    ' The earlier child nodes, the comment included, are copied in their order into the unset
    ' target parameter.
    Assert.Equal("<Types /><!-- axes --><Axes />", lTarget.FirstChild.InnerXml)
  End Sub

  <Fact>
  Public Sub CleanseRemovesOverlayHelpers()
    ' WIDTH is unset (%NV%) and has only a previous value, while TITLE carries every helper
    ' attribute plus a prevvalue child.
    Dim lSet As XmlElement = Item("<bi:param name='WIDTH' value='%NV%' prevvalue='300'/>" &
      "<bi:param name='TITLE' value='x' prevvalue='y' prevvaluedescription='d' sampleline='true'><bi:prevvalue/></bi:param>")
    WADsPrepareParameterSet.CleanseParameterSet(lSet)
    ' The unset WIDTH is removed completely.
    Assert.Equal("TITLE=x", Names(lSet))
    ' Only name and value remain on TITLE: prevvalue, prevvaluedescription and sampleline are
    ' stripped, and the prevvalue child is removed as well.
    Assert.Equal(2, lSet.FirstChild.Attributes.Count)
    Assert.False(lSet.FirstChild.HasChildNodes)
  End Sub

  <Fact>
  Public Sub ArrangeOrdersParametersLikeTheReference()
    Dim lSet As XmlElement = Item("<bi:param name='TITLE' value='c'/><bi:param name='HEIGHT' value='2'/><bi:param name='WIDTH' value='1'/>")
    Dim lReference As XmlElement = Item("<bi:param name='WIDTH'/><bi:param name='HEIGHT'/><bi:param name='TITLE'/>")
    ' SortedFull reorders the set to follow the sequence of the reference.
    WADsPrepareParameterSet.ArrangeParameterSet(lSet, WADsPrepareParameterSet.EnumParameterSortOrder.SortedFull, lReference)
    Assert.Equal("WIDTH=1,HEIGHT=2,TITLE=c", Names(lSet))
  End Sub

  <Fact>
  Public Sub ArrangePlacesLateAndMovedOutParametersByTheReference()
    ' TITLE is placed before HEIGHT here, so one parameter has to move behind another.
    Dim lSet As XmlElement = Item("<bi:param name='WIDTH' value='1'/><bi:param name='TITLE' value='c'/><bi:param name='HEIGHT' value='2'/>")
    Dim lReference As XmlElement = Item("<bi:param name='WIDTH'/><bi:param name='HEIGHT'/><bi:param name='TITLE'/>")
    WADsPrepareParameterSet.ArrangeParameterSet(lSet, WADsPrepareParameterSet.EnumParameterSortOrder.SortedFull, lReference)
    Assert.Equal("WIDTH=1,HEIGHT=2,TITLE=c", Names(lSet))

    ' FONT sits three levels below LAYOUT, inside AXIS and LABEL.
    lSet = Item("<bi:param name='LAYOUT'><bi:param name='AXIS'><bi:param name='LABEL'>" &
      "<bi:param name='FONT' value='Arial'/></bi:param></bi:param></bi:param><bi:param name='COLORS'/>")
    ' The reference puts FONT directly under LAYOUT, with AXIS and LABEL at top level after
    ' COLORS.
    lReference = Item("<bi:param name='LAYOUT'><bi:param name='FONT'/></bi:param><bi:param name='COLORS'/>" &
      "<bi:param name='AXIS'/><bi:param name='LABEL'/>")
    WADsPrepareParameterSet.ArrangeParameterSet(lSet, WADsPrepareParameterSet.EnumParameterSortOrder.SortedFull, lReference)
    ' AXIS and LABEL leave LAYOUT and become top-level siblings in reference order, and none of
    ' them carries a value.
    Assert.Equal("LAYOUT=,COLORS=,AXIS=,LABEL=", Names(lSet))
    ' FONT, with its value, ends up directly under LAYOUT.
    Assert.Equal("FONT=Arial", Names(CType(lSet.FirstChild, XmlElement)))
    ' LABEL is left with no children once its FONT has moved to LAYOUT.
    Assert.Equal("", Names(CType(lSet.LastChild, XmlElement)))
  End Sub

  <Fact>
  Public Sub ArrangeDocumentOrdersItemParametersByMetadata()
    Dim lDoc As New BExXMLDoc()
    ' A whole page is passed, so the items are located inside bisp.
    lDoc.LoadXml("<bi:bisp xmlns:bi='" & cBI & "'><bi:item type='CHART_ITEM' name='C1'><bi:param name='TITLE' value='t'/>" &
                 "<bi:param name='WIDTH' value='9'/><bi:param name='DATA_PROVIDER_REF' value='DP_1'/></bi:item></bi:bisp>")
    WADsPrepareParameterSet.ArrangeDocument(lDoc, New Template())
    ' The order comes from the CHART_ITEM metadata in the installed folder: DATA_PROVIDER_REF,
    ' then WIDTH, then TITLE.
    Assert.Equal("DATA_PROVIDER_REF=DP_1,WIDTH=9,TITLE=t", Names(CType(lDoc.DocumentElement.FirstChild, XmlElement)))
    ' Mass-update mode must be off again once arranging has finished.
    Assert.False(lDoc.MassUpdateInProgress)
  End Sub

  <Fact>
  Public Sub ItemTreesFollowTheSortOrder()
    ' Grouped places parameters inside group elements; the first group is PGR_DATA_BINDING,
    ' holding only DATA_PROVIDER_REF with no value.
    Dim lGrouped As XmlElement = WADsMDItemMetaDataParameter.GetMDItemTree("CHART_ITEM", WADsPrepareParameterSet.EnumParameterSortOrder.Grouped)
    Assert.Equal("PGR_DATA_BINDING", CType(lGrouped.FirstChild, XmlElement).GetAttribute("GROUPNAME"))
    Assert.Equal("DATA_PROVIDER_REF=", Names(CType(lGrouped.FirstChild, XmlElement)))
    ' GroupedFull also holds nested parameters with their defaults: LEGEND_TYPE, one group level
    ' down, contains LEGEND_POSITION with default E.
    Dim lFull As XmlElement = WADsMDItemMetaDataParameter.GetMDItemTree("CHART_ITEM", WADsPrepareParameterSet.EnumParameterSortOrder.GroupedFull)
    Assert.Equal("LEGEND_POSITION=E", Names(CType(lFull.SelectSingleNode("*/*[@name='LEGEND_TYPE']"), XmlElement)))
    ' Alphabetic order puts CHART_CUSTOMIZING first among the item's parameters.
    Dim lByName As XmlElement = WADsMDItemMetaDataParameter.GetMDItemTree("CHART_ITEM", WADsPrepareParameterSet.EnumParameterSortOrder.Alphabetic)
    Assert.Equal("CHART_CUSTOMIZING", CType(lByName.FirstChild, XmlElement).GetAttribute("name"))
  End Sub

  <Fact>
  Public Sub CompletedItemTreesTakeTheValuesOfTheirOwnItem()
    ' NOTE is not a CHART_ITEM parameter in the metadata, yet it is appended at the end of the
    ' completed tree with its value.
    Dim lNote As XmlElement = WADsMDItemMetaDataParameter.GetItemTreeCompleted("CHART_ITEM", WADsPrepareParameterSet.EnumParameterSortOrder.SortedFull, Item("<bi:param name='NOTE' value='n'/>"))
    Assert.EndsWith(",NOTE=n", Names(lNote))
    Dim lOrders As Array = [Enum].GetValues(GetType(WADsPrepareParameterSet.EnumParameterSortOrder))
    ' Every order's tree is cached first, so trees holding WIDTH stand beside the one completed.
    For Each lOrder As WADsPrepareParameterSet.EnumParameterSortOrder In lOrders
      ' The result is discarded, since only filling the cache matters here.
      WADsMDItemMetaDataParameter.GetMDItemTree("CHART_ITEM", lOrder)
    Next
    For Each lOrder As WADsPrepareParameterSet.EnumParameterSortOrder In lOrders
      ' In some orders WIDTH sits inside a group, so it is searched for at any depth.
      Dim lTree As XmlElement = WADsMDItemMetaDataParameter.GetItemTreeCompleted("CHART_ITEM", lOrder, Item("<bi:param name='WIDTH' value='500'/>"))
      Dim lWidth As XmlElement = CType(lTree.SelectSingleNode(".//*[@name='WIDTH']"), XmlElement)
      Assert.NotNull(lWidth)
      Assert.Equal("500", lWidth.GetAttribute("value"))
    Next
    ' The values and parameters of earlier completions stay out of the cache and of later results.
    Dim lNext As XmlElement = WADsMDItemMetaDataParameter.GetItemTreeCompleted("CHART_ITEM", WADsPrepareParameterSet.EnumParameterSortOrder.SortedFull, Item("<bi:param name='TITLE' value='t'/>"))
    ' TITLE takes t, while neither NOTE nor WIDTH=500 from earlier calls shows up, and WIDTH is
    ' back at its default of 300.
    Assert.Equal("DATA_PROVIDER_REF=,WIDTH=300,HEIGHT=200,CHART_TYPE=COLUMNS,TITLE=t,SUBTITLE=,LEGEND_TYPE=LEGEND_POSITION,CHART_CUSTOMIZING=", Names(lNext))
    ' The cached SortedFull tree still has an empty TITLE, so completion left the cached tree
    ' unchanged.
    Assert.Equal("DATA_PROVIDER_REF=,WIDTH=300,HEIGHT=200,CHART_TYPE=COLUMNS,TITLE=,SUBTITLE=,LEGEND_TYPE=LEGEND_POSITION,CHART_CUSTOMIZING=",
                 Names(WADsMDItemMetaDataParameter.GetMDItemTree("CHART_ITEM", WADsPrepareParameterSet.EnumParameterSortOrder.SortedFull)))
  End Sub

  <Fact>
  Public Sub MetadataParametersAndItemsAreDescribed()
    ' WIDTH is atomic and LEGEND_TYPE is a choice, while a name missing from the metadata is not a
    ' collection.
    Assert.True(WADcMDParam.isAtomicParameter("WIDTH"))
    Assert.True(WADcMDParam.isChoiceParameter("LEGEND_TYPE"))
    Assert.False(WADcMDParam.isCollectionParameter("UNKNOWN"))
    Assert.Equal(WADcMDParam.ENUMTypeName.INT, WADcMDParam.getMDParam("WIDTH", "CHART_ITEM").DisplayType)
    ' For CHART_ITEM, DATA_PROVIDER_REF has display type DD and is mandatory.
    Assert.Equal(WADcMDParam.ENUMTypeName.DD, WADcMDParam.getMDParam("DATA_PROVIDER_REF", "CHART_ITEM").DisplayType)
    Assert.True(WADcMDParam.getMDParam("DATA_PROVIDER_REF", "CHART_ITEM").MANDATORY)
    ' CHART_ITEM is bound to a data provider, but the data provider item type is not.
    Assert.True(WADsMDItemMetaDataParameter.IsDataproviderBoundItem("CHART_ITEM"))
    Assert.False(WADsMDItemMetaDataParameter.IsDataproviderBoundItem("QUERY_VIEW_DATA_PROVIDER"))
    Assert.True(WADsMDItemMetaDataParameter.GetMDItem("CHART_ITEM").hasWidth)
    ' An unknown item still returns an object from GetMDItem, and that object reports no width.
    Assert.False(WADsMDItemMetaDataParameter.GetMDItem("UNKNOWN_ITEM").hasWidth)
    Assert.Equal("Chart", WADsMDItemMetaDataParameter.MDItemText("CHART_ITEM"))
  End Sub

  <Fact>
  Public Sub ParameterNodeValueOverridesTheDefaultOnlyWhereItHasOne()
    ' WIDTH has no value attribute, while UNKNOWN has a value but no metadata.
    Dim lItem As XmlElement = Item("<bi:param name='WIDTH'/><bi:param name='UNKNOWN' value='1'/>")
    Dim lWidth As XmlElement = CType(lItem.FirstChild, XmlElement)
    Dim lUnknown As XmlElement = CType(lItem.LastChild, XmlElement)
    ' With no value on the node, the metadata default of 300 stays, and both entry points agree on
    ' it.
    Assert.Equal("300", WADcMDParam.getMDParamOverwrite(lWidth).DefaultValue)
    Assert.Equal("300", WADcMDParamContext.constructMDParamOverwrite("WIDTH", "CHART_ITEM", lWidth).DefaultValue)
    ' A parameter missing from the metadata gives Nothing from both entry points.
    Assert.Null(WADcMDParam.getMDParamOverwrite(lUnknown))
    Assert.Null(WADcMDParamContext.constructMDParamOverwrite("UNKNOWN", "CHART_ITEM", lUnknown))
  End Sub

  <Fact>
  Public Sub ValueXmlThatIsNoXmlKeepsTheParameterContent()
    Dim lItem As XmlElement = Item("<bi:param name='CHART_CUSTOMIZING'><Types/></bi:param>")
    Dim lInstance As WADcParameterInstance = WADcParameterInstance.createParameterInstance(CType(lItem.FirstChild, XmlElement), New Template())
    ' '<Types>' is not well-formed, so the earlier content is kept and read back as <Types />.
    lInstance.SetValueXML("<Types>")
    Assert.Equal("<Types />", lInstance.ValueXML)
  End Sub

  <Fact>
  Public Sub CommandParameterNodeIsReturnedWhetherCreatedOrFound()
    Dim lDoc As New BExXMLDoc()
    lDoc.LoadXml("<bi:command xmlns:bi='" & cBI & "' type='SET_ITEM_PARAMETERS'/>")
    ' The SET_ITEM_PARAMETERS command starts out empty, so the first call creates the node as its
    ' first child.
    Dim lCreated As XmlElement = WADcCommand.AlignMItemParameterNodeCreating(lDoc.DocumentElement, "CHART_ITEM")
    Assert.Same(lDoc.DocumentElement.FirstChild, lCreated)
    ' The second call must find and return that same node rather than add another one.
    Assert.Same(lCreated, WADcCommand.AlignMItemParameterNodeCreating(lDoc.DocumentElement, "CHART_ITEM"))
  End Sub

  <Fact>
  Public Sub KeyValuesAreFoundByKeyThroughTheDropDownInterface()
    Dim lSet As New WADKeyValueSet("F4:X")
    ' Two rows: key A with text Alpha, and the no-value key %NV%.
    lSet.Add(1, 1, "F4:X", "A", "Alpha", "Alpha", False, Date.Now, "LI", False)
    lSet.Add(2, 2, "F4:X", "%NV%", "%NV%", "%NV%", False, Date.Now, "LI", False)
    Assert.Equal("Alpha", WADKeyValueSet.GetValueKey(lSet, "A").getText())
    ' For %NV% the text returned is the fixed no-value text, not the stored '%NV%'.
    Assert.Equal(dramevel.bi.et.wad.GlobalConst.cNOVALUEFixText, WADKeyValueSet.GetValueKey(lSet, "%NV%").getText())
    ' A key that is not in the set gives Nothing.
    Assert.Null(WADKeyValueSet.GetValueKey(lSet, "B"))
  End Sub

  <Fact>
  Public Sub ValueHelpAsksTheServerAndReadsItsRows()
    ' The handler answers WEBPUBGETVH with two rows under different element names; the first text
    ' includes PARAMNAME, which shows that the item parameter reaches the server call.
    Dim lHandler As RRXWS.WEBPUBGETVHHandler =
      Sub(aux, obj, itemParam, xpath, ByRef mode, ByRef messages, ByRef result, ByRef subrc, ByRef tParams, ByRef tF4, ByRef tHtml, ByRef tMessages, ByRef status)
        result = "<result><valuehelp key='DP_1' text='Sales " & itemParam.PARAMNAME & "'/><m:value key='DP_2' text='Costs'/></result>"
        messages = ""
        subrc = 0
      End Sub
    ' The handler is set on the shared RRXWS object and cleared again in Finally.
    CommunicationFactory.RRXWS.WEBPUBGETVH = lHandler
    Try
      Dim lAux As New BExXMLDoc()
      lAux.LoadXml("<bi:bisp xmlns:bi='" & cBI & "'/>")
      Dim lObj As New BExXMLDoc()
      lObj.LoadXml("<bi:item xmlns:bi='" & cBI & "' type='CHART_ITEM'/>")
      Dim lItemParam As New RRXWS.RSZWMD_X_ITEMPARAM With {.PARAMNAME = "DATA_PROVIDER_REF"}
      Dim lResult As WADKeyValueSet = WADF4HelpProvider.GetValueHelps(New RRXWS.RSWEBPUB_T_PARAMETER, lItemParam, lAux, lObj, "", New RRXWS.RSWEBPUB_T_ATR_F4, New WADKeyValueSet("F4:DP"))
      ' Both rows are read, whatever their element name.
      Assert.Equal("Sales DATA_PROVIDER_REF", WADKeyValueSet.GetValueKey(lResult, "DP_1").getText())
      Assert.Equal("Costs", WADKeyValueSet.GetValueKey(lResult, "DP_2").getText())
    Finally
      CommunicationFactory.RRXWS.WEBPUBGETVH = Nothing
    End Try
  End Sub

  <Fact>
  Public Sub ValueHelpWithoutConnectionShowsTheErrorAndReturnsTheSetPassedIn()
    Dim lAux As New BExXMLDoc()
    lAux.LoadXml("<bi:bisp xmlns:bi='" & cBI & "'/>")
    Dim lObj As New BExXMLDoc()
    lObj.LoadXml("<bi:item xmlns:bi='" & cBI & "' type='CHART_ITEM'/>")
    Dim lSet As New WADKeyValueSet("F4:DP")
    ' With no handler and no connection, the call opens an error dialog, which DialogShownBy
    ' closes, and returns the very set it was given.
    Assert.NotNull(DialogShownBy(Sub() Assert.Same(lSet, WADF4HelpProvider.GetValueHelps(New RRXWS.RSWEBPUB_T_PARAMETER, New RRXWS.RSZWMD_X_ITEMPARAM, lAux, lObj, "", New RRXWS.RSWEBPUB_T_ATR_F4, lSet))))
  End Sub

  <Fact>
  Public Sub ServerMessagesAreConvertedForDisplay()
    Dim lMessages As New RRXWS.BICS_PROV_T_MESSAGE
    ' One warning whose text holds placeholder &1, with Q1 as its first variable.
    lMessages.Add(New RRXWS.BICS_PROV_MESSAGE With {.MSGTY = "W", .MSGID = "BRAIN", .MSGNO = "007", .TEXT = "Query &1 changed", .MSGV1 = "Q1", .CONTEXT_ID = 4})
    Dim lConverted = WADRFCMessageDisplay.ConvertRRXWSMessagesToRZX2Messages(lMessages)
    Assert.Equal(1, lConverted.Count)
    ' Type, number, class, variable and CONTEXT_ID all carry across unchanged.
    Assert.Equal("W 007 BRAIN Q1 4", lConverted(0).MSGTY & " " & lConverted(0).MSGNO & " " & lConverted(0).MSGID & " " & lConverted(0).MSGV1 & " " & lConverted(0).CONTEXT_ID)
    ' An empty message table with return code 0 gives 0.
    Assert.Equal(0, WADRFCMessageDisplay.processRFCResult(New RZX2.BICS_PROV_T_MESSAGE, 0, "", "X"))
  End Sub

  <Fact>
  Public Sub TemplateReleaseIsComparedWithTheServerRelease()
    CommunicationFactory.Connect(New BExSAPConnection With {.ServerVersion = "70012/0000"})
    Try
      ' With this server version string and this template version number, CompareVersions reports
      ' neither lower nor higher.
      Dim lResult() As String = New WADVersionServices.Version(701203001).CompareVersions()
      Assert.DoesNotContain(WADVersionServices.cReleaseVersionLower, lResult)
      Assert.DoesNotContain(WADVersionServices.cReleaseVersionHigher, lResult)
    Finally
      CommunicationFactory.Disconnect()
    End Try
  End Sub

  <Fact>
  Public Sub TemplateIsUpdatedByEachVersionRule()
    ' A new folder under the temp path for each run keeps the rule files apart from the installed
    ' metadata.
    Dim lDir As String = Path.Combine(Path.GetTempPath(), "wadmd_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    ' The resource document is loaded while the installed folder is still set, before the location
    ' moves to the empty folder.
    Assert.NotNull(Resources.MDXDOC.DocumentElement)
    WADDirectories.SetMetadataURN(lDir)
    ' The rules are looked up under the language folder in TRANSFORM\RULES, and the path is
    ' resolved before the folder is created.
    Dim lRules As String = BExFileServices.ResolveFilename(WADDirectories.WADMDLANG & "TRANSFORM\RULES\")
    Directory.CreateDirectory(lRules)
    ' Two rules, 0_1 and 1_2, each copy the root and append a step element carrying their number,
    ' so the output shows which rules ran and in what order.
    For i As Integer = 0 To 1
      File.WriteAllText(lRules & "TemplateUpdate_" & i & "_" & (i + 1) & ".xsl",
        "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>" &
        "<xsl:template match='/*'><xsl:copy><xsl:copy-of select='@*|node()'/><step n='" & i & "'/></xsl:copy></xsl:template></xsl:stylesheet>")
    Next
    Dim lConnection As New BExSAPConnection With {.ServerVersion = "70012/0000"}
    ' The object version 2 matches the target of the last rule file, 1_2.
    lConnection.CustomProperties("WAD_OBJ_VERSION") = "2"
    CommunicationFactory.Connect(lConnection)
    Try
      Dim lDoc As New BExXMLDoc()
      lDoc.LoadXml("<template/>")
      Assert.True(WADVersionServices.PerformUpdateTransformationIfNecessary(lDoc, 701203000))
      ' Step 0 before step 1 shows the rules ran in ascending order, each on the result of the one
      ' before.
      Assert.Equal("<template><step n=""0"" /><step n=""1"" /></template>", lDoc.OuterXml)
    Finally
      CommunicationFactory.Disconnect()
      ' The installed metadata folder is restored so later facts read from it again.
      WADDirectories.SetMetadataURN(sMD)
    End Try
  End Sub

  ''' <summary>A page with two data providers and a chart bound to the first.</summary>
  Private Shared Function ChartPage() As BExXMLDoc
    ' DP_2 is not referenced by the chart, so value help can offer it as a choice.
    Dim lDoc As New BExXMLDoc()
    lDoc.LoadXml("<bi:bisp xmlns:bi='" & cBI & "'><bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/>" &
                 "<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_2'/><bi:item type='CHART_ITEM' name='C1'>" &
                 "<bi:param name='DATA_PROVIDER_REF' value='DP_1'/><bi:param name='HEIGHT' value='200'/><bi:param name='TITLE' value='t'/>" &
                 "<bi:param name='LEGEND_TYPE' value='LEGEND_POSITION'><bi:param name='LEGEND_POSITION' value='E'/></bi:param></bi:item></bi:bisp>")
    Return lDoc
  End Function

  Private Shared Function Param(ByVal iDoc As XmlDocument, ByVal iName As String) As WADcParameterInstance
    ' Picks the first param of that name anywhere in the page, nested ones included, and wraps it
    ' with the minimal template.
    Return WADcParameterInstance.createParameterInstance(CType(iDoc.SelectSingleNode("//bi:param[@name='" & iName & "']", BINamespaceManager.xmlnsmgr), XmlElement), New Template())
  End Function

  ''' <summary>Runs iAction with the chart item's metadata snippets of one data type (F4D, SEL).</summary>
  Private Shared Sub WithChartItemData(ByVal iDataType As String, ByVal iData As String(), ByVal iAction As Action)
    ' The shared item data array is replaced as a whole and restored in Finally, so other facts
    ' see the loaded metadata again.
    Dim lOld As WADcMetadata.MItemDataEntry() = WADcMetadata.sMD.Itemdata
    Dim lEntries As New List(Of WADcMetadata.MItemDataEntry)
    For i As Integer = 0 To iData.Length - 1
      ' EntryNumber is the position in iData, counted from 0.
      lEntries.Add(New WADcMetadata.MItemDataEntry With {.MItemName = "CHART_ITEM", .DataType = iDataType, .EntryNumber = i, .Data = iData(i)})
    Next
    WADcMetadata.sMD.Itemdata = lEntries.ToArray()
    Try
      iAction()
    Finally
      WADcMetadata.sMD.Itemdata = lOld
    End Try
  End Sub

  ''' <summary>Runs iAction, closes the first dialog it opens and returns that dialog's title (Nothing if none opened).</summary>
  Private Shared Function DialogShownBy(ByVal iAction As Action) As String
    ' A modal dialog runs its own message loop and raises Idle. The handler records the first
    ' visible form's title and closes it through BeginInvoke once the handler has returned.
    Dim lShown As String = Nothing
    Dim lIdle As EventHandler = Sub(s, e)
                                  For Each lForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                                    ' Checking lShown Is Nothing means only one form is recorded
                                    ' and closed.
                                    If lShown Is Nothing AndAlso lForm.Visible Then
                                      lShown = lForm.Text
                                      lForm.BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub() lForm.Close()))
                                    End If
                                  Next
                                End Sub
    AddHandler System.Windows.Forms.Application.Idle, lIdle
    Try
      iAction()
    Finally
      RemoveHandler System.Windows.Forms.Application.Idle, lIdle
    End Try
    ' Nothing means no visible form appeared while the action ran.
    Return lShown
  End Function

  <Fact>
  Public Sub ServerValueHelpSendsEachDataProviderOnceAndEndsQuietlyOnAnError()
    Dim lDoc As BExXMLDoc = ChartPage()
    Dim lNode As WADcParameterInstance = Param(lDoc, "DATA_PROVIDER_REF")
    ' The handler captures the aux XML it receives, the parameter rows, and the return code it
    ' should answer with.
    Dim lAux As String = Nothing
    Dim lSent As New List(Of String)
    Dim lSubrc As Integer = 0
    CommunicationFactory.RRXWS.WEBPUBGETVH =
      Sub(aux, obj, itemParam, xpath, ByRef mode, ByRef messages, ByRef result, ByRef subrc, ByRef tParams, ByRef tF4, ByRef tHtml, ByRef tMessages, ByRef status)
        lAux = aux
        ' Cleared on each call so that only the rows of the last request are checked.
        lSent.Clear()
        For Each lRow As RRXWS.RSWEBPUB_S_PARAMETER In tParams
          lSent.Add(lRow.PARAMETER & "=" & lRow.VALUE)
        Next
        ' A nonzero lSubrc gives an empty result together with that code.
        result = If(lSubrc = 0, "<result><valuehelp key='DP_2' text='Costs'/></result>", "")
        messages = ""
        subrc = lSubrc
      End Sub
    ' Adds one DATA_PROVIDER row for the provider it is given and extends the key; it is reset to
    ' Nothing in Finally.
    WADF4HelpProvider.AddDPToItParams =
      Sub(dp As XmlElement, tParams As RRXWS.RSWEBPUB_T_PARAMETER, ByRef key As String)
        tParams.Add(New RRXWS.RSWEBPUB_S_PARAMETER With {.PARAMETER = "DATA_PROVIDER", .VALUE = dp.GetAttribute("name")})
        key &= ";DATA_PROVIDER=" & dp.GetAttribute("name")
      End Sub
    ' A connection is opened for the server call and closed in Finally.
    CommunicationFactory.Connect(New BExSAPConnection)
    Try
      Dim lSet As WADKeyValueSet = WADF4HelpProvider.ConstructF4SetServerNew(lNode, lNode.MDParam, New WADKeyValueSet("F4:DP"))
      Assert.Equal("Costs", WADKeyValueSet.GetValueKey(lSet, "DP_2").getText())
      ' Splitting on the element start counts the data_provider elements in the aux XML: two
      ' occurrences give 3 parts, minus 1 gives 2, so each provider is sent once.
      Assert.Equal(2, lAux.Split(New String() {"<bi:data_provider "}, StringSplitOptions.None).Length - 1)
      ' The rows sent are the attribute name and then only the bound provider DP_1, not DP_2.
      Assert.Equal("ATR_NAME=DATA_PROVIDER_REF,DATA_PROVIDER=DP_1", String.Join(",", lSent.ToArray()))
      lSubrc = 4
      ' With return code 4 the method returns Nothing without opening a dialog, which would
      ' otherwise block this fact.
      Assert.Null(WADF4HelpProvider.ConstructF4SetServerNew(lNode, lNode.MDParam, New WADKeyValueSet("F4:DP")))
    Finally
      CommunicationFactory.Disconnect()
      WADF4HelpProvider.AddDPToItParams = Nothing
      CommunicationFactory.RRXWS.WEBPUBGETVH = Nothing
    End Try
  End Sub

  <Fact>
  Public Sub ValueHelpTypeComesFromTheF4DParameterAtTheSamePlace()
    Dim lDoc As BExXMLDoc = ChartPage()
    Dim lNode As WADcParameterInstance = Param(lDoc, "LEGEND_POSITION")
    ' The first snippet is not well-formed and must not stop the lookup. The second gives
    ' LEGEND_POSITION f4type IN under LEGEND_VISIBLE and DP under LEGEND_TYPE.
    WithChartItemData("F4D", New String() {
        "<bi:item type='CHART_ITEM'",
        "<bi:item xmlns:bi='" & cBI & "' type='CHART_ITEM'><bi:param name='LEGEND_VISIBLE'><bi:param name='LEGEND_POSITION' f4type='IN'/></bi:param>" &
        "<bi:param name='LEGEND_TYPE'><bi:param name='LEGEND_POSITION' f4type='DP'/></bi:param></bi:item>"},
      Sub()
        ' In the page, LEGEND_POSITION sits under LEGEND_TYPE, so the DP entry at the same place
        ' is chosen over IN.
        Assert.Equal("DP", WADF4HelpProvider.GetF4TypeOverwriteIfProvided(lNode))
        Dim lSet As WADKeyValueSet = WADF4HelpProvider.getDtv(lNode)
        ' With type DP the list holds data providers such as DP_2, not the chart item C1.
        Assert.NotNull(WADKeyValueSet.GetValueKey(lSet, "DP_2"))
        Assert.Null(WADKeyValueSet.GetValueKey(lSet, "C1"))
      End Sub)
  End Sub

  <Fact>
  Public Sub EverySelectorTriggerOfTheItemIsChecked()
    Dim lDoc As BExXMLDoc = ChartPage()
    ' Triggers come with and without forallinstances; DATA_BINDING_TYPE and WIDTH are absent from
    ' the page, and DATA_PROVIDER_REF has no trigger.
    WithChartItemData("SEL", New String() {
        "<bi:selector xmlns:bi='" & cBI & "'><bi:trigger parameter='DATA_BINDING_TYPE' forallinstances='X'/><bi:trigger parameter='WIDTH' forallinstances='X'/>" &
        "<bi:trigger parameter='HEIGHT' forallinstances='X'/><bi:trigger parameter='SUBTITLE'/><bi:trigger parameter='TITLE'/></bi:selector>"},
      Sub()
        ' HEIGHT, whose trigger has forallinstances, and TITLE, whose trigger has none, both count
        ' as triggers.
        Assert.True(WADSelectorIntegration.IsSelectorTriggerParameter("CHART_ITEM", Param(lDoc, "HEIGHT")))
        Assert.True(WADSelectorIntegration.IsSelectorTriggerParameter("CHART_ITEM", Param(lDoc, "TITLE")))
        Assert.False(WADSelectorIntegration.IsSelectorTriggerParameter("CHART_ITEM", Param(lDoc, "DATA_PROVIDER_REF")))
        ' For TITLE, the trigger element itself is returned.
        Assert.Equal("TITLE", WADSelectorIntegration.GetTriggerXmlElementForParam(Param(lDoc, "TITLE")).GetAttribute("parameter"))
      End Sub)
  End Sub

  <Fact>
  Public Sub ServerMessagesWithoutMaximumTypeAreShown()
    Dim lMessages As New RZX2.BICS_PROV_T_MESSAGE
    lMessages.Add(New RZX2.BICS_PROV_MESSAGE With {.MSGTY = "W", .MSGID = "BRAIN", .MSGNO = "007", .TEXT = "Query changed"})
    ' With an empty maximum type, even a warning at return code 0 opens a message dialog.
    Assert.NotNull(DialogShownBy(Sub() WADRFCMessageDisplay.processRFCResult(lMessages, 0, "", "RRXWS_WEBPUBGETVH")))
  End Sub

  <Fact>
  Public Sub FunctionNameParameterTypeIsKnown()
    ' fromString returns the shared FUNCTIONNAME instance, compared by reference.
    Assert.Same(PSParameterSet.PARAMTYPE.FUNCTIONNAME, PSParameterSet.PARAMTYPE.fromString("FUNCTIONNAME"))
  End Sub
End Class
