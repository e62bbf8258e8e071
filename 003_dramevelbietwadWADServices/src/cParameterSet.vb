''' <exclude/>
Imports System.Diagnostics
Imports System.Xml
Imports dramevel.bi.et.wad.wadconst

Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.common.appl

''' <summary>
''' Object once instantiated is used for all item parameters of one item.
''' </summary>
''' <remarks></remarks>
Public Class WADcParameterSet
    Inherits WADcParameterInstanceOrSet

    ''' <summary>
    ''' The library-item or home-item element this set was built for. getParameterSet assigns it,
    ''' and it also becomes the root instance's Node.
    ''' </summary>
    Private pMItemNode As XmlElement
    ''' <summary>
    ''' Root of the metadata parameter tree chosen in getParameterSet. Its TypeName is what the type
    ''' attribute of the previous and current item nodes is asserted against.
    ''' </summary>
    Private pMDroot As WADcMDParam
    ''' <summary>
    ''' Root of the instance tree. After ConstructTree it mirrors pMDroot one to one; the two
    ''' Complete passes then add extra collection children and XML node pointers.
    ''' </summary>
    Private pPIRoot As WADcParameterInstance

    ''' <summary>
    ''' The public constructor leaves every field Nothing, and only getParameterSet fills them. A
    ''' bare instance therefore prints NULL roots and returns Nothing from
    ''' getParameterInstanceOfChildNode.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Factory method.
    ''' </summary>
    ''' <param name="iMItemNode"></param>
    ''' <param name="iPrevNode">can be nothing</param>
    ''' <param name="iWebTemplate"></param>
    ''' <returns></returns>
    ''' <remarks>Caller MUST check prev node valid...code changed...</remarks>
    Public Shared Function getParameterSet(ByVal iMItemNode As XmlElement,
      ByVal iPrevNode As XmlElement, ByRef iWebTemplate As wadconst.IWebTemplate) _
      As WADcParameterSet
        Dim lType As String = iMItemNode.GetAttribute("type")
        Dim lMDTree As WADcMDParam
        ' Metadata comes from the included template only when three things hold: the item lies
        ' within a TnT context, the web template returns a BExXMLDoc for the TnT template name,
        ' and the item is not itself a TEMPLATE_INCLUDE_ITEM, compared case-insensitively through
        ' ToUpper. Every other path builds the tree from the item type alone.
        If WADsPrepareParameterSet.WithinTnT(iMItemNode) Then
            Dim lTemplateName As String = WADsPrepareParameterSet.TnTTemplateName(iMItemNode)
            Dim lMItemName As String = iMItemNode.GetAttribute("name")
            Dim lTemplate As [Object] = iWebTemplate.IncludeTemplateSources(lTemplateName)
            If (Not lTemplate Is Nothing) _
                        AndAlso (TypeOf lTemplate Is BExXMLDoc) _
                        AndAlso (Not lType.ToUpper.Equals("TEMPLATE_INCLUDE_ITEM")) Then
                ' Casts to XmlDocument to pass the template's document element and this item's
                ' name to the tree builder, using the GroupedFull sort order like every other
                ' branch.
                lMDTree = WADcMDParam.ConstructParameterTree(CType(lTemplate, XmlDocument).DocumentElement,
                                                             lMItemName, WADsPrepareParameterSet.EnumParameterSortOrder.GroupedFull)

                ' If the template yields no tree for this item name, the code falls back to the
                ' type-based tree, so lMDTree is set on every path.
                If lMDTree Is Nothing Then
                    lMDTree = WADcMDParam.ConstructParameterTree(lType, WADsPrepareParameterSet.EnumParameterSortOrder.GroupedFull)
                End If
            Else
                lMDTree = WADcMDParam.ConstructParameterTree(lType, WADsPrepareParameterSet.EnumParameterSortOrder.GroupedFull)
            End If
        Else
            lMDTree = WADcMDParam.ConstructParameterTree(lType, WADsPrepareParameterSet.EnumParameterSortOrder.GroupedFull)
        End If

        Dim lPS As WADcParameterSet
        lPS = New WADcParameterSet
        lPS.pMItemNode = iMItemNode
        ' ConstructTree must run before the next line, because pPIRoot is Nothing until it creates
        ' the root instance.
        lPS.ConstructTree(lMDTree)
        ' Binds the root instance to the item element. The previous node is applied next and the
        ' item's own parameters last. Previous settings land in fPrevNode, while the current
        ' document's elements end up in Node. A Nothing previous node is simply skipped.
        lPS.pPIRoot.Node = lPS.MItemNode

        'adding prev<libitem> info to the tree
        lPS.CompletePrevMItemInstanceTree(iPrevNode)

        'adding inmediate param info to the tree
        lPS.CompleteMItemInstanceTree(iMItemNode)

        Return lPS
    End Function


    ''' <summary>
    ''' Builds an XML-like debug string of both roots; a missing root prints a NULL element followed
    ''' by a line break. It is not marked Overrides, so a call through an Object reference does not
    ''' reach it.
    ''' </summary>
    Public Function ToString() As String
        Dim llret As String = "<" & Me.GetType.Name & ">"
        If Not Me.pMDroot Is Nothing Then
            llret &= "<mem_pMDRoot>" & Me.pMDroot.ToString & "</mem_pMDRoot>"
        Else
            llret &= "<pMDRoot>NULL</pMDRoot>" & vbCrLf
        End If
        If Not Me.pPIRoot Is Nothing Then
            llret &= "<pPIRoot>" & Me.pPIRoot.ToString & "</pPIRoot>"
        Else
            llret &= "<pPIRoot>NULL</pPIRoot>" & vbCrLf
        End If
        llret &= "</" & Me.GetType.Name & ">"

        Return llret
    End Function

    ''' <summary>
    ''' Returns the refered <libitem> node, could be a <bihomeitem>
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MItemNode() As XmlElement
        Get
            Return pMItemNode
        End Get
    End Property

    ''' <summary>
    ''' Returns the root PI.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ParameterRoot() As WADcParameterInstance
        Get
            Return pPIRoot
        End Get
    End Property

    ''' <summary>
    ''' Finds the instance whose Node is the given element, comparing by reference identity. It
    ''' checks the root first and otherwise delegates the search to the root instance. It returns
    ''' Nothing while the set has no instance tree.
    ''' </summary>
    Public Function getParameterInstanceOfChildNode(ByVal iNode As XmlElement) As WADcParameterInstance
        Dim location As WADcParameterInstance
        If (ParameterRoot Is Nothing) Then
            location = Nothing
        ElseIf ParameterRoot.Node Is iNode Then
            location = ParameterRoot
        Else
            location = ParameterRoot.getParameterInstanceOfChildNode(iNode)
        End If

        Return location
    End Function

    ''' <summary>
    ''' Easier reading.
    ''' </summary>
    ''' <param name="lMDTree"></param>
    ''' <remarks></remarks>
    Private Sub ConstructTree(ByVal lMDTree As WADcMDParam)
        ' Keeps the metadata root and creates the root instance with no parent. The recursive walk
        ' then hangs one instance under it for each metadata child.
        Me.pMDroot = lMDTree
        Me.pPIRoot = WADcParameterInstance.create(lMDTree, Nothing)

        Me.ConstructMDSubTree(lMDTree, Me.pPIRoot)
    End Sub

    ''' <summary>
    ''' Depth-first copy of the metadata tree. Each metadata child gets one instance created with
    ''' its parent, is added to the parent's ChildParams in metadata order, and is then expanded
    ''' itself. A Nothing tree or Nothing ChildParameters ends the recursion.
    ''' </summary>
    Private Sub ConstructMDSubTree(ByVal lMDTree As WADcMDParam, ByVal iParentNode As WADcParameterInstance)
        If (Not lMDTree Is Nothing) AndAlso (Not lMDTree.ChildParameters Is Nothing) Then
            Dim lMDChildTree As WADcMDParam
            For Each lMDChildTree In lMDTree.ChildParameters
                Dim lChildNodeInstance As WADcParameterInstance
                lChildNodeInstance = WADcParameterInstance.create(lMDChildTree, iParentNode)
                iParentNode.ChildParams.Add(lChildNodeInstance)
                Me.ConstructMDSubTree(lMDChildTree, lChildNodeInstance)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Process Instance parameter settings - from prev node.
    ''' </summary>
    ''' <param name="iPrevNode"></param>
    ''' <remarks></remarks>
    Private Sub CompletePrevMItemInstanceTree(ByVal iPrevNode As XmlElement)
        ' Settings from the previous node are optional. The asserts only check that it is an item
        ' node of the same type as the metadata root.
        If Not iPrevNode Is Nothing Then
            Log.Debug.Assert(WADsBIXDoc.isMItemNode(iPrevNode, False), "No information provided", "")
            Log.Debug.Assert(iPrevNode.GetAttribute("type") = Me.pMDroot.TypeName, "No information provided", "")

            Dim lMItemType As String = iPrevNode.GetAttribute("type")
            Dim lPreviousNode As XmlNode
            Dim lParameterInstanceRunnerNode As XmlElement
            For Each lPreviousNode In iPrevNode.ChildNodes
                If WADsBIXDoc.isParamNode(lPreviousNode) Then
                    lParameterInstanceRunnerNode = CType(lPreviousNode, XmlElement)
                    ' Top-level parameters are looked up by name under the item type with index 1.
                    ' Names no longer in the metadata are written to the admin trace and skipped
                    ' rather than failing.
                    Dim lPreviousParamI As WADcParameterInstance = Me.pPIRoot.FindParameter(lParameterInstanceRunnerNode.GetAttribute("name"), lMItemType, 1)
                    If lPreviousParamI Is Nothing Then
                        BExTrace.WriteLineADMIN("Parameter : ", lParameterInstanceRunnerNode.GetAttribute("name") & " in Libitem/Defaults is no longer part of the metadata")
                    Else
                        Log.Debug.Assert(Not lPreviousParamI Is Nothing, "No information provided", "")
                        ' Records the element the parameter's earlier setting came from, then
                        ' recurses so nested and collection children are linked the same way.
                        lPreviousParamI.fPrevNode = lParameterInstanceRunnerNode
                        completePrevMItemInstanceSubTree(lParameterInstanceRunnerNode, lPreviousParamI)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the index under which a collection child is stored: its own index attribute when
    ''' usable, otherwise the lowest free slot from 1 to 50, or -2 when neither works. iUsed is
    ''' ByRef, so the caller's hash is built on the first call and then shared.
    ''' </summary>
    Private Shared Function getSafeIndex(ByVal iEL As XmlElement, ByRef iUsed As Hashtable, ByVal iZeroAllowed As Boolean) As Integer
        Dim llret As Integer
        Dim lDuplicate As Boolean = False
        If iUsed Is Nothing Then iUsed = getUsedIndexesHash(iEL)

        ' A missing or unparsable attribute counts as -1. A 0 also counts as -1 unless zero is
        ' allowed, which the previous-node pass permits and the current-node pass does not.
        Dim lIndex As Integer = BExXMLShared.ParseAttrIntVal(iEL, "index", -1)
        If (lIndex = 0) AndAlso (Not iZeroAllowed) Then lIndex = -1
        ' An explicit index already carried by an earlier param sibling is treated as absent, so
        ' the later duplicate gets a free slot. Example: two siblings both indexed 2 give used
        ' {2}; the first keeps 2 and the second gets 1.
        If lIndex >= 0 Then
            Dim lSiblingIter As XmlNode = iEL.PreviousSibling
            Do Until lSiblingIter Is Nothing
                If WADsBIXDoc.isParamNode(lSiblingIter) _
                    AndAlso (CType(lSiblingIter, XmlElement).HasAttribute("index")) _
                    AndAlso (BExXMLShared.ParseAttrIntVal(lSiblingIter, "index", -1) = lIndex) Then
                    lDuplicate = True
                    Exit Do
                End If

                lSiblingIter = lSiblingIter.PreviousSibling
            Loop
        End If

        If lDuplicate Then
            lIndex = -1
        End If

        If lIndex >= 0 Then
            ' Explicit indexes above 50 yield -2, the same signal as running out of free slots.
            If lIndex > 50 Then
                llret = -2
            Else
                llret = lIndex
            End If
        Else
            Dim i As Integer
            ' Takes the first number from 1 to 50 not yet used and records it, so later siblings
            ' without an index get distinct slots. Example: with siblings indexed 1 and 3, two
            ' siblings without an index receive 2 and then 4.
            For i = 1 To 50
                If Not iUsed.ContainsKey(i) Then
                    iUsed.Add(i, i)
                    llret = i
                    Exit For
                End If
            Next

            ' llret stays 0 only when all 50 slots are taken, because this branch never assigns 0.
            If llret = 0 Then
                llret = -2
            End If
        End If
        Return llret
    End Function

    ''' <summary>
    '''  collect the index values used/taken
    ''' </summary>
    ''' <param name="iEL"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Private Shared Function getUsedIndexesHash(ByVal iEL As XmlNode) As Hashtable
        ' Collects the positive explicit indexes of all param siblings, including iEL and those
        ' after it, so generated slots never clash with an index written later in the document.
        ' Each value is stored once, and zero or unparsable values are left out. iEL must have a
        ' parent node.
        Dim llRet As New Hashtable

        Dim lSibling As XmlNode
        For Each lSibling In iEL.ParentNode.ChildNodes
            If (WADsBIXDoc.isParamNode(lSibling)) AndAlso (CType(lSibling, XmlElement).HasAttribute("index")) Then
                Dim lIndex As Integer = BExXMLShared.ParseAttrIntVal(lSibling, "index", -1)
                If (lIndex > 0) AndAlso Not llRet.ContainsKey(lIndex) Then
                    llRet.Add(lIndex, lIndex)
                End If
            End If
        Next

        Return llRet
    End Function

    ''' <summary>
    ''' Process Instance parameter settings - from prev node.
    ''' </summary>
    ''' <param name="iPrevNode"></param>
    ''' <param name="iParentNode"></param>
    ''' <remarks></remarks>
    Friend Shared Sub completePrevMItemInstanceSubTree(ByRef iPrevNode As XmlElement, ByRef iParentNode As WADcParameterInstance)
        ' Shared, so it can be called from outside this set, and it reads only its arguments. The
        ' parent's name attribute is passed as the context for child lookups.
        Dim lParentNodeName As String = iPrevNode.GetAttribute("name")

        ' Collection children are not bound to fixed metadata instances. Each one gets an index
        ' from getSafeIndex and an instance created at that index if none exists. A collection
        ' already flagged huge is skipped entirely.
        If iParentNode.MDParam.isCollection Then 'also treat PS a special(ized) cases
            If Not iParentNode.IsHugeCollection Then
                Dim lPreviousNode As XmlNode
                Dim lPreviousSibling As XmlElement
                ' Declared once per call and starting as Nothing. The first getSafeIndex call
                ' builds the used-index hash, and the remaining siblings reuse it.
                Dim lUsed As Hashtable
                Dim lIndex As Integer

                For Each lPreviousNode In iPrevNode.ChildNodes
                    If WADsBIXDoc.isParamNode(lPreviousNode) Then
                        lPreviousSibling = CType(lPreviousNode, XmlElement)

                        lIndex = getSafeIndex(lPreviousSibling, lUsed, True)

                        ' -2 flags the parent as a huge collection and stops processing its
                        ' remaining children. Children linked before this point keep their
                        ' fPrevNode.
                        If lIndex = -2 Then
                            iParentNode.fHugeCollection = True
                            Exit For
                        Else
                            Dim lPreviousParamI As WADcParameterInstance
                            lPreviousParamI = iParentNode.FindParameterChildCreating(lPreviousSibling.GetAttribute("name"), lParentNodeName, lIndex)
                            Log.Debug.Assert(Not lPreviousParamI Is Nothing, "No information provided", "")
                            lPreviousParamI.fPrevNode = lPreviousSibling
                            completePrevMItemInstanceSubTree(lPreviousSibling, lPreviousParamI)
                        End If
                    End If
                Next
            End If
        Else
            ' Non-collection children are looked up by name with index 1. The assert, which embeds
            ' the whole owner document, runs only with verbose tracing. The admin trace entry for
            ' an unknown node is written in every case.
            Dim lPreviousNode As XmlNode
            Dim lPreviousSibling As XmlElement
            For Each lPreviousNode In iPrevNode.ChildNodes
                If WADsBIXDoc.isParamNode(lPreviousNode) Then
                    lPreviousSibling = CType(lPreviousNode, XmlElement)

                    Dim lPreviousParamI As WADcParameterInstance = iParentNode.FindParameter(lPreviousSibling.GetAttribute("name"), lParentNodeName, 1)
                    If BExTrace.TrcApp.TraceVerbose Then 'performance tuning 1
                        Log.Debug.Assert(Not lPreviousParamI Is Nothing, "Illegal Previous Node : " _
                             & lPreviousSibling.OuterXml _
                             & "Node is not a (known) parameter node, check metadata or document " _
                             & lPreviousSibling.OwnerDocument.OuterXml, "")
                    End If
                    If (lPreviousParamI Is Nothing) Then
                        BExTrace.WriteLineADMIN("WRONG DATA/METADATA", "Illegal Previous Node : " _
                             & lPreviousSibling.OuterXml _
                             & "Node is not a (known) parameter node, check metadata or document " _
                             & lPreviousSibling.OwnerDocument.OuterXml)
                    Else
                        lPreviousParamI.fPrevNode = lPreviousSibling
                        completePrevMItemInstanceSubTree(lPreviousSibling, lPreviousParamI)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Process Instance parameter settings - from doc settings.
    ''' Set pointers to xmlnodes.
    ''' </summary>
    ''' <param name="iMItemNode"></param>
    ''' <remarks></remarks>
    Private Sub CompleteMItemInstanceTree(ByVal iMItemNode As XmlElement)
        ' Performs the same walk as the previous-node pass, but binds Node instead of fPrevNode.
        If Not iMItemNode Is Nothing Then
            Log.Debug.Assert(WADsBIXDoc.isMItemNode(iMItemNode, True), "No information provided", "")
            Dim lMItemType As String = iMItemNode.GetAttribute("type")
            Log.Debug.Assert(lMItemType = Me.pMDroot.TypeName, "No information provided", "")

            Dim lChildNode As XmlNode
            Dim lParameterNode As XmlElement
            For Each lChildNode In iMItemNode.ChildNodes
                If WADsBIXDoc.isParamNode(lChildNode) Then
                    lParameterNode = CType(lChildNode, XmlElement)

                    Dim iParameterInstance As wad.WADServices.WADcParameterInstance = Me.pPIRoot.FindParameter(lParameterNode.GetAttribute("name"), lMItemType, 1)
                    If iParameterInstance Is Nothing Then
                        BExTrace.WriteLineADMIN("Parameter : ", lParameterNode.GetAttribute("name") & " is not/no longer part of the metadata of tag " & iMItemNode.OuterXml)
                    Else
                        Log.Debug.Assert(Not iParameterInstance Is Nothing, "No information provided", "")

                        ' A placeholder value of ?? on a mandatory parameter is overwritten in the
                        ' XML document itself with the instance's current Value, before Node is
                        ' bound.
                        If lParameterNode.GetAttribute("value").Equals("??") _
                                AndAlso iParameterInstance.MDParam.MANDATORY Then
                            lParameterNode.SetAttribute("value", iParameterInstance.Value)
                        End If

                        iParameterInstance.Node = lParameterNode
                        Me.CompleteMItemInstanceSubTree(lParameterNode, iParameterInstance)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Process Instance parameter settings - from doc settings.
    ''' Set pointers to xmlnodes.
    ''' </summary>
    ''' <param name="iNode">doc xmlnode</param>
    ''' <param name="iParentNode">parent pi</param>
    ''' <remarks></remarks>
    Private Sub CompleteMItemInstanceSubTree(ByVal iNode As XmlElement, ByVal iParentNode As WADcParameterInstance)
        ' Mirrors completePrevMItemInstanceSubTree, but it is an instance method and binds Node.
        Dim lParentNodeName As String = iNode.GetAttribute("name")

        If iParentNode.MDParam.isCollection Then 'also treat PS a special(ized) cases
            If Not iParentNode.IsHugeCollection Then
                Dim lChildNode As XmlNode
                Dim lParameterNode As XmlElement
                For Each lChildNode In iNode.ChildNodes
                    If WADsBIXDoc.isParamNode(lChildNode) Then
                        lParameterNode = CType(lChildNode, XmlElement)

                        Dim lIndex As Integer
                        ' Declared inside the loop without an initializer, so VB keeps its value
                        ' across iterations. The hash is built on the first param child and reused
                        ' for the others.
                        Dim lUsed As Hashtable
                        ' Zero is not allowed here, so a child with index 0 gets the first free
                        ' slot, whereas the previous-node pass would keep it at 0.
                        lIndex = getSafeIndex(lParameterNode, lUsed, False)

                        ' Uses the same huge-collection cutoff as the previous-node pass, so
                        ' children from this point on are not bound.
                        If lIndex = -2 Then
                            iParentNode.fHugeCollection = True
                            Exit For
                        Else
                            Dim iParameterInstance As wad.WADServices.WADcParameterInstance
                            iParameterInstance = iParentNode.FindParameterChildCreating(lParameterNode.GetAttribute("name"), lParentNodeName, lIndex)
                            Log.Debug.Assert(Not iParameterInstance Is Nothing, "No information provided", "")

                            iParameterInstance.Node = lParameterNode
                            Me.CompleteMItemInstanceSubTree(lParameterNode, iParameterInstance)
                        End If
                    End If
                Next
            End If
        Else
            Dim lChildNode As XmlNode
            Dim lParameterNode As XmlElement
            For Each lChildNode In iNode.ChildNodes
                If WADsBIXDoc.isParamNode(lChildNode) Then
                    lParameterNode = CType(lChildNode, XmlElement)

                    ' Unknown names are written to the admin trace and skipped; the assert runs
                    ' only with verbose tracing.
                    Dim iParameterInstance As wad.WADServices.WADcParameterInstance = iParentNode.FindParameter(lParameterNode.GetAttribute("name"), lParentNodeName, 1)
                    If BExTrace.TrcApp.TraceVerbose Then 'performance tuning
                        Log.Debug.Assert(Not iParameterInstance Is Nothing, " Undefined Parameter" & lParameterNode.GetAttribute("name"), "")
                    End If
                    If Not iParameterInstance Is Nothing Then
                        iParameterInstance.Node = lParameterNode
                        Me.CompleteMItemInstanceSubTree(lParameterNode, iParameterInstance)
                    Else
                        BExTrace.WriteLineADMIN("Unknown parameter ", lParameterNode.GetAttribute("name"), " at ", lParameterNode.OuterXml)
                    End If
                End If
            Next
        End If
    End Sub

End Class

''' <summary>
''' Class "knows" about all MItem commands
''' </summary>
''' <remarks></remarks>
Public Class WADcCommand

    ''' <summary>
    ''' encapsulates the structure of MItem commands
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum EnumSetMItemCommandType
        Unknown
        SetItem
        SetDP
    End Enum

    ''' <summary>
    ''' Command type values grouped by target. GetSetMItemType and the Is checks compare the type
    ''' attribute against them exactly and case-sensitively.
    ''' </summary>
    Private Shared sSetItemParameterCommands() As String = New String() {"SET_ITEM_PARAMETERS", "RESET_ITEM"}
    Private Shared sSetDPParameterCommands() As String = New String() {"SET_DATA_PROVIDER_PARAMETERS", "RESET_DATA_PROVIDER"}

    ''' <summary>
    ''' Classifies a command element by its type attribute. Item commands are checked before
    ''' data-provider ones, and Nothing or any other type gives Unknown.
    ''' </summary>
    Public Shared Function GetSetMItemType(ByVal ivalue As XmlElement) As EnumSetMItemCommandType
        If IsSetItemParameterCommand(ivalue) Then
            Return EnumSetMItemCommandType.SetItem
        ElseIf IsSetDPParameterCommand(ivalue) Then
            Return EnumSetMItemCommandType.SetDP
        End If
        Return EnumSetMItemCommandType.Unknown
    End Function

    Public Shared Function IsSetItemParameterCommand(ByVal iValue As XmlElement) As Boolean
        If iValue Is Nothing Then
            Return False
        End If

        If (Array.IndexOf(sSetItemParameterCommands, iValue.GetAttribute("type")) > -1) Then
            Return True
        End If

        Return False
    End Function

    Public Shared Function IsSetDPParameterCommand(ByVal iValue As XmlElement) As Boolean
        If iValue Is Nothing Then
            Return False
        End If

        If (Array.IndexOf(sSetDPParameterCommands, iValue.GetAttribute("type")) > -1) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' True for exactly the four type values of the two arrays above, written out here as direct
    ''' comparisons.
    ''' </summary>
    Public Shared Function IsSetMItemParameterCommand(ByVal iValue As XmlElement) As Boolean
        If iValue Is Nothing Then
            Return False
        End If

        If (iValue.GetAttribute("type") = "SET_ITEM_PARAMETERS" _
            OrElse iValue.GetAttribute("type") = "SET_DATA_PROVIDER_PARAMETERS" _
            OrElse iValue.GetAttribute("type") = "RESET_ITEM" _
            OrElse iValue.GetAttribute("type") = "RESET_DATA_PROVIDER") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Gives the same result as IsSetItemParameterCommand, with the two values compared directly.
    ''' </summary>
    Public Shared Function IsSetMItemOnlyParameterCommand(ByVal iValue As XmlElement) As Boolean
        If iValue Is Nothing Then
            Return False
        End If

        If (iValue.GetAttribute("type") = "SET_ITEM_PARAMETERS" _
            OrElse iValue.GetAttribute("type") = "RESET_ITEM") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the bi-namespaced parameter child matching the command kind, or Nothing when that
    ''' child is absent. For a non-parameter command the code reaches only the assert and Fail
    ''' calls, and if Fail returns, Nothing is returned.
    ''' </summary>
    Public Shared Function getMItemParameterNode(ByVal iValue As XmlElement) As XmlElement
        Log.Trace.Assert(WADcCommand.IsSetMItemParameterCommand(iValue), "No information provided")
        Dim llret As XmlElement
        Select Case True
            Case WADcCommand.IsSetDPParameterCommand(iValue)
                llret = CType(iValue.SelectSingleNode("./bi:cmd_data_provider_parameters", wad.wadconst.BINamespaceManager.xmlnsmgr), XmlElement)
            Case WADcCommand.IsSetItemParameterCommand(iValue)
                llret = CType(iValue.SelectSingleNode("./bi:cmd_item_parameters", wad.wadconst.BINamespaceManager.xmlnsmgr), XmlElement)
            Case Else
                Log.Trace.Fail("No expected", "")
        End Select

        Return llret
    End Function

    ''' <summary>
    ''' Requires the parameter child to exist already. The attribute is written only when its
    ''' current value differs.
    ''' </summary>
    Public Shared Function AlignMItemParameterNode(ByVal iMItemNode As XmlElement, ByVal iParameterName As String, ByVal iParameterValue As String) As XmlElement
        Dim llret As XmlElement
        Dim lMItemCommandNode As XmlElement = wad.WADServices.WADcCommand.getMItemParameterNode(iMItemNode)
        Log.Debug.Assert(Not lMItemCommandNode Is Nothing, "No information provided", "")
        If (lMItemCommandNode.GetAttribute(iParameterName) <> iParameterValue) Then
            lMItemCommandNode.SetAttribute(iParameterName, iParameterValue)
        End If
        llret = lMItemCommandNode

        Return llret
    End Function

    ''' <summary>
    ''' Shorthand that aligns the type attribute of the parameter child.
    ''' </summary>
    Public Shared Function AlignMItemParameterNodeCreating(ByVal iMItemNode As XmlElement, ByVal iTypeValue As String) As XmlElement
        Return AlignMItemParameterNodeCreating(iMItemNode, "type", iTypeValue)
    End Function

    ''' <summary>
    ''' Reuses AlignMItemParameterNode when the child exists. Otherwise it creates
    ''' cmd_data_provider_parameters or cmd_item_parameters with the bi prefix and namespace, sets
    ''' the single attribute, and appends the element as the last child. The data-provider check
    ''' comes first here, the reverse of GetSetMItemType, but the two type sets do not overlap.
    ''' </summary>
    Public Shared Function AlignMItemParameterNodeCreating(ByVal iMItemNode As XmlElement, ByVal iParameterName As String, ByVal iParameterValue As String) As XmlElement
        Dim llret As XmlElement
        Dim lMItemCommandNode As XmlElement = wad.WADServices.WADcCommand.getMItemParameterNode(iMItemNode)
        If Not lMItemCommandNode Is Nothing Then
            llret = wad.WADServices.WADcCommand.AlignMItemParameterNode(iMItemNode, iParameterName, iParameterValue)
        Else
            Select Case True
                Case WADcCommand.IsSetDPParameterCommand(iMItemNode)
                    lMItemCommandNode = iMItemNode.OwnerDocument.CreateElement("bi", "cmd_data_provider_parameters", wad.wadconst.BINamespaceManager.xmlns_bi)
                    lMItemCommandNode.SetAttribute(iParameterName, iParameterValue)
                    iMItemNode.AppendChild(lMItemCommandNode)
                Case WADcCommand.IsSetItemParameterCommand(iMItemNode)
                    lMItemCommandNode = iMItemNode.OwnerDocument.CreateElement("bi", "cmd_item_parameters", wad.wadconst.BINamespaceManager.xmlns_bi)
                    lMItemCommandNode.SetAttribute(iParameterName, iParameterValue)
                    iMItemNode.AppendChild(lMItemCommandNode)
                Case Else
                    Log.Trace.Fail("Strange command!", "")
            End Select
            llret = lMItemCommandNode
        End If

        Return llret
    End Function

End Class
