' Merges a previous parameter set into a target parameter set in place. Target values are kept
' except where the target marks one as "%NV%", and the previous set is only read. overrideChildren
' walks the element children of a previous node. InsertOrAlignNode pairs each child with a target
' bi:param by name, and also by index inside collections, copying in any the target lacks.
' overrideNode then recurses according to the parameter kind.
Imports System.Xml
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.wad.wadconst

Public Class WADsParameterOverride
  Private Const cValue As String = "value"
  '
  Public Shared Sub OverlayParameterSet(ByVal cTargetParameterSet As XmlElement, ByVal iPSPrevious As XmlElement)
    overrideChildren(cTargetParameterSet, iPSPrevious, False)
  End Sub
  '
  Private Shared Sub overrideChildren(ByVal iPS1 As XmlElement, ByVal iPrevNode As XmlElement, ByVal isCollection As Boolean)
    ' Passed ByRef through InsertOrAlignNode so that consecutive missing siblings are inserted in
    ' their original order.
    Dim lastRelocatedChild As XmlNode
    Dim child As XmlNode
    If iPrevNode IsNot Nothing Then
      lastRelocatedChild = Nothing
      For Each child In iPrevNode.ChildNodes
        If child.NodeType = XmlNodeType.Element Then
          InsertOrAlignNode(iPS1, lastRelocatedChild, CType(child, XmlElement), isCollection)
        End If
      Next child
    End If
  End Sub
  '
  Private Shared Sub InsertOrAlignNode(ByVal iParentEL As XmlElement, ByRef aLastRelocatedChild As XmlNode, ByVal iPrevNode As XmlElement, ByVal inCollection As Boolean)
    Dim paramName As String = iPrevNode.GetAttribute("name")
    Dim targetNode As XmlElement
    If inCollection Then
      Dim index As Integer = BExXMLShared.ParseAttrIntVal(iPrevNode, "index", -1)
      ' A missing index attribute parses as -1, so such a node only matches a target whose index
      ' is "-1".
      targetNode = CType(iParentEL.SelectSingleNode("bi:param[@name='" & paramName & "' and @index='" & index.ToString() & "']", BINamespaceManager.xmlnsmgr), XmlElement)
    Else
      targetNode = CType(iParentEL.SelectSingleNode("bi:param[@name='" & paramName & "']", BINamespaceManager.xmlnsmgr), XmlElement)
    End If
    If targetNode Is Nothing Then
      Dim importedNode As XmlElement = CType(iParentEL.OwnerDocument.ImportNode(iPrevNode, True), XmlElement)
      ' The first missing node goes to the front of the target and later ones follow the last
      ' inserted. Example: missing A then B gives target children A, B, followed by the existing
      ' ones.
      If aLastRelocatedChild Is Nothing Then
        iParentEL.InsertBefore(importedNode, iParentEL.FirstChild)
        aLastRelocatedChild = importedNode
      Else
        iParentEL.InsertAfter(importedNode, aLastRelocatedChild)
        aLastRelocatedChild = importedNode
      End If
    Else
      overrideNode(targetNode, iPrevNode)
    End If
  End Sub
  '
  Private Shared Sub overrideNode(ByVal cTarget As XmlElement, ByVal iShadow As XmlElement)
    Dim paramName As String
    Dim shadowChild As XmlNode
    If iShadow IsNot Nothing Then
      paramName = cTarget.GetAttribute("name")
      If iShadow.LocalName = "param" Then
        ' The first true case wins, so a name that counts as both collection and composite is
        ' handled as a collection.
        Select Case True
          Case WADcMDParam.isCollectionParameter(paramName)
            overrideChildren(cTarget, iShadow, True)
          Case WADcMDParam.isCompositeParameter(paramName)
            overrideChildren(cTarget, iShadow, False)
          Case WADcMDParam.isChoiceParameter(paramName)
            ' A "%NV%" choice drops its own children and takes the shadow's value and subtree.
            ' When the values differ and the choice is not boolean, the target is left unchanged.
            If cTarget.GetAttribute(cValue) = "%NV%" Then
              removeAllChildren(cTarget)
            End If
            If cTarget.GetAttribute(cValue) = "%NV%" OrElse cTarget.GetAttribute(cValue) = iShadow.GetAttribute(cValue) Then
              cTarget.SetAttribute(cValue, iShadow.GetAttribute(cValue))
              overrideChildren(cTarget, iShadow, False)
            ElseIf WADcMDParam.getMDParam(cTarget).isChoiceBoolean() Then
              overrideChildren(cTarget, iShadow, False)
            End If
          Case WADcMDParam.isAtomic(iShadow)
            ' Taken together, the three clauses hold only when the target has a value attribute
            ' equal to "%NV%". The value is then replaced by the shadow's value, or removed if the
            ' shadow has none, and the children are replaced by copies.
            If (Not cTarget.HasAttribute(cValue) OrElse cTarget.GetAttribute(cValue) = "%NV%") _
                AndAlso (cTarget.HasAttribute(cValue) OrElse cTarget.ChildNodes.Count <= 0) _
                AndAlso (cTarget.HasAttribute(cValue) AndAlso cTarget.GetAttribute(cValue) = "%NV%") Then
              cTarget.RemoveAttribute(cValue)
              If iShadow.HasAttribute(cValue) Then
                cTarget.SetAttribute(cValue, iShadow.GetAttribute(cValue))
              End If
              removeAllChildren(cTarget)
              If iShadow.ChildNodes.Count > 0 Then
                For Each shadowChild In iShadow.ChildNodes
                  Dim importedNode As XmlNode = cTarget.OwnerDocument.ImportNode(shadowChild, True)
                  cTarget.AppendChild(importedNode)
                Next shadowChild
              End If
            End If
          Case Else
            If BExTrace.TrcApp.TraceVerbose Then
              Log.Trace.Fail("Should not get here, untyped parameter " & paramName, "")
            End If
            BExTrace.WriteLineADMIN("Untyped Parameter ", paramName & " cTarget = " & cTarget.OuterXml & vbCrLf & " Shadow=" & iShadow.OuterXml)
        End Select
      End If
    End If
  End Sub
  '
  Private Shared Sub removeAllChildren(ByVal iNode As XmlNode)
    ' Removes from the front until the node is empty, instead of enumerating a ChildNodes list
    ' that is being changed.
    While iNode.ChildNodes.Count > 0
      iNode.RemoveChild(iNode.FirstChild)
    End While
  End Sub
End Class
