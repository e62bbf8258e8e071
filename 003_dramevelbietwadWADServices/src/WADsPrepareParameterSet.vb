' Rearranges web-template XML so that each item's and data provider's bi:param tree follows the
' order and nesting of a reference parameter tree obtained from WADsMDItemMetaDataParameter.
' ArrangeDocument picks the reference for each element, using an included template's copy of the
' item when the element sits inside a template-include item. ArrangeParameterSet then moves params
' into place through RepositionNode, GetKnownParentPosition and GenerateCompletedParentTree,
' reorders them with ReorderParameterChildNodes, fills single-choice values and strips the
' temporary marker attributes. A second group of routines builds shadow copies that hold previous
' values in prevvalue attributes and bi:prevvalue elements, and CleanseParameterSet removes those
' helpers again.
Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.wad.wadconst
Imports dramevel.bi.et.common


Public Class WADsPrepareParameterSet

#Region "Constants"

    Private Const cBI As String = "bi"
    Private Const cPrevValue As String = "prevvalue"
    ''' <summary>
    ''' XPath form of the prevvalue element, resolved through BINamespaceManager; cPrevValue is the
    ''' same name, used both as the attribute name and as the local name when the element is created
    ''' under the cBI prefix.
    ''' </summary>
    Private Const cBiPrevValue As String = "bi:prevvalue"
    Private Const cValue As String = "value"
    Private Const cPrevValueDescription As String = "prevvaluedescription"
    ''' <summary>
    ''' The description of a param's current value is read from its text attribute and copied into
    ''' prevvaluedescription when the value is turned into a previous value.
    ''' </summary>
    Private Const cValueDescription As String = "text"

    ''' <summary>
    ''' Indexed by the integer value of EnumParameterSortOrder, so it must keep the enum's
    ''' declaration order: SortedFull gives "F", Sorted "S", GroupedFull "G", Alphabetic "A", Grouped "G".
    ''' </summary>
    Private Shared sPArameterSortOrderCodes() As String = {"F", "S", "G", "A", "G"}

#End Region

    ''' <summary>
    ''' Scratch stack shared by every call of GetMatchingParentNodeCount. It is cleared at the start
    ''' of each call and holds ancestor names only for that call, so its contents never carry over
    ''' between calls.
    ''' </summary>
    Shared sParamnames As New System.Collections.Stack(10)

    Public Enum EnumParameterSortOrder
        ''' <summary>
        ''' Full sorted Tree: All parameters sorted in groups
        ''' </summary>
        SortedFull
        ''' <summary>
        ''' Only mandatory and required parameters sorted in groups
        ''' </summary>
        Sorted
        ''' <summary>
        ''' Full grouped tree: Parameters grouped
        ''' </summary>
        GroupedFull
        ''' <summary>
        ''' Only alphabeic a-z order of the parameters
        ''' </summary>
        Alphabetic
        ''' <summary>
        ''' Grouped tree (grouped like GroupedFull)
        ''' </summary>
        Grouped
    End Enum
    ''' <summary>
    ''' The enum's integer value is the array index, so Alphabetic (3) gives "A". A value outside 0
    ''' to 4, for example an integer cast to the enum, raises an IndexOutOfRangeException.
    ''' </summary>
    Friend Shared Function ParameterSortOrderCode(iValue As EnumParameterSortOrder) As String
        Return sPArameterSortOrderCodes(iValue)
    End Function

    ''' <summary>
    ''' Merges the children of iPSPrevious into iPS1 in iPSPrevious order. Each child is placed
    ''' after the one handled before it, so matched params move to the front of iPS1 in that order,
    ''' and params found only in iPS1 stay behind them. The loop variable is typed XmlElement, so
    ''' every child of iPSPrevious must be an element.
    ''' </summary>
    Private Shared Sub OverlayParameterSet(ByVal iPS1 As XmlElement, ByVal iPSPrevious As XmlElement)
        Dim cln As XmlElement

        Dim lastRelocatedChild As XmlNode = Nothing
        For Each cln In iPSPrevious.ChildNodes
            InsertOrAlignNode(iPS1, lastRelocatedChild, cln)
        Next

    End Sub

    Private Shared Sub InsertOrAlignNode(ByVal iParentEL As XmlElement, ByRef aLastRelocatedChild As XmlNode, ByVal iNode As XmlElement)
        ' Looks for a direct bi:param child of the parent whose name equals the incoming node's
        ' name.
        Dim tgtNode As XmlElement = TryCast(iParentEL.SelectSingleNode("bi:param[@name='" & iNode.GetAttribute("name") & "']", wadconst.BINamespaceManager.xmlnsmgr), XmlElement)
        If tgtNode Is Nothing Then
            ' No counterpart exists, so a deep copy is imported into the parent's document and
            ' turned into a shadow: its current value becomes the previous value.
            tgtNode = CType(iParentEL.OwnerDocument.ImportNode(iNode, True), XmlElement)
            MakeShadowNode(tgtNode)
        End If
        ' The first node goes to the front through InsertBefore FirstChild; if the parent has no
        ' children, FirstChild is Nothing and InsertBefore then appends it. Later nodes follow the
        ' last one placed, which keeps the incoming order.
        If aLastRelocatedChild Is Nothing Then
            iParentEL.InsertBefore(tgtNode, iParentEL.FirstChild)
            aLastRelocatedChild = tgtNode
            ' Runs for matched nodes and for freshly imported shadows alike, so the target always
            ' gets the incoming node's value as its previous value.
            CopyPrevValue(tgtNode, iNode)
        Else
            iParentEL.InsertAfter(tgtNode, aLastRelocatedChild)
            aLastRelocatedChild = tgtNode
            CopyPrevValue(tgtNode, iNode)
        End If
    End Sub

    ''' <summary>
    ''' Only param elements change. A param that has a value attribute moves that value and its text
    ''' into the prev attributes and sets value to "%NV%". A non-atomic param without a value is
    ''' handled child by child. An atomic param with several children has its previous-value content
    ''' rebuilt.
    ''' </summary>
    Private Shared Sub MakeShadowNode(ByVal ln As XmlElement)
        Dim cln As XmlElement
        If ln.LocalName = "param" Then
            ' Do not go into atomic param
            If ln.HasAttribute(cValue) Then
                ' When the value already is "%NV%", the previous value is set to "%NV%" and the
                ' description to GlobalConst.cNOVALUEFixText instead of copying the text
                ' attribute.
                If ln.GetAttribute(cValue) <> "%NV%" Then
                    ' Translate value into prevvalue
                    ln.SetAttribute(cPrevValue, ln.GetAttribute(cValue))
                    ln.SetAttribute(cPrevValueDescription, ln.GetAttribute(cValueDescription))
                    ln.SetAttribute(cValue, "%NV%")
                Else
                    ln.SetAttribute(cPrevValue, "%NV%")
                    ln.SetAttribute(cPrevValueDescription, GlobalConst.cNOVALUEFixText)
                End If
            Else
                ' Non-atomic params, as decided by WADcMDParam.isAtomic, hold nested items; every
                ' child element is converted recursively and flagged sampleline="true" after its
                ' own conversion.
                If Not WADcMDParam.isAtomic(ln) Then
                    ' Continue with child items (choices, subitems...., treelike objects)
                    For Each cln In ln.ChildNodes
                        MakeShadowNode(cln)
                        cln.SetAttribute("sampleline", "true")
                    Next
                ElseIf ln.ChildNodes.Count > 1 Then
                    ' The rebuild only happens when a bi:prevvalue child already exists.
                    If ln.SelectSingleNode(cBiPrevValue, BINamespaceManager.xmlnsmgr) IsNot Nothing Then
                        BExXMLShared.RemoveXPathNodes(ln, BINamespaceManager.xmlnsmgr, cBiPrevValue)
                        Dim newprevValueEL As XmlElement
                        ' InsertAfter with a Nothing reference places the new bi:prevvalue element
                        ' as the first child, so every other child now sits from index 1 onward.
                        newprevValueEL = CType(ln.InsertAfter(ln.OwnerDocument.CreateElement(cBI, cPrevValue, "http://xml.sap.com/2005/01/bi/wad/bisp"), Nothing), XmlElement)
                        ' Moves child 1 into the new element until only the new element is left.
                        ' Each InsertAfter with Nothing puts the moved node at the front, so the
                        ' moved nodes end up in reverse order: children X, Y become Y, X inside
                        ' bi:prevvalue.
                        While ln.ChildNodes.Count > 1
                            newprevValueEL.InsertAfter(ln.ChildNodes.Item(1), Nothing)
                        End While
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Copies the shadow node's current value into the target's previous-value slots, following the
    ''' same cases as MakeShadowNode. It reads from iShadow and writes to cTarget, which may belong
    ''' to a different document; child nodes are therefore imported, never moved.
    ''' </summary>
    Private Shared Sub CopyPrevValue(ByVal cTarget As XmlElement, ByVal iShadow As XmlElement)
        Dim cln As XmlElement
        If iShadow.LocalName = "param" Then
            If iShadow.HasAttribute(cValue) Then
                ' A "%NV%" value yields prevvalue "%NV%" and the fixed no-value text; any other
                ' value is copied together with its text attribute.
                If iShadow.GetAttribute(cValue) <> "%NV%" Then
                    cTarget.SetAttribute(cPrevValue, iShadow.GetAttribute(cValue))
                    cTarget.SetAttribute(cPrevValueDescription, iShadow.GetAttribute(cValueDescription))
                Else
                    cTarget.SetAttribute(cPrevValue, "%NV%")
                    cTarget.SetAttribute(cPrevValueDescription, GlobalConst.cNOVALUEFixText)
                End If
            Else ' Do not go into atomic param
                ' For non-atomic params the target's bi:prevvalue content is always replaced with
                ' imported copies of every shadow child except the shadow's own prevvalue
                ' elements.
                If Not WADcMDParam.isAtomic(iShadow) Then
                    ' Continue with shadow child items
                    BExXMLShared.RemoveXPathNodes(cTarget, BINamespaceManager.xmlnsmgr, cBiPrevValue)
                    Dim newprevValueEL As XmlElement
                    ' The new element becomes the target's first child. Each imported copy is
                    ' inserted at the front of it, so the copies appear in reverse shadow order.
                    newprevValueEL = CType(cTarget.InsertAfter(cTarget.OwnerDocument.CreateElement(cBI, cPrevValue, "http://xml.sap.com/2005/01/bi/wad/bisp"), Nothing), XmlElement)
                    For Each cln In iShadow.ChildNodes
                        If cln.LocalName <> cPrevValue Then
                            Dim impNode As XmlNode = cTarget.OwnerDocument.ImportNode(cln, True)
                            newprevValueEL.InsertAfter(impNode, Nothing)
                        End If
                    Next
                ElseIf (iShadow.ChildNodes.Count = 1 AndAlso iShadow.SelectSingleNode(cBiPrevValue, BINamespaceManager.xmlnsmgr) IsNot Nothing) OrElse iShadow.ChildNodes.Count > 1 Then
                    BExXMLShared.RemoveXPathNodes(cTarget, BINamespaceManager.xmlnsmgr, cBiPrevValue)
                    Dim newprevValueEL As XmlElement
                    newprevValueEL = CType(cTarget.InsertAfter(cTarget.OwnerDocument.CreateElement(cBI, cPrevValue, "http://xml.sap.com/2005/01/bi/wad/bisp"), Nothing), XmlElement)
                    For Each cln In iShadow.ChildNodes
                        If cln.LocalName <> cPrevValue Then
                            Dim impNode As XmlNode
                            impNode = cTarget.OwnerDocument.ImportNode(cln, True)
                            newprevValueEL.InsertAfter(impNode, Nothing)
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes, in every descendant bi:param, the prevvalue, description, prevvaluedescription and
    ''' sampleline attributes. It then deletes params whose value is "%NV%", together with their
    ''' subtrees, and finally every bi:prevvalue element, so the set keeps only current values.
    ''' </summary>
    Public Shared Sub CleanseParameterSet(ByVal iNode As XmlElement)
        Dim enh As XmlElement = iNode
        Dim nl As XmlNodeList
        Dim attr As XmlAttribute
        Dim n As XmlNode
        ' The ".//" paths search all descendants of iNode, not only its direct children.
        nl = enh.SelectNodes(".//bi:param/@prevvalue", BINamespaceManager.xmlnsmgr)
        For Each attr In nl
            attr.OwnerElement.RemoveAttribute(attr.Name)
        Next
        nl = enh.SelectNodes(".//bi:param/@description", BINamespaceManager.xmlnsmgr)
        For Each attr In nl
            attr.OwnerElement.RemoveAttribute(attr.Name)
        Next
        nl = enh.SelectNodes(".//bi:param/@prevvaluedescription", BINamespaceManager.xmlnsmgr)
        For Each attr In nl
            attr.OwnerElement.RemoveAttribute(attr.Name)
        Next
        nl = enh.SelectNodes(".//bi:param/@sampleline", BINamespaceManager.xmlnsmgr)
        For Each attr In nl
            attr.OwnerElement.RemoveAttribute(attr.Name)
        Next

        ' Params that hold "%NV%" carry no current value, so the whole element is dropped.
        nl = enh.SelectNodes(".//bi:param[@value='%NV%']", BINamespaceManager.xmlnsmgr)
        For Each n In nl
            n.ParentNode.RemoveChild(n)
        Next
        nl = enh.SelectNodes(".//bi:param[@value='%CHILD%']", BINamespaceManager.xmlnsmgr)
        For Each n In nl
            Dim el As XmlElement = CType(n, XmlElement)
        Next

        ' Removal runs last, after the param cleanup, and covers any bi:prevvalue left at any
        ' depth.
        nl = enh.SelectNodes(".//bi:prevvalue", BINamespaceManager.xmlnsmgr)
        For Each n In nl
            n.ParentNode.RemoveChild(n)
        Next
    End Sub

    ''' <summary>
    ''' Recursively removes the sampleline attribute from iNode and from every descendant element;
    ''' non-element children are skipped, and a Nothing argument does nothing.
    ''' </summary>
    Private Shared Sub StripSampleLine(ByVal iNode As XmlElement)
        Dim cln As XmlNode
        If Not iNode Is Nothing Then
            If iNode.HasAttribute("sampleline") Then
                iNode.RemoveAttribute("sampleline")
            End If
            For Each cln In iNode.ChildNodes
                If TypeOf cln Is XmlElement Then
                    StripSampleLine(CType(cln, XmlElement))
                End If
            Next
        End If
    End Sub

    'ApplicationSubTypes
    Public Shared Sub ArrangeDocument(ByVal iNode As BExXMLServices.BExXMLDoc, ByRef iWebTemplate As IWebTemplate)
        ' The previous MassUpdateInProgress state is saved so it can be restored once the
        ' arrangement is done; the flag stays True while nodes are moved.
        Dim iOldMassUpdate As Boolean = iNode.MassUpdateInProgress
        ' When the ArrangeDocument application setting is off, the document is left untouched.
        If PubSettings.AppSettings.ArrangeDocument Then
            iNode.MassUpdateInProgress = True
            Dim lstItems As XmlNodeList
            Dim itmEL As XmlElement
            Dim itemType As String
            Dim MDItem As XmlElement
            ' Every bi:item in the whole document is processed, at any depth; items without a type
            ' attribute are skipped.
            lstItems = iNode.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr)
            For Each itmEL In lstItems
                itemType = itmEL.GetAttribute("type")
                If itemType <> String.Empty Then
                    ' The include-template lookup is only tried when the web template has include
                    ' sources and the item lies inside a template-include construct, as tested by
                    ' WithinTnT.
                    If Not iWebTemplate.IncludeTemplateSources Is Nothing AndAlso iWebTemplate.IncludeTemplateSources.Count > 0 AndAlso WithinTnT(itmEL) Then
                        ' The template-include item itself is compared by name and uses its own
                        ' metadata tree.
                        If TnTItemName(itmEL).Equals(itmEL.GetAttribute("name")) Then
                            MDItem = WADsMDItemMetaDataParameter.GetMDItemTree(itmEL, EnumParameterSortOrder.SortedFull)
                        Else
                            Dim TnTTemplateName As String = WADsPrepareParameterSet.TnTTemplateName(itmEL)
                            If TnTTemplateName IsNot Nothing AndAlso Not TnTTemplateName.Equals(String.Empty) Then
                                Dim TnTTemplate As BExXMLServices.BExXMLDoc
                                ' Items nested inside an include use the included template
                                ' document registered under the template name; if none is
                                ' registered, the item's own metadata tree is used.
                                TnTTemplate = CType(iWebTemplate.IncludeTemplateSources(TnTTemplateName), BExXMLServices.BExXMLDoc)
                                If TnTTemplate Is Nothing Then
                                    MDItem = WADsMDItemMetaDataParameter.GetMDItemTree(itmEL, EnumParameterSortOrder.SortedFull)
                                Else
                                    Dim MdItem2 As XmlElement
                                    ' The counterpart is the item with the same name in the
                                    ' included template, and its completed tree becomes the
                                    ' reference.
                                    MdItem2 = CType(TnTTemplate.SelectSingleNode("//bi:item[@name='" & itmEL.GetAttribute("name") & "']", BINamespaceManager.xmlnsmgr), XmlElement)
                                    MDItem = WADsMDItemMetaDataParameter.GetItemTreeCompleted(itemType, EnumParameterSortOrder.SortedFull, MdItem2)
                                    Call WADcMDParam.ConstructParameterTree(MdItem2, itmEL.GetAttribute("name"), EnumParameterSortOrder.SortedFull)
                                End If
                            Else
                                Log.Debug.Fail("Template in Tempalte parameter retrieval for determination of default values failed.", "")
                                MDItem = WADsMDItemMetaDataParameter.GetMDItemTree(itmEL, EnumParameterSortOrder.SortedFull)
                            End If
                        End If
                    Else
                        MDItem = WADsMDItemMetaDataParameter.GetMDItemTree(itmEL, EnumParameterSortOrder.SortedFull)
                    End If
                    ' GetMDItemTree or GetItemTreeCompleted may return Nothing, in which case the
                    ' item is left as it is.
                    If MDItem IsNot Nothing Then
                        ArrangeParameterSet(itmEL, EnumParameterSortOrder.SortedFull, MDItem)
                    End If
                End If
            Next
            lstItems = iNode.SelectNodes("//bi:command", BINamespaceManager.xmlnsmgr)
            ' Data providers with a type attribute are arranged against their own metadata tree;
            ' the include-template lookup is not used for them.
            lstItems = iNode.SelectNodes("//bi:data_provider", BINamespaceManager.xmlnsmgr)
            For Each itmEL In lstItems
                If itmEL.GetAttribute("type") <> String.Empty Then
                    MDItem = WADsMDItemMetaDataParameter.GetMDItemTree(itmEL, EnumParameterSortOrder.SortedFull)
                    If MDItem IsNot Nothing Then
                        ArrangeParameterSet(itmEL, EnumParameterSortOrder.SortedFull, MDItem)
                    End If
                End If
            Next

            'Reorder and invisible Items
            Dim cBodyEL As XmlNode
            Dim MovedNode As XmlNode = Nothing
            ' The body element is looked up through the h prefix of the shared namespace manager;
            ' without a body no data provider is moved.
            cBodyEL = iNode.SelectSingleNode("//h:body", BINamespaceManager.xmlnsmgr)
            If Not cBodyEL Is Nothing Then
                For Each itmEL In lstItems
                    ' Data providers that lie inside a template-include construct keep their
                    ' position.
                    If Not WithinTnT(itmEL) Then ' Allow commands which are not defined within the subtemplate - but in mother template
                        Dim lIsWithinDP As Boolean = False
                        Dim MNCursor As XmlNode = cBodyEL
                        While (Not MNCursor.ParentNode Is Nothing)
                            MNCursor = MNCursor.ParentNode
                            ' lIsWithinDP only becomes True when the data provider itself is an
                            ' ancestor of the body element and passes WADsBIXDoc.isDPNode.
                            If WADsBIXDoc.isDPNode(MNCursor, False) AndAlso Object.ReferenceEquals(itmEL, MNCursor) Then
                                lIsWithinDP = True
                                Exit While
                            End If
                            If Not MNCursor.ParentNode Is Nothing Then
                                Continue While
                            Else
                                Exit While
                            End If
                        End While
                        If Not lIsWithinDP Then
                            ' InsertAfter with MovedNode = Nothing puts the first moved data
                            ' provider at the start of body. Each later one follows the previous,
                            ' so providers D1, D2 end up first in body as D1, D2.
                            cBodyEL.InsertAfter(itmEL, MovedNode)
                            MovedNode = itmEL
                        End If
                    End If
                Next
            End If

            iNode.MassUpdateInProgress = iOldMassUpdate
        End If
    End Sub

    ''' <summary>
    ''' Walks from iNode up through its ancestors and returns the value attribute of the TEMPLATE
    ''' param of the first template-include item found, or Nothing. The walk ends with Nothing at
    ''' the first non-element ancestor, which is the document node for attached nodes. An empty
    ''' template name also gives Nothing.
    ''' </summary>
    Public Shared Function TnTTemplateName(ByVal iNode As XmlElement) As String
        Log.Debug.Assert(WithinTnT(iNode), "No information provided", "")
        Dim loopNode As XmlNode = iNode
        While (Not loopNode Is Nothing)
            If loopNode.NodeType <> XmlNodeType.Element Then
                Return Nothing
            End If
            ' First case: the node itself is a bi item of type TEMPLATE_INCLUDE_ITEM, and its
            ' direct bi:param named TEMPLATE holds the name.
            If loopNode.NodeType = XmlNodeType.Element AndAlso _
                    CType(loopNode, XmlElement).NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp" AndAlso _
                    (CType(loopNode, XmlElement).LocalName = "item") AndAlso _
                    (CType(loopNode, XmlElement).GetAttribute("type") = "TEMPLATE_INCLUDE_ITEM") Then
                Dim iEL As XmlElement
                iEL = CType(CType(loopNode, XmlElement).SelectSingleNode("bi:param[@name='TEMPLATE']", BINamespaceManager.xmlnsmgr), XmlElement)
                If iEL Is Nothing Then
                    Log.Debug.Fail("A TnT Item needs to have a TEMPLATE parameter, but this one does not???", "")
                    Return Nothing
                Else
                    Dim TemplateName As String = CType(iEL, XmlElement).GetAttribute(WADsPrepareParameterSet.cValue)
                    If TemplateName IsNot Nothing AndAlso Not TemplateName.Equals(String.Empty) Then
                        Return TemplateName
                    Else
                        Return Nothing
                    End If
                End If
            ElseIf loopNode.NodeType = XmlNodeType.Element AndAlso _
                    (CType(loopNode, XmlElement).NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") AndAlso _
                    (CType(loopNode, XmlElement).LocalName.ToUpper.Equals("PACKIT") OrElse CType(loopNode, XmlElement).LocalName.ToUpper.Equals("IMG")) OrElse _
                    CType(loopNode, XmlElement).LocalName.ToUpper.Equals("IDPTR") Then
                If CType(loopNode, XmlElement).GetAttribute("type") = "item" Then
                    Dim tnTItemNode As XmlNode
                    ' Such a wrapper contributes the first TEMPLATE_INCLUDE_ITEM among its
                    ' descendants; if it has none, the walk goes on with the parent.
                    tnTItemNode = CType(loopNode, XmlElement).SelectSingleNode("descendant::bi:item[@type='TEMPLATE_INCLUDE_ITEM']", BINamespaceManager.xmlnsmgr)
                    If Not tnTItemNode Is Nothing AndAlso TypeOf tnTItemNode Is XmlElement Then
                        Dim iEL As XmlElement
                        iEL = CType(CType(tnTItemNode, XmlElement).SelectSingleNode("bi:param[@name='TEMPLATE']", BINamespaceManager.xmlnsmgr), XmlElement)
                        If iEL Is Nothing Then
                            Log.Debug.Fail("A TnT Item needs to have a TEMPLATE parameter, but this one does not???", "")
                            Return Nothing
                        Else
                            Dim TemplateName As String = CType(iEL, XmlElement).GetAttribute(WADsPrepareParameterSet.cValue)
                            If Not TemplateName Is Nothing AndAlso Not TemplateName.Equals(String.Empty) Then
                                Return TemplateName
                            Else
                                Return Nothing
                            End If
                        End If
                    End If
                End If
            End If
            loopNode = loopNode.ParentNode
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same upward walk as TnTTemplateName but returns a name. A template-include item
    ''' returns its own name attribute. A matching PACKIT, IMG or IDPTR wrapper returns the
    ''' wrapper's own name, not the name of the include item found below it. An empty name gives
    ''' Nothing.
    ''' </summary>
    Private Shared Function TnTItemName(ByVal iNode As XmlElement) As String
        Log.Debug.Assert(WithinTnT(iNode), "No information provided", "")
        Dim loopNode As XmlNode = iNode
        While (Not loopNode Is Nothing)
            If loopNode.NodeType <> XmlNodeType.Element Then
                Return Nothing
            End If
            If loopNode.NodeType = XmlNodeType.Element AndAlso _
                CType(loopNode, XmlElement).NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp" AndAlso _
                (CType(loopNode, XmlElement).LocalName = "item") AndAlso _
                (CType(loopNode, XmlElement).GetAttribute("type") = "TEMPLATE_INCLUDE_ITEM") Then
                Dim itemName As String = CType(loopNode, XmlElement).GetAttribute("name")
                If Not itemName Is Nothing AndAlso Not itemName.Equals(String.Empty) Then
                    Return itemName
                Else
                    Return Nothing
                End If
            ElseIf loopNode.NodeType = XmlNodeType.Element AndAlso _
                                        (CType(loopNode, XmlElement).NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") AndAlso _
                                        (CType(loopNode, XmlElement).LocalName.ToUpper.Equals("PACKIT") OrElse CType(loopNode, XmlElement).LocalName.ToUpper.Equals("IMG")) OrElse _
                                        CType(loopNode, XmlElement).LocalName.ToUpper.Equals("IDPTR") Then
                If CType(loopNode, XmlElement).GetAttribute("type") = "item" Then
                    Dim tnTItemNode As XmlNode
                    tnTItemNode = CType(loopNode, XmlElement).SelectSingleNode("descendant::bi:item[@type='TEMPLATE_INCLUDE_ITEM']", BINamespaceManager.xmlnsmgr)
                    If Not tnTItemNode Is Nothing AndAlso TypeOf tnTItemNode Is XmlElement Then
                        Dim iEL As XmlElement = CType(tnTItemNode, XmlElement)
                        Dim itemName As String = CType(loopNode, XmlElement).GetAttribute("name")
                        If Not itemName Is Nothing AndAlso Not itemName.Equals(String.Empty) Then
                            Return itemName
                        Else
                            Return Nothing
                        End If
                    End If
                End If
            End If
            loopNode = loopNode.ParentNode
        End While
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns True as soon as the upward walk meets a template-include item or a PACKIT, IMG or
    ''' IDPTR wrapper with type="item" that contains one; returns False at the first non-element
    ''' ancestor or when the chain ends.
    ''' </summary>
    Public Shared Function WithinTnT(ByVal iNode As XmlElement) As Boolean
        Dim loopNode As XmlNode = iNode
        While (Not loopNode Is Nothing)
            If loopNode.NodeType <> XmlNodeType.Element Then
                Return False
            End If
            If loopNode.NodeType = XmlNodeType.Element AndAlso _
                    CType(loopNode, XmlElement).NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp" AndAlso _
                    (CType(loopNode, XmlElement).LocalName = "item") AndAlso _
                    (CType(loopNode, XmlElement).GetAttribute("type") = "TEMPLATE_INCLUDE_ITEM") Then
                Return True
            ElseIf loopNode.NodeType = XmlNodeType.Element AndAlso _
                        (CType(loopNode, XmlElement).NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") AndAlso _
                        (CType(loopNode, XmlElement).LocalName.ToUpper.Equals("PACKIT") OrElse CType(loopNode, XmlElement).LocalName.ToUpper.Equals("IMG")) OrElse _
                        CType(loopNode, XmlElement).LocalName.ToUpper.Equals("IDPTR") Then
                If CType(loopNode, XmlElement).GetAttribute("type") = "item" Then
                    Dim tnTItemNode As XmlNode
                    tnTItemNode = CType(loopNode, XmlElement).SelectSingleNode("descendant::bi:item[@type='TEMPLATE_INCLUDE_ITEM']", BINamespaceManager.xmlnsmgr)
                    If Not tnTItemNode Is Nothing AndAlso TypeOf tnTItemNode Is XmlElement Then
                        Return True
                    End If
                End If
            End If
            loopNode = loopNode.ParentNode
        End While
        Return False
    End Function

    ''' <summary>
    ''' Logs the set before and after, and fetches the reference tree from
    ''' WADsMDItemMetaDataParameter with the given sort order when none is passed.
    ''' </summary>
    Public Shared Sub ArrangeParameterSet(ByVal iNode As XmlElement, Optional ByVal iSortOrder As EnumParameterSortOrder = EnumParameterSortOrder.SortedFull, Optional ByVal iPSReference As XmlElement = Nothing)
        Log.Push(Log.Level.Info, "Prior Enhanced set: " & iNode.OuterXml, Nothing)
        Dim lPSRefererence As XmlElement = iPSReference
        If lPSRefererence Is Nothing Then lPSRefererence = WADsMDItemMetaDataParameter.GetMDItemTree(iNode, iSortOrder)
        ArrangeParameterSet(iNode, lPSRefererence)
        Log.Push(Log.Level.Info, "Enhanced set after overlay: " & iNode.OuterXml, Nothing)
    End Sub

    ''' <summary>
    ''' Arranges iMDItemNode's params against the reference tree. The marker attributes record state
    ''' between passes: e means appended to the item root as unknown, i means inserted under a
    ''' recreated known parent, c means matched in place, and x is also removed at the end.
    ''' </summary>
    Private Shared Sub ArrangeParameterSet(ByVal iMDItemNode As XmlElement, ByVal iPSreference As XmlElement)
        Dim analyzeNode As XmlNode
        Dim nextNode As XmlNode
        analyzeNode = iMDItemNode.FirstChild
        Dim ReprepareChildNodes As Boolean = True
        Dim iLoopCount As Integer = 0
        ' A pass is repeated while a nested ArrangeParameterChildNodes call reports a move,
        ' because moves can change which params sit at which level.
        While ReprepareChildNodes
            iLoopCount += 1
            ' At most 10 passes; the eleventh start logs a failure and stops arranging, leaving
            ' the markers for the steps below.
            If iLoopCount > 10 Then
                Log.Debug.Fail("Too many loops", "")
                Exit While
            End If
            ReprepareChildNodes = False
            analyzeNode = iMDItemNode.FirstChild
            While Not analyzeNode Is Nothing
                ' The next sibling is taken before processing, because RepositionNode may detach
                ' the node and append it elsewhere, which would change its NextSibling.
                nextNode = analyzeNode.NextSibling
                If analyzeNode.NodeType = XmlNodeType.Element AndAlso CType(analyzeNode, XmlElement).LocalName = "param" Then
                    Dim lReposition As Boolean = True
                    ' True <> HasAttribute("e") holds only for params without the e marker, so
                    ' params already parked at the root as extras are not handled again.
                    If lReposition <> CType(analyzeNode, XmlElement).HasAttribute("e") Then ' XOR
                        ' Params marked i already sit under a recreated parent, so only their
                        ' children are arranged, against the same-named direct param of the
                        ' reference root.
                        If lReposition = CType(analyzeNode, XmlElement).HasAttribute("i") Then
                            Dim reference As XmlNode = Nothing
                            reference = CType(iPSreference.SelectSingleNode("./bi:param[@name='" & CType(analyzeNode, XmlElement).GetAttribute("name") & "']", BINamespaceManager.xmlnsmgr), XmlElement)
                            ReprepareChildNodes = ReprepareChildNodes Or ArrangeParameterChildNodes(iMDItemNode, CType(analyzeNode, XmlElement), iPSreference, CType(reference, XmlElement))
                        Else
                            Call RepositionNode(iMDItemNode, CType(analyzeNode, XmlElement), iPSreference, iPSreference)
                        End If
                    End If
                End If
                analyzeNode = nextNode
            End While
        End While
        ''Reorder the Userparameters where existing within the template-ps
        Call ReorderParameterChildNodes(iMDItemNode, iMDItemNode, iPSreference, iPSreference)
        ' Align single choices
        Call AlignSingleChoices(iMDItemNode.FirstChild)
        ' Remove marker variables
        Call RemoveMarkerAttributes(iMDItemNode.FirstChild)
    End Sub

    ''' <summary>
    ''' Recursion goes down through FirstChild and along through NextSibling, so starting at the
    ''' item's first child it covers every following sibling and all their descendants, but not the
    ''' item element itself. Recursion depth grows with the length of each sibling chain.
    ''' </summary>
    Private Shared Sub RemoveMarkerAttributes(ByVal iNode As XmlNode)
        If Not iNode Is Nothing Then
            If TypeOf iNode Is XmlElement AndAlso (CType(iNode, XmlElement).LocalName = "param") Then
                If CType(iNode, XmlElement).HasAttribute("x") Then
                    CType(iNode, XmlElement).RemoveAttribute("x")
                End If
                If CType(iNode, XmlElement).HasAttribute("e") Then
                    CType(iNode, XmlElement).RemoveAttribute("e")
                End If
                If CType(iNode, XmlElement).HasAttribute("i") Then
                    CType(iNode, XmlElement).RemoveAttribute("i")
                End If
                If CType(iNode, XmlElement).HasAttribute("c") Then
                    CType(iNode, XmlElement).RemoveAttribute("c")
                End If
            End If
            RemoveMarkerAttributes(iNode.FirstChild)
            RemoveMarkerAttributes(iNode.NextSibling)
        End If
    End Sub

    ''' <summary>
    ''' True only for a non-Nothing element whose local name is param and whose namespace is the bi
    ''' namespace URI.
    ''' </summary>
    Private Shared Function isParamNode(ByVal iXMLNode As XmlNode) As Boolean
        Return ((Not iXMLNode Is Nothing) AndAlso TypeOf iXMLNode Is XmlElement AndAlso CType(iXMLNode, XmlElement).LocalName = "param" AndAlso CType(iXMLNode, XmlElement).NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp")
    End Function

    ''' <summary>
    ''' A CHOICE param whose single child node is a param and whose value is missing or empty gets
    ''' that child's name as value. For example, a CHOICE with one child param named P gets
    ''' value="P". ChildNodes counts every node, so a whitespace text node next to the child blocks
    ''' this.
    ''' </summary>
    Private Shared Sub AlignSingleChoices(ByVal iNode As XmlNode)
        If Not iNode Is Nothing Then
            If TypeOf iNode Is XmlElement AndAlso (CType(iNode, XmlElement).LocalName = "param") Then
                If CType(iNode, XmlElement).HasAttribute("type") AndAlso CType(iNode, XmlElement).GetAttribute("type") = "CHOICE" Then
                    If iNode.ChildNodes.Count = 1 AndAlso isParamNode(iNode.FirstChild) Then
                        If Not CType(iNode, XmlElement).HasAttribute(cValue) OrElse CType(iNode, XmlElement).GetAttribute(cValue) = String.Empty Then
                            Call CType(iNode, XmlElement).SetAttribute(cValue, CType(iNode.FirstChild, XmlElement).GetAttribute("name"))
                        End If
                    End If
                End If
            End If
            AlignSingleChoices(iNode.FirstChild)
            AlignSingleChoices(iNode.NextSibling)
        End If
    End Sub

    ''' <summary>
    ''' Handles iAnalyzedNode's child params against iReferenceCursor, its counterpart in the
    ''' reference, with the same marker rules as the top-level loop. Returns True when any node in
    ''' the subtree was moved.
    ''' </summary>
    Private Shared Function ArrangeParameterChildNodes(ByVal iMDItemNode As XmlElement, ByVal iAnalyzedNode As XmlElement, ByVal iPSreference As XmlElement, ByVal iReferenceCursor As XmlElement) As Boolean
        Dim analyzeNode As XmlNode
        Dim nextNode As XmlNode
        Dim ReprepareChildNodes As Boolean = False

        ' Enforce reposition for child nodes
        analyzeNode = iAnalyzedNode.FirstChild
        While Not analyzeNode Is Nothing
            ' The next sibling is saved before RepositionNode can detach the current child.
            nextNode = analyzeNode.NextSibling
            If analyzeNode.NodeType = XmlNodeType.Element AndAlso (CType(analyzeNode, XmlElement).LocalName = "param") Then
                Dim lReposition As Boolean = True
                If lReposition <> CType(analyzeNode, XmlElement).HasAttribute("e") Then ' XOR
                    If lReposition = CType(analyzeNode, XmlElement).HasAttribute("i") Then
                        ' For children marked i, the counterpart is looked up by name among the
                        ' direct params of iReferenceCursor.
                        Dim reference As XmlElement = CType(iReferenceCursor.SelectSingleNode("./bi:param[@name='" & CType(analyzeNode, XmlElement).GetAttribute("name") & "']", BINamespaceManager.xmlnsmgr), XmlElement)
                        ReprepareChildNodes = ReprepareChildNodes Or ArrangeParameterChildNodes(iMDItemNode, CType(analyzeNode, XmlElement), iPSreference, reference)
                    Else
                        ReprepareChildNodes = ReprepareChildNodes Or RepositionNode(iMDItemNode, CType(analyzeNode, XmlElement), iPSreference, iReferenceCursor)
                    End If
                End If
            End If
            analyzeNode = nextNode
        End While
        Return ReprepareChildNodes
    End Function

    ''' <summary>
    ''' If the reference parent has a direct param with the same name, the node stays where it is,
    ''' is marked c and its children are checked; the result then comes from that check. Otherwise
    ''' the node is detached and appended under the best known parent (marker i) or at the item root
    ''' (marker e), and True is returned.
    ''' </summary>
    Private Shared Function RepositionNode(ByVal iMDItemNode As XmlElement, ByVal iAnalyzedNode As XmlElement, ByVal iPSreference As XmlElement, ByVal iReferenceParentCursor As XmlElement) As Boolean
        ' Precondition: either neither parent is a param, or both parents carry the same name, so
        ' the node and the reference cursor are at corresponding levels.
        Log.Debug.Assert(((iAnalyzedNode.ParentNode.LocalName <> "param") AndAlso (iReferenceParentCursor.LocalName <> "param")) OrElse CType(iAnalyzedNode.ParentNode, XmlElement).GetAttribute("name") = iReferenceParentCursor.GetAttribute("name"), "No information provided", "")
        Dim lName As String = iAnalyzedNode.GetAttribute("name")
        Dim reference As XmlElement = CType(iReferenceParentCursor.SelectSingleNode("./bi:param[@name='" & lName & "']", BINamespaceManager.xmlnsmgr), XmlElement)
        If Not reference Is Nothing Then
            iAnalyzedNode.SetAttribute("c", "X")
            Return ArrangeParameterChildNodes(iMDItemNode, iAnalyzedNode, iPSreference, reference)
        End If
        ' The target parent is computed before the node is detached, while the item tree is still
        ' unchanged.
        Dim newreference As XmlElement = GetKnownParentPosition(iMDItemNode, iAnalyzedNode, iPSreference)
        iAnalyzedNode.ParentNode.RemoveChild(iAnalyzedNode)
        If Not newreference Is Nothing Then
            newreference.AppendChild(iAnalyzedNode)
            iAnalyzedNode.SetAttribute("i", "X")
        Else 'extra parameter
            iMDItemNode.AppendChild(iAnalyzedNode)
            iAnalyzedNode.SetAttribute("e", "X")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Gathers every param with the analyzed node's name at any depth of the reference. For each,
    ''' it counts how many of its ancestor names can be matched downward from the item root. The
    ''' candidate with the highest count wins, and ties go to the first in document order because
    ''' the comparison is strict.
    ''' </summary>
    Private Shared Function GetKnownParentPosition(ByVal iMDItemNode As XmlElement, ByVal iAnalyzedNode As XmlElement, ByVal iPSreference As XmlElement) As XmlElement
        Dim candidateList As XmlNodeList
        Dim reference As XmlElement
        Dim iLocationCount As Integer
        ' Starting at -1 means the first candidate always wins at least once, since counts are 0
        ' or more and the out leaf is at least the item root; Nothing is returned only when the
        ' reference has no param of that name.
        Dim iMaximumLocationCount As Integer = -1
        Dim refToLocation As XmlElement = Nothing
        Dim refToForeignLocation As XmlElement = Nothing
        Dim eForeignLeaf As XmlElement = Nothing

        candidateList = iPSreference.SelectNodes(".//bi:param[@name='" & iAnalyzedNode.GetAttribute("name") & "']", BINamespaceManager.xmlnsmgr)
        For Each reference In candidateList
            iLocationCount = GetMatchingParentNodeCount(iMDItemNode, iPSreference, reference, eForeignLeaf)
            If iLocationCount > iMaximumLocationCount Then
                iMaximumLocationCount = iLocationCount
                refToLocation = eForeignLeaf
                refToForeignLocation = reference
            End If
        Next
        If refToLocation Is Nothing Then
            Return Nothing
        Else
            ' The parent chain missing below the matched item node is rebuilt from the winning
            ' reference param's ancestors.
            Return GenerateCompletedParentTree(refToLocation, CType(refToForeignLocation.ParentNode, XmlElement))
        End If
    End Function

    ''' <summary>
    ''' Recreates in the item tree the reference ancestors that lie below the matched leaf. It
    ''' climbs the reference until it reaches the reference root (a non-param) or a param named like
    ''' the source leaf, then appends shallow imported copies on the way back down. For example,
    ''' with reference path A/B/X and matched leaf A, the call for B appends a copy of B under A and
    ''' returns it.
    ''' </summary>
    Private Shared Function GenerateCompletedParentTree(ByVal eSrcParentLeaf As XmlElement, ByVal eReferenceLeaf As XmlElement) As XmlElement
        Dim lParamNames As New ArrayList(10)
        Dim eSrc As XmlElement
        If eReferenceLeaf.LocalName <> "param" OrElse eSrcParentLeaf.GetAttribute("name") = eReferenceLeaf.GetAttribute("name") Then
            Return eSrcParentLeaf
        Else
            Dim eSrcParent As XmlElement = GenerateCompletedParentTree(eSrcParentLeaf, CType(eReferenceLeaf.ParentNode, XmlElement))
            ' ImportNode with deep False copies the element with its attributes but without
            ' children, so only the param shell is created.
            eSrc = CType(eSrcParent.OwnerDocument.ImportNode(eReferenceLeaf, False), XmlElement)
            eSrcParent.AppendChild(eSrc)
            Return eSrc
        End If

    End Function

    ''' <summary>
    ''' Returns how many names of the reference leaf's ancestors, root side first, can be matched
    ''' one level at a time from the item root, and gives back the deepest matched item node. For
    ''' example, reference path G1/G2/P with an item holding G1 but not G2 gives 1 and the item's
    ''' G1.
    ''' </summary>
    Private Shared Function GetMatchingParentNodeCount(ByVal iMDItemNode As XmlElement, ByVal iPSReference As XmlElement, ByVal iReferenceLeafNode As XmlElement, ByRef eBestParentLeaf As XmlElement) As Integer
        Dim iORG_Count As Integer
        Dim searchNode As XmlElement
        Dim searchName As String
        sParamnames.Clear()
        searchNode = iReferenceLeafNode
        ' Get nodes up to the Root PS node (not covered anyhow through dec statements)
        If Not Object.ReferenceEquals(iReferenceLeafNode, iPSReference) Then
            searchNode = CType(searchNode.ParentNode, XmlElement)
            ' The leaf must lie inside iPSReference; the climb stops only when it reaches that
            ' exact node.
            While (Not Object.ReferenceEquals(iPSReference, searchNode))
                Log.Debug.Assert(Not searchNode Is Nothing, "No information provided", "")
                ' Names are pushed leaf side first, so popping yields them root side first,
                ' matching a downward search.
                sParamnames.Push(searchNode.GetAttribute("name"))
                searchNode = CType(searchNode.ParentNode, XmlElement)
            End While
        End If
        iORG_Count = 0
        eBestParentLeaf = iMDItemNode
        ' Matching stops at the first missing name because searchNode becomes Nothing.
        While (Not searchNode Is Nothing) AndAlso sParamnames.Count <> 0
            searchName = CStr(sParamnames.Pop)
            searchNode = CType(eBestParentLeaf.SelectSingleNode("bi:param[@name='" & searchName & "']", BINamespaceManager.xmlnsmgr), XmlElement)
            If Not searchNode Is Nothing Then
                eBestParentLeaf = searchNode
                iORG_Count = iORG_Count + 1
            End If
        End While
        Return iORG_Count
    End Function

    ''' <summary>
    ''' Reorders iAnalyzedNode's params to follow the order of same-named params under
    ''' iReferenceCursor, recursing into each matched pair. analyzeList and referenceList record
    ''' reference params passed so far. behindrefernceList holds, per entry, the node after which a
    ''' later param of that name must be placed. A Nothing entry places it first.
    ''' </summary>
    Private Shared Function ReorderParameterChildNodes(ByVal iMDItemNode As XmlElement, ByVal iAnalyzedNode As XmlElement, ByVal iPSreference As XmlElement, ByVal iReferenceCursor As XmlElement) As Boolean
        Dim analyzeNode As XmlNode ' Navigate through Analayzed Child Params
        Dim nextNode As XmlNode ' Temporary pointer to next child param node

        Dim analyzeList As New ArrayList(40) 'Names of analyzed Params
        Dim referenceList As New ArrayList(40) 'Their Reference Params
        Dim behindrefernceList As New ArrayList(40) 'Their Reference Params
        Dim referenceNode As XmlNode ' Navigate through Reference Params
        Dim iPointer As Integer
        Dim moveNodeBehind As XmlNode
        Dim iCounter2 As Integer
        Dim currReferenceListIdx As Integer

        analyzeNode = iAnalyzedNode.FirstChild
        referenceNode = iReferenceCursor.FirstChild
        Dim paramNodeName As String
        While (Not analyzeNode Is Nothing)
            ' Non-param children are skipped; they keep their positions relative to the moved
            ' params.
            While (Not analyzeNode Is Nothing) AndAlso (analyzeNode.NodeType <> XmlNodeType.Element OrElse CType(analyzeNode, XmlElement).LocalName <> "param")
                analyzeNode = analyzeNode.NextSibling
            End While
            If analyzeNode Is Nothing Then Exit While
            nextNode = analyzeNode.NextSibling
            If Not analyzeNode Is Nothing Then
                paramNodeName = CType(analyzeNode, XmlElement).GetAttribute("name") 'variable name
                ' Get already enlisted node
                iPointer = analyzeList.IndexOf(paramNodeName)
                ' A name already recorded, but not as the last entry, appeared earlier in the
                ' reference than at its current place, so the node is moved forward.
                If iPointer <> -1 AndAlso iPointer <> analyzeList.Count - 1 Then
                    'next node is on reference list already
                    moveNodeBehind = CType(behindrefernceList(iPointer), XmlNode)
                    Log.Debug.Assert(Not Object.ReferenceEquals(moveNodeBehind, analyzeNode), "No information provided", "")
                    'Reorder Parameters by moving. (to the list of behindrefernceList(iPointer))
                    iAnalyzedNode.InsertAfter(analyzeNode, moveNodeBehind)
                    ' Correcting the reorderlist with the repositioned node
                    iCounter2 = iPointer
                    ' Entries that pointed at the old anchor now point at the moved node, so later
                    ' nodes line up behind it rather than in front.
                    While iCounter2 < behindrefernceList.Count AndAlso Object.ReferenceEquals(behindrefernceList(iCounter2), moveNodeBehind)
                        behindrefernceList(iCounter2) = analyzeNode
                        iCounter2 = iCounter2 + 1
                    End While
                    ' Realign child nodes
                    Call ReorderParameterChildNodes(iMDItemNode, CType(analyzeNode, XmlElement), iPSreference, CType(referenceList(iPointer), XmlElement))
                Else
                    ' Get current node in reference list
                    currReferenceListIdx = -1
                    ' Advances the reference cursor to the param with this name, recording each
                    ' skipped reference param with the current anchor: the last entry's anchor, or
                    ' Nothing when the list is empty.
                    While Not referenceNode Is Nothing
                        If referenceNode.NodeType = XmlNodeType.Element AndAlso (CType(referenceNode, XmlElement).LocalName = "param") Then
                            If CType(referenceNode, XmlElement).GetAttribute("name") = paramNodeName Then
                                Exit While
                            Else
                                ' Record order of present template PS 
                                iPointer = behindrefernceList.Count - 1
                                If iPointer >= 0 Then
                                    behindrefernceList.Add(behindrefernceList(iPointer))
                                Else
                                    behindrefernceList.Add(Nothing)
                                End If
                                analyzeList.Add(CType(referenceNode, XmlElement).GetAttribute("name"))
                                referenceList.Add(referenceNode)
                            End If
                        End If
                        referenceNode = referenceNode.NextSibling
                    End While
                    ' When no later reference param has this name, reordering of this level stops,
                    ' and the remaining params keep their order.
                    If referenceNode Is Nothing Then Exit While
                    Log.Debug.Assert(paramNodeName = CType(referenceNode, XmlElement).GetAttribute("name"), "No information provided", "")
                    ReorderParameterChildNodes(iMDItemNode, CType(analyzeNode, XmlElement), iPSreference, CType(referenceNode, XmlElement))
                    'Note the positon in the Analayze and behind-reference list
                    iPointer = analyzeList.IndexOf(paramNodeName)
                    If iPointer > -1 Then
                        behindrefernceList(iPointer) = analyzeNode
                    Else
                        iCounter2 = behindrefernceList.Count - 1
                        If iCounter2 > 0 Then
                            If Not analyzeNode Is Nothing Then
                                behindrefernceList.Add(analyzeNode)
                            Else
                                behindrefernceList.Add(behindrefernceList(iCounter2))
                            End If
                        Else
                            behindrefernceList.Add(analyzeNode)
                        End If
                        analyzeList.Add(CType(referenceNode, XmlElement).GetAttribute("name"))
                        referenceList.Add(referenceNode)
                    End If
                End If
            End If
            analyzeNode = nextNode
        End While
    End Function

End Class
