Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

Namespace dramevel.bi.et.common.BExXMLServices

  ''' <summary>
  ''' The XML document of the BEx tools: loading from (URN) file names, indented text, and XSLT rules applied to the
  ''' document. A rule is the (URN) file name of an XSLT style sheet; compiled sheets are kept for reuse.
  ''' </summary>
  Public Class BExXMLDoc
    Inherits XmlDocument

    Private Shared ReadOnly sRules As New Dictionary(Of String, XslCompiledTransform)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Set by callers while they change many nodes at once.</summary>
    Public Property MassUpdateInProgress As Boolean

    ''' <summary>Loads a file given by a URN or path.</summary>
    Public Sub LoadFile(ByVal iFilename As String)
      Load(BExFileServices.ResolveFilename(iFilename))
    End Sub

    ''' <summary>Loads a file given by its file name.</summary>
    Public Sub LoadFileFN(ByVal iFilename As String)
      Load(BExFileServices.ResolveFilename(iFilename))
    End Sub

    ''' <summary>Makes a copy of the element the root of this document.</summary>
    Public Sub FromElement(ByVal iElement As XmlElement)
      RemoveAll()
      AppendChild(ImportNode(iElement, True))
    End Sub

    ''' <summary>The document as indented text without XML declaration.</summary>
    Public Function ToIndentString() As String
      Dim lSettings As New XmlWriterSettings()
      lSettings.Indent = True
      lSettings.OmitXmlDeclaration = True
      Using lText As New StringWriter()
        Using lWriter As XmlWriter = XmlWriter.Create(lText, lSettings)
          Save(lWriter)
        End Using
        Return lText.ToString()
      End Using
    End Function

    ''' <summary>The result of the rule applied to this document, as a new document.</summary>
    Public Function TransformByRule(ByVal iRule As String, ByVal iArguments As XsltArgumentList) As BExXMLDoc
      Dim lResult As New BExXMLDoc()
      Using lText As New StringWriter()
        GetRule(iRule).Transform(Me, iArguments, lText)
        lResult.LoadXml(lText.ToString())
      End Using
      Return lResult
    End Function

    ''' <summary>Replaces the content of this document by the rule's result and returns this document.</summary>
    Public Function TransformInplaceByRule(ByVal iRule As String, ByVal iArguments As XsltArgumentList) As BExXMLDoc
      Dim lResult As BExXMLDoc = TransformByRule(iRule, iArguments)
      RemoveAll()
      AppendChild(ImportNode(lResult.DocumentElement, True))
      Return Me
    End Function

    Private Shared Function GetRule(ByVal iRule As String) As XslCompiledTransform
      SyncLock sRules
        Dim lTransform As XslCompiledTransform = Nothing
        If Not sRules.TryGetValue(iRule, lTransform) Then
          lTransform = New XslCompiledTransform()
          lTransform.Load(BExFileServices.ResolveFilename(iRule))
          sRules.Add(iRule, lTransform)
        End If
        Return lTransform
      End SyncLock
    End Function
  End Class

  ''' <summary>Shared helpers for XML nodes.</summary>
  Public Class BExXMLShared
    Public Shared Function ParseAttrStringVal(ByVal iElement As XmlElement, ByVal iAttribute As String, ByVal iDefault As String) As String
      If iElement Is Nothing OrElse Not iElement.HasAttribute(iAttribute) Then Return iDefault
      Return iElement.GetAttribute(iAttribute)
    End Function

    Public Shared Function ParseAttrIntVal(ByVal iElement As XmlElement, ByVal iAttribute As String, ByVal iDefault As Integer) As Integer
      If iElement Is Nothing OrElse Not iElement.HasAttribute(iAttribute) Then Return iDefault
      Return BExTextServices.ParseIntSafe(iElement.GetAttribute(iAttribute), iDefault)
    End Function

    Public Shared Function ParseAttrBoolVal(ByVal iElement As XmlElement, ByVal iAttribute As String, ByVal iDefault As Boolean) As Boolean
      If iElement Is Nothing OrElse Not iElement.HasAttribute(iAttribute) Then Return iDefault
      Return BExTextServices.ParseBoolSafe(iElement.GetAttribute(iAttribute), iDefault)
    End Function

    ''' <summary>Removes every node the XPath selects below iNode.</summary>
    Public Shared Sub RemoveXPathNodes(ByVal iNode As XmlNode, ByVal iNamespaces As XmlNamespaceManager, ByVal iXPath As String)
      For Each lNode As XmlNode In iNode.SelectNodes(iXPath, iNamespaces)
        If lNode.NodeType = XmlNodeType.Attribute Then
          CType(lNode, XmlAttribute).OwnerElement.Attributes.Remove(CType(lNode, XmlAttribute))
        ElseIf lNode.ParentNode IsNot Nothing Then
          lNode.ParentNode.RemoveChild(lNode)
        End If
      Next
    End Sub

    ''' <summary>Removes the child nodes; attributes stay.</summary>
    Public Shared Sub removeAllChildren(ByVal iNode As XmlNode)
      While iNode.HasChildNodes
        iNode.RemoveChild(iNode.FirstChild)
      End While
    End Sub

    ''' <summary>XML as the ABAP back end writes it: values in child elements.</summary>
    Public Class ABAPXML
      Public Shared Function GetChildValueInt(ByVal iNode As XmlNode, ByVal iChildName As String, ByVal iDefault As Integer) As Integer
        For Each lChild As XmlNode In iNode.ChildNodes
          If lChild.NodeType = XmlNodeType.Element AndAlso lChild.LocalName = iChildName Then
            Return BExTextServices.ParseIntSafe(lChild.InnerText, iDefault)
          End If
        Next
        Return iDefault
      End Function
    End Class
  End Class

End Namespace

Namespace dramevel.bi.et.common

  Public Class BExXSLTArgumentList
    Inherits System.Xml.Xsl.XsltArgumentList

    ''' <summary>A style sheet parameter without namespace.</summary>
    Public Overloads Sub AddParam(ByVal iName As String, ByVal iValue As Object)
      AddParam(iName, "", iValue)
    End Sub
  End Class

End Namespace
