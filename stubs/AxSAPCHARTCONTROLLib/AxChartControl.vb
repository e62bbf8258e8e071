' Stand-in for the chart designer ActiveX control (AxSAPCHARTCONTROLLib.AxChartControl), which is a Windows COM
' control not to be had here. It is a plain WinForms control that keeps what the host gives it: the data shape
' (series and categories), the properties ("Object", "Property" -> value), the chart types allowed, the language and
' the wizard page. Its customizing is these properties as XML in the chart customizing namespace, and it draws a plain
' summary of them instead of a chart.
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml

Namespace AxSAPCHARTCONTROLLib

  Public Class AxChartControl
    Inherits Control
    Implements System.ComponentModel.ISupportInitialize

    Public Const cNamespace As String = "http://xml.sap.com/2005/01/graphics/chartengine/cu"
    Public Const cVersion As String = "6205.5.39.0"
    Public Const cWizardPages As Short = 6

    Private ReadOnly mProperties As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
    Private mSeries As Short = 1
    Private mCategories As Short = 1
    Private mAllowedTypes As String = ""
    Private mWizardRaised As Boolean
    Private mWizardPage As Short = 1
    Private mLanguage As String = "EN"

    Public Sub New()
      SetProperty("Control", "Version", cVersion)
      SetProperty("GlobalSettings", "ChartType", "Columns")
      SetProperty("Legend", "Alignment", "ToPlotArea")
      SetProperty("Legend", "Visibility", "true")
      BackColor = Color.White
    End Sub

    Public Property ContainingControl() As ContainerControl
    Public Property OcxState() As AxHost.State

    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
    End Sub

    Public Property Language() As String
      Get
        Return mLanguage
      End Get
      Set(ByVal value As String)
        mLanguage = value
        Invalidate()
      End Set
    End Property

    Public ReadOnly Property DataSeriesCount() As Short
      Get
        Return mSeries
      End Get
    End Property

    Public ReadOnly Property DataCategoryCount() As Short
      Get
        Return mCategories
      End Get
    End Property

    ''' <summary>Sets the data shape; counts below 1 count as 1.</summary>
    Public Sub CreateData(ByVal iSeries As Short, ByVal iCategories As Short)
      mSeries = Math.Max(CShort(1), iSeries)
      mCategories = Math.Max(CShort(1), iCategories)
      Invalidate()
    End Sub

    Public Function GetProperty(ByVal iObject As String, ByVal iProperty As String) As String
      Dim lValue As String = Nothing
      If mProperties.TryGetValue(iObject & "|" & iProperty, lValue) Then Return lValue
      Return ""
    End Function

    ''' <summary>Sets a property; a chart type outside the allowed list is refused.</summary>
    Public Sub SetProperty(ByVal iObject As String, ByVal iProperty As String, ByVal iValue As String)
      If iObject = "GlobalSettings" AndAlso iProperty = "ChartType" AndAlso mAllowedTypes <> "" AndAlso _
         Array.IndexOf(mAllowedTypes.Split("|"c), iValue) < 0 Then
        Throw New ArgumentException("Chart type not allowed: " & iValue)
      End If
      mProperties(iObject & "|" & iProperty) = If(iValue, "")
      Invalidate()
    End Sub

    Public Sub RestrictChartTypes(ByVal iTypes As String)
      mAllowedTypes = iTypes
    End Sub

    ''' <summary>The customizing as XML text in the given encoding (with declaration).</summary>
    Public Function GetCustomizing(ByVal iCompact As Boolean, ByVal iEncoding As String, ByVal iWithData As Boolean) As Byte()
      Dim lDoc As New XmlDocument()
      Dim lRoot As XmlElement = lDoc.CreateElement("cc", "SAPChartCustomizing", cNamespace)
      lDoc.AppendChild(lRoot)
      For Each lEntry As KeyValuePair(Of String, String) In mProperties
        Dim lParts() As String = lEntry.Key.Split("|"c)
        If lParts(0) = "Control" Then Continue For
        Dim lElement As XmlElement = CType(lRoot.SelectSingleNode("*[local-name()='" & lParts(0) & "']"), XmlElement)
        If lElement Is Nothing Then
          lElement = lDoc.CreateElement("cc", lParts(0), cNamespace)
          lRoot.AppendChild(lElement)
        End If
        lElement.SetAttribute(lParts(1), lEntry.Value)
      Next
      If iWithData Then
        For i As Integer = 1 To mSeries
          Dim lSeries As XmlElement = lDoc.CreateElement("cc", "Series", cNamespace)
          lSeries.SetAttribute("id", i.ToString())
          lRoot.AppendChild(lSeries)
        Next
        For i As Integer = 1 To mCategories
          Dim lPoint As XmlElement = lDoc.CreateElement("cc", "Point", cNamespace)
          lPoint.SetAttribute("id", i.ToString())
          lRoot.AppendChild(lPoint)
        Next
      End If
      Dim lEncoding As Encoding = Encoding.GetEncoding(iEncoding)
      Return lEncoding.GetBytes("<?xml version=""1.0"" encoding=""" & lEncoding.WebName & """?>" & lRoot.OuterXml)
    End Function

    ''' <summary>Takes the properties (and the data shape, when it holds one) from customizing XML.</summary>
    Public Sub SetCustomizing(ByVal iCustomizing As String)
      Dim lDoc As New XmlDocument()
      lDoc.LoadXml(iCustomizing)
      Dim lSeries As Integer = 0
      Dim lPoints As Integer = 0
      For Each lNode As XmlNode In lDoc.DocumentElement.ChildNodes
        If lNode.NodeType <> XmlNodeType.Element Then Continue For
        Select Case lNode.LocalName
          Case "Series"
            lSeries += 1
          Case "Point"
            lPoints += 1
          Case Else
            For Each lAttr As XmlAttribute In lNode.Attributes
              If lAttr.Prefix <> "xmlns" AndAlso lAttr.Name <> "xmlns" Then mProperties(lNode.LocalName & "|" & lAttr.LocalName) = lAttr.Value
            Next
        End Select
      Next
      If lSeries > 0 Then mSeries = CShort(lSeries)
      If lPoints > 0 Then mCategories = CShort(lPoints)
      Invalidate()
    End Sub

    Public Sub RaiseWizard()
      mWizardRaised = True
      Invalidate()
    End Sub

    Public Sub FinishWizard()
      mWizardRaised = False
      Invalidate()
    End Sub

    ''' <summary>Turns to the page (kept within 1..6) and returns the page shown.</summary>
    Public Function PageWizard(ByVal iPage As Short) As Short
      mWizardPage = Math.Min(cWizardPages, Math.Max(CShort(1), iPage))
      Invalidate()
      Return mWizardPage
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      MyBase.OnPaint(e)
      Dim lText As New StringBuilder()
      If mWizardRaised Then
        lText.AppendLine("Chart wizard - step " & mWizardPage & " of " & cWizardPages)
      Else
        lText.AppendLine("Chart designer")
      End If
      lText.AppendLine("Type: " & GetProperty("GlobalSettings", "ChartType") & "   Series: " & mSeries & "   Categories: " & mCategories & "   Language: " & mLanguage)
      For Each lEntry As KeyValuePair(Of String, String) In mProperties
        If Not lEntry.Key.StartsWith("Control|") AndAlso lEntry.Value <> "" Then lText.AppendLine(lEntry.Key & " = " & lEntry.Value)
      Next
      Using lBrush As New SolidBrush(ForeColor)
        e.Graphics.DrawString(lText.ToString(), Font, lBrush, 8, 8)
      End Using
    End Sub
  End Class

End Namespace
