Imports System.Windows.Forms
Imports System.Xml
Imports dramevel.bi.et.wad.chartcontrolhost

''' <summary>
''' Opens the Edit Chart dialog on the chart item of a small web template, as the designer does for a chart item,
''' and prints the item afterwards. An argument names a template file to use instead; its first chart item is edited
''' (with the first chart item of the library, if one is given as the second argument).
''' </summary>
Module EditChartExample
  Private Const cTemplate As String =
    "<bi:bisp xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp'>" &
    "<bi:item type='CHART_ITEM' name='CHART_ITEM_1'>" &
    "<bi:param name='DATA_PROVIDER_REF' value='DP_1'/><bi:param name='CHART_TYPE' value='COLUMNS'/>" &
    "<bi:param name='TITLE' value='Sales by region'/>" &
    "<bi:param name='LEGEND_TYPE' value='LEGEND_POSITION'><bi:param name='LEGEND_POSITION' value='E'/></bi:param>" &
    "</bi:item></bi:bisp>"
  Private Const cLibrary As String =
    "<bi:bisp xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp'><bi:item type='CHART_ITEM' name='LIBRARY_CHART'/></bi:bisp>"

  Sub Main(ByVal iArgs() As String)
    Application.EnableVisualStyles()
    Dim lTemplate As New XmlDocument()
    Dim lLibrary As New XmlDocument()
    If iArgs.Length > 0 Then lTemplate.Load(iArgs(0)) Else lTemplate.LoadXml(cTemplate)
    If iArgs.Length > 1 Then lLibrary.Load(iArgs(1)) Else lLibrary.LoadXml(cLibrary)
    Dim lItem As XmlElement = FirstChartItem(lTemplate)
    Dim lLibItem As XmlElement = FirstChartItem(lLibrary)
    Dim lRc = WADfChartControlHost.MaintainChart(lItem, lLibItem)
    Console.WriteLine(lRc.ToString())
    Console.WriteLine(lItem.OuterXml)
  End Sub

  Private Function FirstChartItem(ByVal iDoc As XmlDocument) As XmlElement
    Return CType(iDoc.SelectSingleNode("//*[local-name()='item' and @type='CHART_ITEM']"), XmlElement)
  End Function
End Module
