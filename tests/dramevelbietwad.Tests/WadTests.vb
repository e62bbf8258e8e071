Imports System.IO
Imports System.Windows.Forms
Imports dramevel.bi.et.common
Imports dramevel.bi.et.Communication
Imports dramevel.bi.et.wad
Imports dramevel.bi.et.wad.info
Imports dramevel.bi.et.wad.ui.navigator
Imports dramevel.bi.et.wad.wadconst
Imports Xunit

Public Class WadTests

  <Fact>
  Public Sub DialogStarterShowsModalAndRestoresClampedPosition()
    Dim lForm As New Form With {.Name = "WadTestDlg", .Width = 200, .Height = 100}
    ' The Shown handler sets DialogResult as soon as the form appears, which closes the modal
    ' dialog with OK and no user input; without it ShowDialog would block the test.
    AddHandler lForm.Shown, Sub(s, e) lForm.DialogResult = DialogResult.OK
    ' Seeds the saved placement under a key made of DLG_DATA_ and the form's Name, so the Name set
    ' above must match this key for the starter to find it.
    BExRegistryServices.RegistrySet("WAD", "DLG_DATA_WadTestDlg", "X=-50;Y=30;W=200;H=100;")
    Assert.Equal(DialogResult.OK, WADDialogStarter.ShowDialog(lForm))
    ' the saved X=-50 is clamped to the work area, and the place is saved again
    Assert.Equal(0, lForm.DesktopLocation.X)
    Assert.StartsWith("X=0;Y=30;", BExRegistryServices.RegistryGet("WAD", "DLG_DATA_WadTestDlg", ""))
    ' The test expects the application state depth to be back at 0 once the modal call has
    ' returned.
    Assert.Equal(0, dramevel.bi.et.common.appl.State.Depth)
  End Sub

  <Fact>
  Public Sub QuestionReturnsTheAnswerAndFreesTheDialogState()
    ' Idle fires again and again while the message box is open, so lDone makes sure the box is
    ' answered only once.
    Dim lDone As Boolean = False
    Dim lIdle As EventHandler = Sub(s, e)
                                  For Each lForm As Form In Application.OpenForms
                                    ' The box is recognised by its caption, which is the title
                                    ' passed to QuestionYesNo below, and only once it is visible.
                                    If Not lDone AndAlso lForm.Text = "Save" AndAlso lForm.Visible Then
                                      lDone = True
                                      ' BeginInvoke defers setting DialogResult until the Idle
                                      ' handler has returned, so the box closes from its own
                                      ' message loop with Yes.
                                      lForm.BeginInvoke(New MethodInvoker(Sub() lForm.DialogResult = DialogResult.Yes))
                                    End If
                                  Next
                                End Sub
    ' QuestionYesNo blocks in a modal loop, and Idle raised by that loop is the only point where
    ' the test can reach the box.
    AddHandler Application.Idle, lIdle
    Try
      Assert.Equal(MsgBoxResult.Yes, dramevel.bi.et.wad.Message.QuestionYesNo("Save", "Save the template?"))
    Finally
      ' Removed in Finally so the handler cannot answer dialogs that later tests open.
      RemoveHandler Application.Idle, lIdle
    End Try
    Assert.Equal(0, dramevel.bi.et.common.appl.State.Depth)
  End Sub

  <Fact>
  Public Sub SettingsRoundTripThroughRegistry()
    ' The current registry values are read first and written back at the end, so the test leaves
    ' the stored settings as it found them.
    Dim lOld As PubSettings = PubSettings.Factory()
    lOld.ReadSettingsFromRegistry()
    Dim lSettings As PubSettings = PubSettings.Factory()
    lSettings.ExpertMode = True
    lSettings.DefaultSystem = "Q7X"
    ' RTLPreferenceUI is set through the enum and read back through the derived RTLUI flag.
    lSettings.RTLPreferenceUI = PubSettings.EnumBidiPref.RTL
    lSettings.WriteSettingsToRegistry()
    Dim lRead As PubSettings = PubSettings.Factory()
    lRead.ReadSettingsFromRegistry()
    Assert.True(lRead.ExpertMode)
    Assert.Equal("Q7X", lRead.DefaultSystem)
    Assert.True(lRead.RTLUI)
    lOld.WriteSettingsToRegistry()
  End Sub

  <Fact>
  Public Sub MetadataFileIsLoadedIntoLookupTables()
    Dim lFile As String = Path.Combine(Path.GetTempPath(), "wadtest_md.xml")
    ' One file holds all four lists, and CHART_ITEM has two item-data entries: one with en='2' and
    ' one without en.
    File.WriteAllText(lFile,
      "<biwadmd xmlns='http://xml.sap.com/2005/01/bi/wad/metadata/internal1'>" &
      "<params><pa pn='WIDTH' pt='INT' pc='ATOMIC' va='300' le='4'/></params>" &
      "<mitems><it in='CHART_ITEM' ic='ITE' ca='Chart'/><it in='DP_B' ic='DP'/><it in='QUERY_VIEW_DATA_PROVIDER' ic='DP'/></mitems>" &
      "<nonmitems><it in='TEXT' ic='NTA'/></nonmitems>" &
      "<mitemdata><id in='CHART_ITEM' dt='XSD' en='2' da='two'/><id in='CHART_ITEM' dt='XSD' da='zero'/></mitemdata></biwadmd>")
    WADcMetadata.Init(lFile)
    Assert.Equal("Chart", WADcMetadata.getMItem("CHART_ITEM").Caption)
    Assert.True(WADcMetadata.hasAllMItem("TEXT"))
    ' TEXT is listed only under nonmitems, so hasAllMItem finds it but hasMItem does not.
    Assert.False(WADcMetadata.hasMItem("TEXT"))
    ' The le attribute '4' of WIDTH is read into CHR_MAX_LEN as 4.
    Assert.Equal(4, WADcMetadata.getParameter("WIDTH").CHR_MAX_LEN)
    ' Indexes follow file order: the entry with en='2' comes first, then the entry without en,
    ' which reads as 0.
    Assert.Equal(New Integer() {2, 0}, WADcMetadata.GetItemDataIndexes("CHART_ITEM", "XSD"))
    Assert.Equal("zero", WADcMetadata.getItemDataString("CHART_ITEM", "XSD", 0))
    ' QUERY_VIEW_DATA_PROVIDER comes first from getAllDPs even though DP_B precedes it in the
    ' file.
    Assert.Equal("QUERY_VIEW_DATA_PROVIDER", CType(WADcMetadata.getAllDPs()(0), WADcMetadata.MItemEntry).MItemName)
  End Sub

  <Fact>
  Public Sub MetadataReloadFillsEachListTheFileHolds()
    Dim lFile As String = Path.Combine(Path.GetTempPath(), "wadtest_md_reload.xml")
    File.WriteAllText(lFile,
      "<biwadmd xmlns='http://xml.sap.com/2005/01/bi/wad/metadata/internal1'>" &
      "<mitems><it in='QUERY_VIEW_DATA_PROVIDER' ic='DP'/></mitems><nonmitems><it in='TEXT' ic='NTA'/></nonmitems></biwadmd>")
    WADcMetadata.Init(lFile)
    Assert.Equal(1, WADcMetadata.getAllDPs().Count)
    ' a file without nonmitems and without mitemdata
    File.WriteAllText(lFile,
      "<biwadmd xmlns='http://xml.sap.com/2005/01/bi/wad/metadata/internal1'>" &
      "<params><pa pn='WIDTH' pt='INT' pc='AT'/></params>" &
      "<mitems><it in='QUERY_VIEW_DATA_PROVIDER' ic='DP'/><it in='DP_B' ic='DP'/></mitems></biwadmd>")
    ' A second Init on the same path must replace the earlier tables rather than add to them:
    ' there are now two data providers, and lists the file lacks give Nothing instead of old
    ' entries.
    WADcMetadata.Init(lFile)
    Assert.True(WADcMetadata.hasMItem("DP_B"))
    Assert.Equal("INT", WADcMetadata.getParameter("WIDTH").ParamType)
    Assert.Equal(2, WADcMetadata.getAllDPs().Count)
    Assert.Null(WADcMetadata.GetItemDataIndexes("DP_B", "SEL"))
    Assert.Null(WADcMetadata.getItemDataString("DP_B", "DEF"))
  End Sub

  <Fact>
  Public Sub HtmlAndUnicodeEntitiesConvert()
    ' Named entities become numeric ones (euro 8364, nbsp 160), while &amp; keeps its named form.
    Assert.Equal("a&#8364;&amp;b&#160;", WADHTMLEntities.HTMLEntities2UnicodeEntities("a&euro;&amp;b&nbsp;"))
    Dim lText As String = "<p a=""&#60;"">Gr" & ChrW(&HFC) & "n " & ChrW(&H20AC) & "</p>"
    Dim lEncoded As String = WADHTMLEntities.StringUCEntityEncodeIfNecessary(lText)
    ' Only characters above ASCII are encoded: ü is 0xFC = 252 and € is 0x20AC = 8364, while the
    ' markup and the existing &#60; stay unchanged.
    Assert.Equal("<p a=""&#60;"">Gr&#252;n &#8364;</p>", lEncoded)
    ' Decoding must give back the exact input, so the &#60; that was already in the attribute
    ' survives decoding as well.
    Assert.Equal(lText, WADHTMLEntities.StringUCEntityDecodeIfNecessary(lEncoded))
    ' CR, LF and tab are all dropped, and no space is put in their place.
    Assert.Equal("ab", WADHTMLEntities.RemoveLineBreaks("a" & vbCrLf & vbTab & "b"))
  End Sub

  <Fact>
  Public Sub Base64IsUsedOnlyForNonUnicodeBackends()
    ' A connection marked as not Unicode makes EncodeXMLBase64IfRequired encode; the absence of
    ' any '<' in the result shows the text was transformed.
    Dim lConnection As New BExSAPConnection With {.isUnicodeABAPStack = False}
    CommunicationFactory.Connect(lConnection)
    Try
      Dim lEncoded As String = WADHTMLEntities.EncodeXMLBase64IfRequired("<a>" & ChrW(&HFC) & "</a>")
      Assert.DoesNotContain("<", lEncoded)
      Assert.Equal("<a>" & ChrW(&HFC) & "</a>", WADHTMLEntities.decodeXMLBase64IfRequired(lEncoded))
      ' A leading byte-order mark is dropped, and the rest, which is plain XML rather than Base64,
      ' is returned as it is.
      Assert.Equal("<a/>", WADHTMLEntities.decodeXMLBase64IfRequired(ChrW(&HFEFF) & "<a/>"))
    Finally
      ' Disconnect runs in Finally so the non-Unicode connection does not carry into later tests.
      CommunicationFactory.Disconnect()
    End Try
  End Sub

  <Fact>
  Public Sub BackendSupportPackageChecks()
    ' With no connection open, SP15 counts as reached and SP16 does not.
    Assert.True(Backend.isMinimumSP15)
    Assert.False(Backend.isMinimumSP16)
    ' With this server version string the thresholds change: SP12 is met but SP13 is not.
    CommunicationFactory.Connect(New BExSAPConnection With {.ServerVersion = "70012/0003"})
    Try
      Assert.True(Backend.isMinimumSP12)
      Assert.False(Backend.isMinimumSP13)
    Finally
      CommunicationFactory.Disconnect()
    End Try
  End Sub

  ''' <summary>
  ''' Exposes the protected OnMouseDown so the test can send a mouse press with a chosen button.
  ''' </summary>
  Private Class ClickableLabel
    Inherits dramevel.bi.et.wad.ui.Forms.Label
    Public Sub Click(ByVal iButton As MouseButtons)
      ' Clicks are 1, X is 2, Y is 3 and delta is 0; only the button affects the outcome checked.
      OnMouseDown(New MouseEventArgs(iButton, 1, 2, 3, 0))
    End Sub
  End Class

  <Fact>
  Public Sub RightClickOnDesignerControlShowsObjectInformation()
    Dim lForm As New Form
    Dim lLabel As New ClickableLabel With {.Name = "lblTitle"}
    lForm.Controls.Add(lLabel)
    lForm.Show()
    Try
      lLabel.Click(MouseButtons.Left)
      ' A left click sets no tooltip.
      Assert.Equal("", ObjectInformator.InfoToolTip.GetToolTip(lLabel))
      lLabel.Click(MouseButtons.Right)
      ' A right click sets the tooltip to the control's type name followed by its Name.
      Assert.Equal("ClickableLabel lblTitle", ObjectInformator.InfoToolTip.GetToolTip(lLabel))
    Finally
      lForm.Close()
    End Try
  End Sub

  <Fact>
  Public Sub KeyTextDisplayFollowsMode()
    ' The shared display mode is saved and restored in Finally, because it is static and other
    ' tests read it.
    Dim lOld As BExTextServices.EnumDisplayKeyValueMode = BExTextServices.DisplayKeyValueMode
    Try
      BExTextServices.DisplayKeyValueMode = BExTextServices.EnumDisplayKeyValueMode.mode2
      ' In mode2 the key is shown in brackets ahead of the text.
      Assert.Equal("[K1] Sales", BINamespaceManager.DisplayText("K1", "Sales"))
      ' The no-value key %NV% is never shown, so only the text remains.
      Assert.Equal("Sales", BExTextServices.DisplayText("%NV%", "Sales"))
      PubSettings.AppSettings.ToggleTechNameMode()
      Assert.True(PubSettings.AppSettings.BoolTechNameMode)
    Finally
      BExTextServices.DisplayKeyValueMode = lOld
    End Try
  End Sub
End Class
