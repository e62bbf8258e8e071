Imports System.Windows.Forms
Imports System.Xml
Imports dramevel.bi.et.common
Imports dramevel.bi.et.wad.chartcontrolhost
Imports dramevel.bi.et.wad.hosted
Imports dramevel.bi.et.wad.wadconst
Imports Xunit

''' <summary>
''' Tests for the chart maintenance dialog, which is driven through its buttons and chart control.
''' Also covers the value converters, the parameter merger and the text-reference updater.
''' </summary>
Public Class EditChartTests
  ''' <summary>
  ''' Namespace URI bound to the bi prefix in every test document, so that XPath queries through
  ''' BINamespaceManager.xmlnsmgr can reach the items.
  ''' </summary>
  Private Const cBI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"

  ''' <summary>
  ''' Builds two sibling items. Index 0 is the chart being edited and holds iItemParams. Index 1,
  ''' named LIB, holds only a TITLE and plays the library item. Maintain and the merger test rely on
  ''' this order.
  ''' </summary>
  Private Shared Function LoadItems(ByVal iItemParams As String) As XmlElement()
    Dim lDoc As New XmlDocument()
    lDoc.LoadXml("<bi:bisp xmlns:bi='" & cBI & "'><bi:item type='CHART_ITEM' name='CHART_1'>" & iItemParams & "</bi:item>" &
                 "<bi:item type='CHART_ITEM' name='LIB'><bi:param name='TITLE' value='Library title'/></bi:item></bi:bisp>")
    Return New XmlElement() {CType(lDoc.DocumentElement.ChildNodes(0), XmlElement), CType(lDoc.DocumentElement.ChildNodes(1), XmlElement)}
  End Function

  ''' <summary>
  ''' Returns the direct bi:param child with the given name, or Nothing when there is none. The
  ''' tests use this to assert that a parameter was removed.
  ''' </summary>
  Private Shared Function Param(ByVal iItem As XmlElement, ByVal iName As String) As XmlElement
    Return CType(iItem.SelectSingleNode("bi:param[@name='" & iName & "']", BINamespaceManager.xmlnsmgr), XmlElement)
  End Function

  ''' <summary>Runs MaintainChart and lets iActions work the dialog once it is shown.</summary>
  Private Shared Function Maintain(ByVal iItems As XmlElement(), ByVal iActions As Action(Of WADfChartControlHost)) As IWADHostedForm.EnumMaintainItemRc
    ' Application.Idle keeps firing while the dialog is open, so this flag makes iActions run just
    ' once.
    Dim lDone As Boolean = False
    ' While MaintainChart runs, idle events from its message loop let this handler scan the open
    ' forms for the first visible chart dialog.
    Dim lIdle As EventHandler = Sub(s, e)
                                  If lDone Then Return
                                  For Each lForm As Form In Application.OpenForms
                                    Dim lDialog As WADfChartControlHost = TryCast(lForm, WADfChartControlHost)
                                    If lDialog IsNot Nothing AndAlso lDialog.Visible Then
                                      lDone = True
                                      ' Posting the actions lets them run after this idle handler
                                      ' has returned, through the dialog's own message queue.
                                      lDialog.BeginInvoke(New MethodInvoker(Sub() iActions(lDialog)))
                                      Return
                                    End If
                                  Next
                                End Sub
    ' The handler must be attached before MaintainChart is called, because that call does not
    ' return until the dialog closes.
    AddHandler Application.Idle, lIdle
    Try
      Return WADfChartControlHost.MaintainChart(iItems(0), iItems(1))
    Finally
      ' Removed in Finally so that a failing MaintainChart leaves no handler behind to act on a
      ' later test's dialog.
      RemoveHandler Application.Idle, lIdle
    End Try
  End Function

  <Fact>
  Public Sub WizardButtonsStepAndFinishWritesChartBack()
    ' Set to True so the final assertion shows that finishing the dialog clears it.
    BExRegistryServices.RegistrySetBool("WAD", "CDEnterInDesigerMode", True)
    ' LEGEND_POSITION sits nested inside LEGEND_TYPE, not as a sibling parameter.
    Dim lItems As XmlElement() = LoadItems("<bi:param name='CHART_TYPE' value='PIE'/>" &
      "<bi:param name='LEGEND_TYPE' value='LEGEND_POSITION'><bi:param name='LEGEND_POSITION' value='E'/></bi:param>")
    Dim lSteps As New List(Of String)
    Dim lRc As IWADHostedForm.EnumMaintainItemRc = Maintain(lItems,
      Sub(d)
        ' The first entry shows PIE mapped to Pie and E mapped to Right. It also shows Back
        ' disabled on the first step and no maximize box.
        lSteps.Add(d.ocxChartControl.GetProperty("GlobalSettings", "ChartType") & " " & d.ocxChartControl.GetProperty("Legend", "Position") & " " & d.cmdBack.Enabled & " " & d.MaximizeBox)
        d.cmdNext.PerformClick()
        d.cmdNext.PerformClick()
        ' Two Next clicks and then two Back clicks return to the first step, where Back is
        ' disabled again.
        lSteps.Add("back " & d.cmdBack.Enabled)
        d.cmdBack.PerformClick()
        d.cmdBack.PerformClick()
        lSteps.Add("back " & d.cmdBack.Enabled)
        ' Toggling leaves wizard mode. The button text then reads Wizard and Next is disabled.
        d.cmdToggle.PerformClick()
        lSteps.Add(d.cmdToggle.Text & " " & d.cmdNext.Enabled)
        d.ocxChartControl.SetProperty("GlobalSettings", "ChartType", "Bars")
        d.ocxChartControl.SetProperty("Title", "Caption", "Revenue")
        ' Finish writes back the chart type in upper case (Bars becomes BARS), the title, and a
        ' customizing element. It also removes LEGEND_TYPE_TEMP and returns the NewLayout code.
        d.cmdFinish.PerformClick()
      End Sub)
    Assert.Equal(New String() {"Pie Right False False", "back True", "back False", "Wizard False"}, lSteps.ToArray())
    Assert.Equal(IWADHostedForm.EnumMaintainItemRc.EnumMaintainItemRcNewLayout, lRc)
    Assert.Equal("BARS", Param(lItems(0), "CHART_TYPE").GetAttribute("value"))
    Assert.Equal("Revenue", Param(lItems(0), "TITLE").GetAttribute("value"))
    Assert.NotNull(Param(lItems(0), "CHART_CUSTOMIZING").SelectSingleNode("cc:SAPChartCustomizing", BINamespaceManager.xmlnsmgr))
    Assert.Null(Param(lItems(0), "LEGEND_TYPE_TEMP"))
    Assert.False(BExRegistryServices.RegistryGetBool("WAD", "CDEnterInDesigerMode", True))
  End Sub

  <Fact>
  Public Sub CancelLeavesItemAsItWas()
    Dim lItems As XmlElement() = LoadItems("<bi:param name='CHART_TYPE' value='LINES'/><bi:param name='LEGEND_TYPE' value='NONE'/>")
    ' Snapshot of the whole item, so Cancel must leave every attribute and child unchanged.
    Dim lBefore As String = lItems(0).OuterXml
    Dim lRc As IWADHostedForm.EnumMaintainItemRc = Maintain(lItems, Sub(d) d.cmdCancel.PerformClick())
    Assert.Equal(IWADHostedForm.EnumMaintainItemRc.EnumMaintainItemRcCancel, lRc)
    Assert.Equal(lBefore, lItems(0).OuterXml)
  End Sub

  <Fact>
  Public Sub ChartTypeAndLegendPositionMapBothWays()
    ' The converters rewrite their ByRef argument in place.
    Dim lValue As String = "STACKEDCOLUMNS"
    WADChartUtilities.ConvertCharttypeFromWAD2ChartDesigner(lValue)
    Assert.Equal("StackedColumns", lValue)
    WADChartUtilities.ConvertCharttypeFromChartDesigner2WAD(lValue)
    Assert.Equal("STACKEDCOLUMNS", lValue)
    ' An empty chart type maps to %NV%. A legend position of %NV% maps to Nothing.
    lValue = ""
    WADChartUtilities.ConvertCharttypeFromChartDesigner2WAD(lValue)
    Assert.Equal("%NV%", lValue)
    lValue = "SW"
    WADChartUtilities.ConvertLegendpositionFromWAD2ChartDesigner(lValue)
    Assert.Equal("BottomLeft", lValue)
    lValue = "North"
    WADChartUtilities.ConvertLegendpositionFromChartDesigner2WAD(lValue)
    Assert.Equal("N", lValue)
    lValue = "%NV%"
    WADChartUtilities.ConvertLegendpositionFromWAD2ChartDesigner(lValue)
    Assert.Null(lValue)
  End Sub

  <Fact>
  Public Sub MergerKeepsOnlyValuesThatDifferFromLibrary()
    ' The item has SUBTITLE and a text-reference TITLE_LEGEND but no TITLE. The library item
    ' supplies TITLE.
    Dim lItems As XmlElement() = LoadItems("<bi:param name='SUBTITLE' value='Mine'/><bi:param name='TITLE_LEGEND'><bi:text localkey='K1' text='Legend'/></bi:param>")
    Dim lMerger As New WADChartParameterMerger(lItems(0), lItems(1))
    ' A missing parameter falls back to the library value. A text reference comes back as
    ' @attribute=value tokens.
    Assert.Equal("Library title", lMerger.getCdParameter("TITLE"))
    Assert.Equal("@localkey=K1@text=Legend", lMerger.getCdParameter("TITLE_LEGEND"))
    For Each lName As String In New String() {"TITLE", "SUBTITLE", "TITLE_VALUE_AXIS", "UNIT_VALUE_AXIS", "TITLE_CATEGORY_AXIS", "UNIT_CATEGORY_AXIS",
        "TITLE_SEC_VALUE_AXIS", "UNIT_SEC_VALUE_AXIS", "TITLE_SEC_CATEGORY_AXIS", "UNIT_SEC_CATEGORY_AXIS", "CHART_TYPE", "TITLE_LEGEND",
        "LEGEND_POSITION", "LEGEND_VISIBLE", "LEGEND_ONLY", "LEGEND_ALIGNMENT"}
      ' Every name is first initialized empty, and the three calls below then override TITLE,
      ' SUBTITLE and CHART_TYPE.
      lMerger.init(lName, True, "")
    Next
    lMerger.init("TITLE", True, "Library title")
    lMerger.init("SUBTITLE", True, "Changed")
    lMerger.init("CHART_TYPE", True, "Pie")
    ' After merging, TITLE equals the library value and yields Nothing. Changed values are kept,
    ' and TITLE_LEGEND, left empty, also yields Nothing.
    lMerger.mergeParameters(False)
    Assert.Null(lMerger.getResultParameter("TITLE"))
    Assert.Equal("Changed", lMerger.getResultParameter("SUBTITLE"))
    Assert.Equal("Pie", lMerger.getResultParameter("CHART_TYPE"))
    Assert.Null(lMerger.getResultParameter("TITLE_LEGEND"))
  End Sub

  <Fact>
  Public Sub TextReferencesKeepEqualsSignsAndTakeNamesWithoutValue()
    Dim lItems As XmlElement() = LoadItems("<bi:param name='CHART_TYPE' value='PIE'/><bi:param name='TITLE'><bi:text localkey='L1' text='Old'/></bi:param>")
    Maintain(lItems,
      Sub(d)
        ' The text token contains = signs, and the asserted result shows the full text kept after
        ' its first =.
        d.ocxChartControl.SetProperty("Title", "Caption", "@program=ZPROG@key=K1@text=Margin = Revenue - Cost")
        d.cmdFinish.PerformClick()
      End Sub)
    Dim lText As XmlElement = CType(Param(lItems(0), "TITLE").FirstChild, XmlElement)
    ' The old localkey L1 is gone because the new caption names no localkey.
    Assert.Equal({"ZPROG", "K1", "Margin = Revenue - Cost", ""}, {lText.GetAttribute("program"), lText.GetAttribute("key"), lText.GetAttribute("text"), lText.GetAttribute("localkey")})

    Dim lParam As XmlNode = Param(lItems(0), "TITLE")
    ' A token without =, such as @program, writes an empty program attribute.
    WADChartUtilities.update(lParam, WADChartUtilities.getTokens("@program@key=K2@text=Margin"))
    Assert.Equal({"", "K2", "Margin"}, {lText.GetAttribute("program"), lText.GetAttribute("key"), lText.GetAttribute("text")})
    ' As asserted, this token list leaves the parameter with no child nodes at all.
    WADChartUtilities.update(lParam, WADChartUtilities.getTokens("@localkey@text=Margin"))
    Assert.False(lParam.HasChildNodes)
  End Sub
End Class
