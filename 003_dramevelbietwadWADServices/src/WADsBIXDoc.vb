Imports System.Xml
Imports System.Text.RegularExpressions
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.wad.wadconst

''' <summary>
''' Node services on BI template documents: what a node is (param, item/command, data provider), finding the
''' context element of a parameter, and reading and writing parameters by name.
''' </summary>
Public Class WADsBIXDoc
  Private Const cNS As String = BINamespaceManager.xmlns_bi

  Private Shared Function isBIElement(ByVal iNode As XmlNode, ByVal iLocalName As String) As Boolean
    Return iNode IsNot Nothing AndAlso iNode.NodeType = XmlNodeType.Element AndAlso iNode.NamespaceURI = cNS AndAlso iNode.LocalName = iLocalName
  End Function

  Public Shared Function isParamNode(ByVal iNode As XmlNode) As Boolean
    Return isBIElement(iNode, "param")
  End Function

  ''' <summary>An item or command; with iIncludeDP also a data provider.</summary>
  Public Shared Function isMItemNode(ByVal iNode As XmlNode, ByVal iIncludeDP As Boolean) As Boolean
    Return isBIElement(iNode, "item") OrElse isBIElement(iNode, "command") OrElse (iIncludeDP AndAlso isDPNode(iNode, False))
  End Function

  Public Shared Function isDPNode(ByVal iNode As XmlNode, ByVal iUnused As Boolean) As Boolean
    Return isBIElement(iNode, "data_provider")
  End Function

  ''' <summary>The item, command or data provider the node belongs to (the node itself unless iParentOnly).</summary>
  Public Shared Function GetBIContextElement(ByVal iNode As XmlNode, ByVal iParentOnly As Boolean) As XmlElement
    Dim lNode As XmlNode = If(iParentOnly AndAlso iNode IsNot Nothing, iNode.ParentNode, iNode)
    While lNode IsNot Nothing
      If isMItemNode(lNode, True) Then Return CType(lNode, XmlElement)
      lNode = lNode.ParentNode
    End While
    Return Nothing
  End Function

  ''' <summary>The direct child parameter of that name, or Nothing.</summary>
  Public Shared Function GetParamNode(ByVal iParent As XmlNode, ByVal iName As String) As XmlElement
    If iParent Is Nothing Then Return Nothing
    For Each lChild As XmlNode In iParent.ChildNodes
      If isParamNode(lChild) AndAlso CType(lChild, XmlElement).GetAttribute("name") = iName Then Return CType(lChild, XmlElement)
    Next
    Return Nothing
  End Function

  ''' <summary>The value of the direct child parameter, or iDefault when it or its value is missing.</summary>
  Public Shared Function GetParamValue(ByVal iParent As XmlNode, ByVal iName As String, ByVal iDefault As String) As String
    Return BExXMLShared.ParseAttrStringVal(GetParamNode(iParent, iName), "value", iDefault)
  End Function

  ''' <summary>The data provider the item reads from (its DATA_PROVIDER_REF parameter), or "".</summary>
  Public Shared Function getPrimaryTargetDataProviderName(ByVal iItemNode As XmlElement) As String
    Return GetParamValue(iItemNode, "DATA_PROVIDER_REF", "")
  End Function

  Public Shared Sub RemoveBIParamChildNodes(ByVal iNode As XmlNode)
    For Each lChild As XmlNode In New ArrayList(iNode.ChildNodes)
      If isParamNode(lChild) Then iNode.RemoveChild(lChild)
    Next
  End Sub

  Public Shared Sub RemoveXPathNodes(ByVal iNode As XmlNode, ByVal iXPath As String)
    BExXMLShared.RemoveXPathNodes(iNode, BINamespaceManager.xmlnsmgr, iXPath)
  End Sub

  ''' <summary>Loads XML text that may use the bi (and other known) prefixes without declaring them.</summary>
  Public Shared Sub LoadXMLForcingNamespaces(ByVal cDoc As XmlDocument, ByVal iXML As String)
    Dim lContext As New XmlParserContext(Nothing, BINamespaceManager.xmlnsmgr, Nothing, XmlSpace.None)
    Using lReader As XmlReader = XmlReader.Create(New IO.StringReader(iXML), New XmlReaderSettings(), lContext)
      cDoc.Load(lReader)
    End Using
  End Sub

  ''' <summary>Parameters addressed by name (or by an XPath below the node).</summary>
  Public Class Simple
    Public Shared Function getExistingParameterNode(ByVal iNode As XmlNode, ByVal iXPath As String) As XmlElement
      Return CType(iNode.SelectSingleNode(iXPath, BINamespaceManager.xmlnsmgr), XmlElement)
    End Function

    ''' <summary>The parameter the XPath "bi:param[@name='X']" names, created when missing.</summary>
    Public Shared Function getParameterNodeCreating(ByVal iNode As XmlNode, ByVal iXPath As String) As XmlElement
      Dim lParam As XmlElement = getExistingParameterNode(iNode, iXPath)
      If lParam Is Nothing Then
        Dim lName As Match = Regex.Match(iXPath, "@name\s*=\s*['""]([^'""]*)['""]")
        lParam = iNode.OwnerDocument.CreateElement("bi", "param", cNS)
        lParam.SetAttribute("name", lName.Groups(1).Value)
        iNode.AppendChild(lParam)
      End If
      Return lParam
    End Function

    ''' <summary>The value of the parameter: iNode itself when it is that parameter, else its child of that name.</summary>
    Public Shared Function getParameterValueOrDefault(ByVal iNode As XmlNode, ByVal iName As String, ByVal iDefault As String) As String
      If isParamNode(iNode) AndAlso CType(iNode, XmlElement).GetAttribute("name") = iName Then
        Return BExXMLShared.ParseAttrStringVal(CType(iNode, XmlElement), "value", iDefault)
      End If
      Return GetParamValue(iNode, iName, iDefault)
    End Function

    ''' <summary>Sets the parameter's value, creating the parameter; Nothing leaves it without value.</summary>
    Public Shared Sub setParameter(ByVal iNode As XmlNode, ByVal iName As String, ByVal iValue As String)
      Dim lParam As XmlElement = getParameterNodeCreating(iNode, "bi:param[@name='" & iName & "']")
      If iValue Is Nothing Then
        lParam.RemoveAttribute("value")
      Else
        lParam.SetAttribute("value", iValue)
      End If
    End Sub
  End Class
End Class

''' <summary>Text references of BI templates: "@program=..@key=..@text=..", "@localkey=..@text=..", "@bextextkey=..@text=..".</summary>
Public Class WADBiTextNodes
  Public Shared Function isCanonicString(ByVal iValue As String) As Boolean
    Return iValue IsNot Nothing AndAlso (iValue.IndexOf("@program") >= 0 OrElse iValue.IndexOf("@localkey") >= 0 OrElse iValue.IndexOf("@bextextkey") >= 0)
  End Function
End Class

''' <summary>Parameters whose value is an XML document of its own, kept as the parameter's child element.</summary>
Public Class WADsLargeData
  ''' <summary>The XML held by the parameter (its child in the namespace), or its value attribute.</summary>
  Public Shared Function getParamValueXMLContent(ByVal iParamNode As XmlElement, ByVal iNamespaceURI As String) As String
    For Each lChild As XmlNode In iParamNode.ChildNodes
      If lChild.NodeType = XmlNodeType.Element AndAlso lChild.NamespaceURI = iNamespaceURI Then Return lChild.OuterXml
    Next
    Return iParamNode.GetAttribute("value")
  End Function

  ''' <summary>Makes the XML text the parameter's only child; its root is put in the namespace with the prefix.</summary>
  Public Shared Sub setParameterXMLContent(ByVal iParamNode As XmlElement, ByVal iXML As String, ByVal iPrefix As String, ByVal iNamespaceURI As String)
    Dim lDoc As New XmlDocument()
    lDoc.LoadXml(iXML)
    BExXMLShared.removeAllChildren(iParamNode)
    iParamNode.RemoveAttribute("value")
    Dim lRoot As XmlElement = lDoc.DocumentElement
    If lRoot.NamespaceURI <> iNamespaceURI Then
      Dim lNew As XmlElement = lDoc.CreateElement(iPrefix, lRoot.LocalName, iNamespaceURI)
      For Each lAttr As XmlAttribute In lRoot.Attributes
        lNew.Attributes.Append(CType(lAttr.Clone(), XmlAttribute))
      Next
      While lRoot.HasChildNodes
        lNew.AppendChild(lRoot.FirstChild)
      End While
      lRoot = lNew
    End If
    iParamNode.AppendChild(iParamNode.OwnerDocument.ImportNode(lRoot, True))
  End Sub
End Class
