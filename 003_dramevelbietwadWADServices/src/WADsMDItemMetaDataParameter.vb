' Caches XML metadata trees for item types and parameters, building each on first request by
' running an XSLT rule over the shared metadata document. Each result is stored both in a
' hashtable and under a keyed wrapper element inside one of two shared XmlDocuments. Item trees
' are keyed by type name plus sort order, and parameter trees by parameter name plus current
' choice value. Callers that need to add their own values get a deep copy, which
' ComplementParameterFromTemplate fills from a reference element. The shared constructor creates
' both documents and the caches, then starts a one-second timer whose handler launches a
' background thread, while the nested MDItem class wraps one item type's metadata entry and caches
' one instance per type name.
Imports System.Collections.Generic
Imports System.Threading
Imports System.Xml
Imports System.Collections
Imports System.Timers
Imports System.Xml.XPath
Imports System.Drawing

Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.wad.wadconst
Imports dramevel.bi.et.wad

Public Class WADsMDItemMetaDataParameter
    ''' <summary>
    ''' Maps keys of the form type:SortOrder, as made by MakeKey, to the item element imported into
    ''' sXDOCItemMetadataTrees; BuildHash replaces it with a synchronized wrapper.
    ''' </summary>
    Private Shared sHSHMDItemMetaDataTrees As Hashtable

    ''' <summary>
    ''' Holds every built item tree, each under its own bi:mditemtree wrapper carrying the key, so
    ''' all cached item elements share this owner document.
    ''' </summary>
    Private Shared WithEvents sXDOCItemMetadataTrees As XmlDocument

    ''' <summary>
    ''' Maps keys of the form name:choice, as made by MakeParameterKey, to parameter trees held
    ''' inside sXDOCParameterMetadataTrees.
    ''' </summary>
    Private Shared sHSHMDParameterMetaDataTrees As Hashtable

    Private Shared WithEvents sXDOCParameterMetadataTrees As XmlDocument

    ''' <summary>
    ''' Set to True while a tree is being built and back to False afterwards; the shown code only
    ''' writes it.
    ''' </summary>
    Private Shared smBuildDocument As Boolean = True
    ''' <summary>
    ''' Set only by Init; the shown code does not read it.
    ''' </summary>
    Private Shared sOnce As Boolean = False



    ''' <summary>
    ''' Touching any shared member runs the shared constructor first, so calling Init is enough to
    ''' create the documents, caches and timer.
    ''' </summary>
    Public Shared Sub Init()
        sOnce = True
    End Sub

    ''' <summary>
    ''' Runs once, before the first use of any shared member of this class.
    ''' </summary>
    Shared Sub New()
        InitMe()
    End Sub

    Private Shared Sub InitMe()
        ' The root element only declares the bi namespace for the wrapper elements that are added
        ' to it later.
        sXDOCItemMetadataTrees = New BExXMLDoc
        sXDOCItemMetadataTrees.LoadXml(
            "<bi:itemsamplemetadatatrees xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp' />")

        sXDOCParameterMetadataTrees = New BExXMLDoc
        sXDOCParameterMetadataTrees.LoadXml(
            "<bi:parametersamplemetadatatrees xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp' />")

        smBuildDocument = False
        ' BuildHash must run after the documents exist, because it creates the caches that every
        ' lookup reads and starts the timer.
        BuildHash()
    End Sub

    ''' <summary>
    ''' Created in BuildHash and discarded by its own Elapsed handler, so it fires only once.
    ''' </summary>
    Private Shared WithEvents mTimer As System.Timers.Timer

    Private Shared Sub BuildHash()
        ' The synchronized wrappers serialize each single read or write on these caches across
        ' threads.
        sHSHMDItemMetaDataTrees = Hashtable.Synchronized(New Hashtable)
        sHSHMDParameterMetaDataTrees = Hashtable.Synchronized(New Hashtable)
        ' The interval is 1000 milliseconds, and the handler stops and drops the timer on its
        ' first tick.
        mTimer = New System.Timers.Timer(1000)
        mTimer.Start()
    End Sub

    Private Shared Sub mTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) _
        Handles mTimer.Elapsed
        mTimer.Stop()
        mTimer = Nothing
        ' Elapsed runs on a thread-pool thread; unless that thread is named Main, it is flagged as
        ' background so it cannot keep the process alive.
        If Thread.CurrentThread.Name <> "Main" Then
            Thread.CurrentThread.IsBackground = True
        End If

        ' The work moves to a dedicated, named background thread kept in smTr, so it neither holds
        ' the pool thread nor blocks process exit.
        smTr = New Thread(New ThreadStart(AddressOf PrecalcItems))
        smTr.IsBackground = True
        smTr.Name = "MDItemPrep"
        smTr.Priority = ThreadPriority.Normal
        smTr.Start()
    End Sub

    Private Shared smTr As Thread

    Private Shared Sub PrecalcItems()
        Dim lMostViewPars As Array = New String() {"ANALYSIS_ITEM"}
    End Sub

    Private Shared sLock As New Object
    ''' <summary>
    ''' Caches one transformed all-items document per sort order name, filled by AllMDItemDoc.
    ''' </summary>
    Private Shared sAllMDItemDoc As New Hashtable()
    ''' <summary>
    ''' Caches one MDItem per type name, filled by MDItem.GetItem.
    ''' </summary>
    Private Shared smMDItems As New Hashtable()

    Public Shared Function GetMDItem(ByVal iTypeName As String) As MDItem
        ' MDItem.GetItem creates and caches an entry even for a type name with no metadata.
        Return MDItem.GetItem(iTypeName)
    End Function

    Public Shared Function GetMDItem(ByVal iel As XmlElement) As MDItem
        ' An element without a type attribute gives Nothing instead of a lookup with an empty
        ' name.
        If iel Is Nothing OrElse Not iel.HasAttribute("type") Then
            Return Nothing
        Else
            Return GetMDItem(iel.GetAttribute("type"))
        End If
    End Function

    Public Shared Function GetMDItemDefaultTree(ByVal iTypename As String) As XmlElement
        Dim ltMDItem As MDItem = GetMDItem(iTypename)
        If ltMDItem Is Nothing Then Return Nothing
        ' See MDItem.getDefaultTree: the tree is parsed from the item's DEF data whenever that
        ' data is available.
        Return ltMDItem.getDefaultTree
    End Function

    Public Shared Function GetMDItemTree(ByVal iNode As XmlElement, _
                                         ByVal iSortOrder As _
                                             WADsPrepareParameterSet.EnumParameterSortOrder) As XmlElement
        Dim lMDItemname As String

        ' GetAttribute gives an empty string when type is missing; the assertion reports that case
        ' with the element's XML, but the lookup still runs with the empty name.
        lMDItemname = iNode.GetAttribute("type")
        Log.Trace.Assert(lMDItemname <> String.Empty, " Type Empty ! " & iNode.OuterXml)
        Return GetMDItemTree(lMDItemname, iSortOrder)
    End Function

    Public Shared Function GetMDItemTreeFull(ByVal iNode As XmlElement, _
                                             ByVal iSortOrder As _
                                                 WADsPrepareParameterSet.EnumParameterSortOrder) As XmlElement
        Dim lMDItemname As String

        lMDItemname = iNode.GetAttribute("type")
        Log.Trace.Assert(lMDItemname <> String.Empty, " Type Empty ! " & iNode.OuterXml)
        Return GetMDItemTreeFull(lMDItemname, iSortOrder)
    End Function
    Private Shared Function GetMDItemTreeFull(ByVal iMDItemName As String, _
                                          ByVal iSortOrder As _
                                              WADsPrepareParameterSet.EnumParameterSortOrder) As XmlElement
        Dim lResult As XmlElement
        Dim key As String

        ' Uses the same cache lookup as GetMDItemTree: a hit returns the shared cached element,
        ' and a miss builds and caches it through MakeMDITem.
        key = MakeKey(iMDItemName, iSortOrder)
        If sHSHMDItemMetaDataTrees.ContainsKey(key) Then
            lResult = sHSHMDItemMetaDataTrees(key)
        Else
            lResult = MakeMDITem(iMDItemName, iSortOrder)
        End If
        Return lResult
    End Function


    Public Shared Function GetItemTreeCompleted(ByVal iMDItemName As String, _
                                              ByVal iSortOrder As _
                                                  WADsPrepareParameterSet.EnumParameterSortOrder, _
                                                  ByVal iPrevailParametersXmlElement As XmlElement) As XmlElement

        ' A copy of the cached tree is complemented, so the added parameters and values stay
        ' out of the cache and out of the results of later callers with the same item and sort
        ' order.
        GetItemTreeCompleted = CType(GetMDItemTree(iMDItemName, iSortOrder).CloneNode(True), XmlElement)
        ' The copy is filled from the leaf param, item, dataprovider and command elements of the
        ' prevailing parameters.
        ComplementParameterFromTemplate(GetItemTreeCompleted, iPrevailParametersXmlElement)
    End Function
    Private Shared Sub ComplementParameterFromTemplate(ByRef iToComplement As XmlElement, _
                                                       ByRef iReference As XmlElement)

        ' The roots match when both are the same element kind, for example two bi:item roots, and
        ' only then does the copy take the reference's name attribute.
        If (iToComplement.LocalName.Equals(iReference.LocalName)) Then
            iToComplement.SetAttribute("name", iReference.GetAttribute("name"))
        End If

        ' Every matching descendant of the reference, at any depth, is collected here before the
        ' non-leaf ones are removed.
        Dim lxlReferenceParam As XmlNodeList = iReference.SelectNodes( _
                                     ".//bi:param|.//bi:item|.//bi:dataprovider|.//bi:command", _
                                       BINamespaceManager.xmlnsmgr)

        'Select lowest children only
        Dim lxn As XmlNode
        Dim lxe As XmlElement
        Dim lLowestParams As New ArrayList(lxlReferenceParam.Count)

        For Each lxn In lxlReferenceParam
            If TypeOf (lxn) Is XmlElement Then
                lLowestParams.Add(lxn)
            End If
        Next

        ' The loop below walks a clone because it removes entries from lLowestParams while
        ' iterating.
        Dim lXParents As ArrayList = CType(lLowestParams.Clone, ArrayList)

        For Each lxe In lXParents
            ' A selected element that is the parent of another selected element is dropped. For
            ' example, with item > param A > param B, A is removed and B remains; A is still
            ' reached later through ComplementRecursively's walk up the parents.
            If lLowestParams.Contains(lxe.ParentNode) Then
                lLowestParams.Remove(lxe.ParentNode)

            End If
        Next

        ' Each leaf is merged on its own; an ancestor shared by several leaves is created by the
        ' first walk and only found, not duplicated, by later ones.
        For Each lxe In lLowestParams
            ComplementRecursively(iToComplement, lxe)
        Next
    End Sub

    Private Shared Function ComplementRecursively(ByRef iToComplementTree As XmlElement, _
                                                  ByVal iOneLeafReference As XmlElement) As XmlElement
        Dim lxn As XmlNode
        Dim lxe As XmlElement
        Dim lxeResult As XmlElement

        ' Name is the qualified name, such as bi:param, and is used directly as the XPath step, so
        ' its prefix must be one that BINamespaceManager.xmlnsmgr resolves.
        Dim lParamName As String = iOneLeafReference.Name
        Dim lName As String = iOneLeafReference.GetAttribute("name")
        ' A missing attribute gives an empty string, so a reference without a value writes an
        ' empty value attribute.
        Dim lValue As String = iOneLeafReference.GetAttribute("value")
        Dim lType As String = iOneLeafReference.GetAttribute("type")

        Dim lxp As String

        ' An element with a type is matched on both type and name; otherwise it is matched on name
        ' alone. For example, a leaf bi:param named WIDTH without a type gives
        ' descendant-or-self::bi:param[@name='WIDTH'].
        If lType IsNot Nothing AndAlso Not lType.Equals(String.Empty) Then
            lxp = "descendant-or-self::" & lParamName & "[@type='" _
                           & lType & "' and @name='" _
                           & lName & "']"
            ' The search covers the tree passed in, its root included, and not the other cached
            ' item trees in the same owner document.
            lxn = iToComplementTree.SelectSingleNode(lxp, BINamespaceManager.xmlnsmgr)
        Else
            lxp = "descendant-or-self::" & lParamName & "[@name='" _
                          & lName & "']"
            lxn = iToComplementTree.SelectSingleNode(lxp, BINamespaceManager.xmlnsmgr)
        End If

        ' On a miss, the reference's parent is first found or created by the same recursion, so
        ' the new element lands under the matching ancestor. The walk stops at the first ancestor
        ' already present, such as the root once its name was copied in
        ' ComplementParameterFromTemplate.
        If lxn Is Nothing Then
            'Not Found: Need Add: get Predecessor and Init
            Dim lxnPred As XmlNode = iOneLeafReference.ParentNode
            If lxnPred IsNot Nothing AndAlso TypeOf (lxnPred) Is XmlElement Then
                lxeResult = ComplementRecursively(iToComplementTree, CType(lxnPred, XmlElement))
            End If
            ' The new element is created in the target's owner document and always in the bi
            ' namespace, while keeping the reference's element name.
            lxe = iToComplementTree.OwnerDocument.CreateElement(lParamName, _
                                       BINamespaceManager.xmlns_bi)
            lxe.SetAttribute("name", lName)
            If lType IsNot Nothing AndAlso Not lType.Equals(String.Empty) Then
                lxe.SetAttribute("type", lType)
            End If
            lxeResult.AppendChild(lxe)
            lxn = lxe
        End If

        ' Every element reached, including each ancestor found or created during the recursion,
        ' gets its value attribute from its own reference element.
        If TypeOf (lxn) Is XmlElement Then
            lxe = CType(lxn, XmlElement)
            lxe.SetAttribute("value", lValue)
            Return lxe
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' A cache hit returns the shared element that lives in sXDOCItemMetadataTrees itself, so any
    ''' change a caller makes is seen by every later caller; GetItemTreeCompleted clones it for that
    ''' reason.
    ''' </summary>
    Public Shared Function GetMDItemTree(ByVal iMDItemName As String, _
                                         ByVal iSortOrder As _
                                             WADsPrepareParameterSet.EnumParameterSortOrder) As XmlElement
        Dim lResult As XmlElement
        Dim key As String

        key = MakeKey(iMDItemName, iSortOrder)
        If sHSHMDItemMetaDataTrees.ContainsKey(key) Then
            lResult = sHSHMDItemMetaDataTrees(key)
        Else
            lResult = MakeMDITem(iMDItemName, iSortOrder)
        End If
        Return lResult
    End Function

    Private Shared Function MakeKey(ByVal iMDItemName As String, _
      ByVal iMode As WADsPrepareParameterSet.EnumParameterSortOrder) As String

        ' For example, ANALYSIS_ITEM with sort order Grouped gives ANALYSIS_ITEM:Grouped, since
        ' the enum's ToString yields the member name.
        Return iMDItemName & ":" & iMode.ToString
    End Function

    Private Shared Function MakeMDITem(ByVal iNode As XmlElement, _
                                       ByVal iParameterSortOrder As _
                                             WADsPrepareParameterSet.EnumParameterSortOrder) As XmlElement
        Return MakeMDITem(iNode.GetAttribute("type"), iParameterSortOrder)
    End Function

    Private Shared Function MakeMDITem(ByVal lMDItemname As String, _
                                        ByVal iParameterSortOrder As _
                                            WADsPrepareParameterSet.EnumParameterSortOrder) As XmlElement
        Dim lxeResult As XmlElement
        Dim lxeRoot As XmlElement
        Dim key As String
        Dim lLeMDItemtree As BExXMLDoc
        Dim parentnode As XmlElement
        Dim lTypename As String

        ' Full choice is requested only for the SortedFull and GroupedFull orders.
        Dim lIsFullchoice As Boolean = iParameterSortOrder = _
             WADsPrepareParameterSet.EnumParameterSortOrder.SortedFull _
                 Or iParameterSortOrder = _
             WADsPrepareParameterSet.EnumParameterSortOrder.GroupedFull

        key = MakeKey(lMDItemname, iParameterSortOrder)

        smBuildDocument = True

        ' A wrapper is added on every call, before the cache check below.
        parentnode = sXDOCItemMetadataTrees.CreateElement( _
                    "bi", "mditemtree", BINamespaceManager.xmlns_bi)

        ' InsertAfter with a Nothing reference node puts the wrapper first among the root's
        ' children, so newer trees precede older ones.
        sXDOCItemMetadataTrees.DocumentElement.InsertAfter(parentnode, Nothing)
        parentnode.SetAttribute("key", key)

        lxeRoot = sXDOCItemMetadataTrees.CreateElement("bi", "item", _
                    BINamespaceManager.xmlns_bi)

        lxeRoot.SetAttribute("type", lMDItemname)

        '* get le doc und transform it to Item Metadata
        Dim xslTransform As New BExXSLTArgumentList()
        ' MDITEMNAME selects the item type, and PARAMORDER passes the order's code from
        ' WADsPrepareParameterSet.ParameterSortOrderCode to the Metadata2MDItemTree rule.
        xslTransform.AddParam("MDITEMNAME", lMDItemname)
        xslTransform.AddParam("PARAMORDER", _
                              WADsPrepareParameterSet.ParameterSortOrderCode( _
                                    iParameterSortOrder))
        If lIsFullchoice Then
            xslTransform.AddParam("FULLCHOICE", "X")
        End If

        ' The transform runs over the shared metadata document Resources.MDXDOC.
        lLeMDItemtree = Resources.MDXDOC.TransformByRule(rules.Metadata2MDItemTree.rule, _
                                                         xslTransform)

        ' The check guards Hashtable.Add, which throws on an existing key. Importing the tree
        ' makes the cached element belong to sXDOCItemMetadataTrees, and lxeRoot is replaced by
        ' that imported element.
        If Not sHSHMDItemMetaDataTrees.ContainsKey(key) Then
            lxeRoot = CType(sXDOCItemMetadataTrees.ImportNode( _
                     CType(lLeMDItemtree, XmlDocument).DocumentElement, True), XmlElement)
            parentnode.InsertAfter(lxeRoot, Nothing)
            sHSHMDItemMetaDataTrees.Add(key, lxeRoot)
        End If

        smBuildDocument = False
        Return lxeRoot
    End Function


    ''' <summary>
    ''' Follows the same steps as MakeMDITem, but cuts the item's tree out of the sort order's
    ''' all-items document instead of running a transform per item.
    ''' </summary>
    Private Shared Function MakeExtractAllMDITem(ByVal lMDItemname As String, _
                                        ByVal iParameterSortOrder As _
                                            WADsPrepareParameterSet.EnumParameterSortOrder) As XmlElement

        Dim lxeResult As XmlElement
        Dim lxeRoot As XmlElement
        Dim key As String
        Dim parentnode As XmlElement
        Dim lTypename As String


        key = MakeKey(lMDItemname, iParameterSortOrder)

        smBuildDocument = True

        parentnode = sXDOCItemMetadataTrees.CreateElement( _
                    "bi", "mditemtree", BINamespaceManager.xmlns_bi)

        sXDOCItemMetadataTrees.DocumentElement.InsertAfter(parentnode, Nothing)
        parentnode.SetAttribute("key", key)

        lxeRoot = sXDOCItemMetadataTrees.CreateElement("bi", "item", _
                    BINamespaceManager.xmlns_bi)

        lxeRoot.SetAttribute("type", lMDItemname)

        ' Takes the first bi:item with a matching type anywhere in that document; when none
        ' matches, nothing is cached and the element created above, carrying only the type
        ' attribute, is returned.
        Dim lXEITEM As XmlElement = CType(AllMDItemDoc(iParameterSortOrder) _
             .SelectSingleNode( _
                 "//bi:item[@type='" & lMDItemname & "']", _
                 BINamespaceManager.xmlnsmgr), XmlElement)

        If lXEITEM IsNot Nothing AndAlso Not sHSHMDItemMetaDataTrees.ContainsKey(key) Then

            lxeRoot = CType(sXDOCItemMetadataTrees.ImportNode( _
                           lXEITEM, _
                     True), XmlElement)
            parentnode.InsertAfter(lxeRoot, Nothing)
            sHSHMDItemMetaDataTrees.Add(key, lxeRoot)
        End If

        smBuildDocument = False
        Return lxeRoot
    End Function

    Private Shared Function AllMDItemDoc( _
              ByVal iParameterSortOrder As WADsPrepareParameterSet.EnumParameterSortOrder) As XmlDocument
        Dim key As String
        Dim lLeMDItemtree As BExXMLDoc

        ' Keyed by the sort order name alone, for example Grouped, since this document holds all
        ' item types.
        key = iParameterSortOrder.ToString

        If Not sAllMDItemDoc.ContainsKey(key) Then

            Dim xslTransform As New BExXSLTArgumentList()
            xslTransform.AddParam("MDITEMNAME", "ALL")
            xslTransform.AddParam("PARAMORDER", _
                                  WADsPrepareParameterSet.ParameterSortOrderCode( _
                                        iParameterSortOrder))

            ' Full choice is requested for the Grouped and GroupedFull orders.
            If iParameterSortOrder = WADsPrepareParameterSet.EnumParameterSortOrder.Grouped _
              Or iParameterSortOrder = WADsPrepareParameterSet.EnumParameterSortOrder.GroupedFull Then
                xslTransform.AddParam("FULLCHOICE", "X")
            End If

            lLeMDItemtree = Resources.MDXDOC.TransformByRule(rules.Metadata2MDItemTree.rule, xslTransform)

            ' Each sort order's document is transformed once and kept; nothing in this class
            ' removes it.
            sAllMDItemDoc.Add(key, lLeMDItemtree)

        End If
        Return CType(sAllMDItemDoc(key), XmlDocument)

    End Function
    'Publics

    Public Shared Function IsDataproviderBoundItem(ByVal iTypeName As String) As Boolean
        ' When the lookup gives Nothing, or the entry has no child parameters, the item counts as
        ' not bound.
        Dim lItemEntry As WADcMetadata.MItemEntry = WADcMetadata.hshMItems(iTypeName)

        If lItemEntry Is Nothing Then Return False
        If lItemEntry.ItemParam Is Nothing Then Return False
        'Check if ITEM is bound to dataprovider

        For Each lItemchildparam As WADcMetadata.ParamChildEntry In lItemEntry.ItemParam
            ' An item counts as bound to a data provider when it declares a DATA_PROVIDER_REF
            ' child parameter.
            If lItemchildparam.ParamName = "DATA_PROVIDER_REF" Then
                Return True
            End If
        Next
        Return False

    End Function

    Public Shared Function isTargetedCommand(ByVal iTypeName As String) As Boolean
        Dim lItemEntry As WADcMetadata.MItemEntry = WADcMetadata.hshMItems(iTypeName)

        If lItemEntry Is Nothing Then Return False
        If lItemEntry.ItemParam Is Nothing Then Return False

        Dim lParamChildEntry As WADcMetadata.ParamChildEntry

        For Each lParamChildEntry In lItemEntry.ItemParam
            ' Each child parameter's definition is looked up in WADcMetadata.hshParameters, and
            ' one parameter in group PGR_COMMAND_TARGET is enough to return True.
            If CType(WADcMetadata.hshParameters(lParamChildEntry.ParamName), WADcMetadata.ParamEntry).Groupname = _
                 "PGR_COMMAND_TARGET" Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Function MDITEMIconIndex(ByVal iItemType As String) As Int32
        Dim lIconPath As String
        Dim lItemClass As String

        ' An empty type name gets the fixed index 41 without any file check.
        If iItemType = String.Empty Then
            Return 41
        End If

        ' For example, ANALYSIS_ITEM gives the URN that WADDirectories.WADMDLANGToURN builds from
        ' MDITEM\ANALYSIS_ITEM\ANALYSIS_ITEM_ICON.gif, which is then resolved to a file path for
        ' the existence check.
        lIconPath = WADDirectories.WADMDLANGToURN("MDITEM\" & iItemType & "\" & iItemType & "_ICON.gif")

        If System.IO.File.Exists(BExFileServices.ResolveBWURN(lIconPath)) Then
            ' Loads the image into the shared image list on first use, or returns its existing
            ' index.
            Return BExSharedImageList.ImageListIndexOrLoadFromFile(lIconPath)
        Else
            ' Without an icon file, the item class from the metadata picks a generic icon; an ITE
            ' item and an unrecognised class are also reported through the trace log.
            Dim lItemEntry As WADcMetadata.MItemEntry = WADcMetadata.getAllMItem(iItemType)
            Dim lItemClass2 As String = String.Empty
            If lItemEntry IsNot Nothing Then
                lItemClass2 = lItemEntry.ItemClass
            End If
            Select Case lItemClass2
                Case "CMD"
                    Return Resources.WADImages.IconIndex_bidata_provider
                Case "ITE"
                    BExTrace.WriteLineADMIN("Unable to retrieve Icon for Item ", iItemType)
                    Log.Trace.Fail("Unable to retrieve Icon for Item " & iItemType & " ) - " & BExFileServices.ResolveBWURN(lIconPath), "")
                    Return Resources.WADImages.IconIndex_biitem
                Case "DP"
                    Return Resources.WADImages.IconIndex_bicommand
                ' A type with no metadata entry leaves the class empty and gets the unknown icon
                ' without any trace message.
                Case String.Empty
                    Return Resources.WADImages.IconIndex_unknown
                Case Else
                    Log.Trace.Fail("Unknown Item Class " & lItemClass2, "")
                    Return Resources.WADImages.IconIndex_unknown
            End Select

        End If

    End Function

    Public Shared Function MDITEMIcon(ByVal iItemType As String) As Image
        ' The index from MDITEMIconIndex is read from BExSharedImageList.SmallImageList.
        Return BExSharedImageList.SmallImageList.Images( _
                                  WADsMDItemMetaDataParameter.MDITEMIconIndex(iItemType))
    End Function
    Public Shared Function MDItemText(ByVal iTypeName As String) As String
        Dim lMDItem As MDItem = GetMDItem(iTypeName)

        ' When no MDItem is found, the type name in brackets is returned, for example [FOO].
        If lMDItem Is Nothing Then
            Log.Debug.Fail("XX", "")
            Return "[" & iTypeName & "]"
        Else
            Return lMDItem.Description
        End If
    End Function

    Public Shared Function GetChoiceTree(ByVal iParamName As String, _
                                         ByVal iCurrentChoiceValue As String) As XmlElement
        Dim lResult As XmlElement
        Dim key As String

        Log.Debug.Assert(iParamName <> String.Empty, "No information provided", "")

        ' For example, parameter X with choice Y gives the key X:Y, so each distinct choice value
        ' gets its own cached tree.
        key = MakeParameterKey(iParamName, iCurrentChoiceValue)

        If sHSHMDParameterMetaDataTrees.ContainsKey(key) Then
            lResult = sHSHMDParameterMetaDataTrees.Item(key)
        Else
            lResult = MakeMDParameter(iParamName, iCurrentChoiceValue)
        End If
        Return lResult
    End Function


    Public Shared Function GetCollectionTree(ByVal iNode As XmlElement) As XmlElement
        Dim lResult As XmlElement
        Dim lParamName As String

        lParamName = iNode.GetAttribute("name")
        Log.Trace.Assert(lParamName <> String.Empty, "No information provided")
        Dim key As String
        ' Collections use the fixed choice value n, so their key, such as NAME:n, equals the one
        ' GetChoiceTree builds for that name and n, and the two share one cached tree.
        key = MakeParameterKey(lParamName, "n")

        If sHSHMDParameterMetaDataTrees.ContainsKey(key) Then
            lResult = sHSHMDParameterMetaDataTrees.Item(key)
        Else
            lResult = MakeMDParameter(lParamName, "n")
        End If
        Return lResult
    End Function

    Private Shared Function MakeParameterKey(ByVal iParamname As String, _
                                             ByVal iCurrentChoiceValue As String) As String
        Return iParamname & ":" & iCurrentChoiceValue
    End Function

    Private Shared Function MakeMDParameter(ByVal iParamName As String, _
                                            ByVal iCurrentChoiceValue As String) As XmlElement
        Dim lxeResult As XmlElement
        Dim lxeRoot As XmlElement
        Dim key As String
        Dim lLeMDParametertree As BExXMLDoc

        key = MakeParameterKey(iParamName, iCurrentChoiceValue)

        smBuildDocument = True

        ' The wrapper is placed first under the document root and labelled with the key.
        lxeRoot = sXDOCParameterMetadataTrees.CreateElement( _
                    "bi", "mdparametertree", BINamespaceManager.xmlns_bi)

        sXDOCParameterMetadataTrees.DocumentElement.InsertAfter(lxeRoot, Nothing)
        lxeRoot.SetAttribute("key", key)

        Dim xslTransform As New BExXSLTArgumentList()
        ' MDPARAMNAME and CURRENTCHOICEVALUE are passed to the Metadata2MDParamTree rule.
        xslTransform.AddParam("MDPARAMNAME", iParamName)
        xslTransform.AddParam("CURRENTCHOICEVALUE", iCurrentChoiceValue)

        lLeMDParametertree = Resources.MDXDOC.TransformByRule(rules.Metadata2MDParamTree.rule, xslTransform)

        lxeResult = CType(sXDOCParameterMetadataTrees.ImportNode( _
                          CType(lLeMDParametertree, XmlDocument).DocumentElement, True), XmlElement)

        lxeRoot.InsertAfter(lxeResult, Nothing)
        ' A duplicate key is caught and logged instead of thrown; the new tree is still returned
        ' and stays in the document, while the cache keeps the earlier one.
        Try
            sHSHMDParameterMetaDataTrees.Add(key, lxeResult)
        Catch lex As Exception
            Log.Debug.Exception("$Severe Warning: Double Key Generation: " & key, lex)
        End Try
        smBuildDocument = False
        Return lxeResult
    End Function

    Private Shared Sub PreparePS(ByVal lns As XmlNodeList, _
             ByVal iOrder As WADsPrepareParameterSet.EnumParameterSortOrder)
        Dim Text As String
        ' Each element's inner text is taken as an item type name, and names already cached for
        ' the order are skipped. The 100 ms pause after each extraction spaces out the work when
        ' many items are prepared.
        For Each lXe As XmlElement In lns
            Text = lXe.InnerText
            Dim key As String
            key = MakeKey(Text, iOrder)

            If Not sHSHMDItemMetaDataTrees.ContainsKey(key) Then

                Log.Push("Preparing " & Text)
                MakeExtractAllMDITem(Text, iOrder)
                Thread.Sleep(100)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Wraps one item type's metadata entry with display data; instances come from GetItem, which
    ''' caches them per type name.
    ''' </summary>
    Public Class MDItem
        Inherits Object

        Public mItemEntry As WADcMetadata.MItemEntry
        Public ImageIndex As Int32
        Public Description As String
        Public Typename As String
        Public ItemClass As String
        Public Caption As String
        Private mGroupedParameterTree As WADcMDParam = Nothing
        Private mDefaultTree As XmlElement
        Private mDefaultTreeUnavailable As Boolean = False
        Public Sub New(ByVal iItemEntry As WADcMetadata.MItemEntry)
            mItemEntry = iItemEntry
        End Sub

        Public ReadOnly Property hasWidth() As Boolean
            Get
                Return Me.hasChildParam(CBI_PARAM_COMP_WIDTH)
            End Get
        End Property

        ''' <summary>
        ''' As the default property, item("NAME") tests whether the item declares a child parameter
        ''' of that name; a missing entry or missing child list gives False.
        ''' </summary>
        Default Public ReadOnly Property hasChildParam(ByVal iParamName As String) As Boolean
            Get
                If mItemEntry Is Nothing OrElse mItemEntry.ItemParam Is Nothing Then
                    Return False
                Else
                    For Each lParamChildEntry As WADcMetadata.ParamChildEntry In mItemEntry.ItemParam
                        If lParamChildEntry.ParamName = iParamName Then
                            Return True
                        End If
                    Next
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property hasHeight() As Boolean
            Get
                Return Me.hasChildParam(CBI_PARAM_COMP_HEIGHT)
            End Get

        End Property

        ''' <summary>
        ''' Only the Grouped order is handled, and its tree is built on first request and kept on
        ''' this instance. Other orders log a debug failure, and the getter returns Nothing.
        ''' </summary>
        Public ReadOnly Property ParameterTree(ByVal iSortOrder As WADsPrepareParameterSet.EnumParameterSortOrder) As WADcMDParam
            Get
                Select Case iSortOrder
                    Case WADsPrepareParameterSet.EnumParameterSortOrder.Grouped
                        If mGroupedParameterTree Is Nothing Then
                            mGroupedParameterTree = WADcMDParam.ConstructParameterTree(Typename, iSortOrder)
                        End If
                        Return mGroupedParameterTree
                    Case Else
                        Log.Debug.Fail("NIY", "")
                End Select
            End Get
        End Property

        Public ReadOnly Property getDefaultTree() As XmlElement
            Get
                Dim lMItemDataEntry As WADcMetadata.MItemDataEntry
                Dim lDoc As BExXMLDoc

                ' The flag is True while a load runs, so a nested call during loading returns
                ' Nothing. It also stays True after an item without DEF data returns early, so
                ' later calls skip the lookup.
                If mDefaultTreeUnavailable Then
                    Return Nothing
                End If
                mDefaultTreeUnavailable = True
                Try
                    lMItemDataEntry = WADcMetadata.getItemData(Me.Typename, "DEF", -1)
                    If lMItemDataEntry Is Nothing Then
                        Return Nothing
                    Else
                        lDoc = New BExXMLDoc
                        ' The XML is parsed again on every call that reaches here and replaces
                        ' mDefaultTree, so each call returns a new element.
                        lDoc.LoadXml(lMItemDataEntry.Data)
                        mDefaultTree = lDoc.DocumentElement
                    End If

                Catch lex As Exception
                    Log.Debug.Exception("Default Entry for Item " & Me.Typename & _
                        " is non xml" & lMItemDataEntry.Data, lex)
                End Try

                mDefaultTreeUnavailable = False
                Return mDefaultTree
            End Get
        End Property

        Friend Overloads Shared Function GetItem(ByVal iTypeName As String) As MDItem
            ' Types without metadata still get an MDItem, captioned and described as Unknown: plus
            ' the type name, and are cached like known ones after the trace assertion reports
            ' them.
            If smMDItems.ContainsKey(iTypeName) Then
                Return CType(smMDItems(iTypeName), MDItem)
            Else
                Dim lMditem As WADsMDItemMetaDataParameter.MDItem
                Dim lMDitemEntry As WADcMetadata.MItemEntry

                lMDitemEntry = WADcMetadata.getAllMItem(iTypeName)
                Log.Trace.Assert(Not lMDitemEntry Is Nothing, _
                                    "Illegal/Unknown MItem Type: " & iTypeName & " ")

                lMditem = New WADsMDItemMetaDataParameter.MDItem(lMDitemEntry)
                lMditem.Typename = iTypeName
                ' Resolving the icon here may load an icon file into the shared image list.
                lMditem.ImageIndex = WADsMDItemMetaDataParameter.MDITEMIconIndex(iTypeName)

                lMditem.Caption = iTypeName
                lMditem.Description = iTypeName
                If Not lMDitemEntry Is Nothing Then
                    lMditem.ItemClass = lMDitemEntry.ItemClass
                    ' An empty metadata caption leaves the type name as the caption, while the
                    ' description is always taken from the entry.
                    If lMDitemEntry.Caption <> String.Empty Then
                        lMditem.Caption = lMDitemEntry.Caption
                    End If
                    lMditem.Description = lMDitemEntry.Description
                Else
                    lMditem.Caption = "Unknown: " & iTypeName
                    lMditem.Description = "Unknown: " & iTypeName
                End If
                smMDItems.Add(iTypeName, lMditem)
                Return lMditem
            End If


        End Function
    End Class
End Class
