' Holds the metadata of one designer parameter (category, value type, F4 value-help type, caption,
' default value) and keeps a process-wide cache of these objects, keyed by parent type and
' parameter name. Callers get instances through the shared getMDParam overloads. These build
' missing entries through WADcMDParamContext.constructMDParam under one lock and store them in a
' Hashtable that Init creates on first use. getMDParamOverwrite instead fetches an uncached copy
' so it can apply a value taken from an XML node. ConstructParameterTree walks an item's metadata
' XML and builds a WADcMDParamGroup root whose children are cached parameters or nested groups.
' The instance members derive display decisions from category and F4 type, and
' ConstructDisplayType picks the editor kind for a row.
Option Strict On
Option Explicit On

Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExTrace
Imports dramevel.bi.et.wad.WADServices.WADsPrepareParameterSet
Imports dramevel.bi.et.wad.wadconst
Imports dramevel.bi.et.wad.wadconst.WADcMetadata

'********************************************************************************
' WADcMDParam: 
' Class represents a generic Parameter coming from the WebApplicationDesigner Meta-Database
' It equals one item of a type as being sent by Meta-Data services (WADsApplication)
' Base perception: XML schema read by WADsMDItemMetaData is to be used
' The class is used to store a working set of information to be reused later
'
' <REMARKS>
' Is created through getMDParam(param name). Creations occur only once
' Concurrency: The access to the hash table has to be secured against concurrent changes
' </REMARKS>
'********************************************************************************
Public Class WADcMDParam
    ''' <summary>
    ''' Editor kind for this parameter. ConstructDisplayType sets it from category, F4 type and
    ''' ParamType, and DEBUGSTRING shows it.
    ''' </summary>
    Public DisplayType As ENUMTypeName
    ''' <summary>
    ''' Children of a composite, collection or group, or Nothing for a leaf. DisplayStyle,
    ''' isCompositeCollection and ToString check for Nothing before using it.
    ''' </summary>
    Protected oChildParameters() As WADcMDParam
    Protected oDescription As String
    Protected oCaption As String
    ''' <summary>
    ''' Compared by reference with Is against the shared PARAMCAT members. It may be Nothing, which
    ''' AttribDisplayCat maps to Simple and every isXxx category test answers with False.
    ''' </summary>
    Protected oParamCat As PSParameterSet.PARAMCAT
    Protected oParamType As PSParameterSet.PARAMTYPE
    Protected oOD_Type As String
    ''' <summary>
    ''' Value-help type code that drives isVolatile, TextDisplayStyle, hasHistory, NSP and
    ''' ConstructDisplayType. An empty string means the parameter has no value help.
    ''' </summary>
    Protected oF4TYPE As String
    Protected oGROUPNAME As String
    Protected oCHR_MAX_LEN As Integer
    Protected oF1Help As String
    ''' <summary>
    ''' Starts as a fixed marker string and is replaced through DefaultValue, for example by
    ''' getMDParamOverwrite when the XML node carries a value attribute.
    ''' </summary>
    Protected oDefaultVALUE As String = "%NV%"
    Protected oMandatory As Boolean
    Protected oPARAMNAME As String


    Protected Const cDEFAULTPARAMNAME As String = "_DEFAULT"
    ''' <summary>
    ''' Backing parameter-set entry. RWIPurge tolerates Nothing here, while GetParamValueEntry and
    ''' getMDParamOverwrite dereference it directly.
    ''' </summary>
    Friend fParamEntry As ParamEntry
    Private mTextDisplayStyle As EnumTextDisplayStyle = EnumTextDisplayStyle.TwoColumn

#Region " Cache handling "

    Private Shared sxMDPSM As F4Values
    ''' <summary>
    ''' Cache that maps the key ParentType:ParamName to an instance. Read it through sHSHMDParam so
    ''' that Init has created it first.
    ''' </summary>
    Friend Shared sxHSHMDParam As Hashtable
    ''' <summary>
    ''' Set to True only inside Init, under LockObj and after the table exists.
    ''' </summary>
    Private Shared mInitialized As Boolean = False
    ''' <summary>
    ''' Guards both the cache access in getMDParam and the one-time Init. Monitor locks are
    ''' reentrant, so when getMDParam triggers Init on the same thread, Init does not block on the
    ''' lock it already holds.
    ''' </summary>
    Private Shared LockObj As New Object

    ' Method returns the cached meta data parameter
    Public Shared Function getMDParam(ByVal iParamname As String, _
                                        ByVal iParentParam As String, _
                                       Optional ByVal iIgnoreCash As Boolean = False) As WADcMDParam
        SyncLock (LockObj)
            Dim hash As String
            ' The key joins parent and name with a colon: name P under type T gives "T:P", and an
            ' empty parent gives ":P". The same name under different parents therefore gets
            ' separate cache entries.
            hash = iParentParam & ":" & iParamname
            ' The first access to sHSHMDParam runs Init, which takes LockObj again on this thread.
            ' A cached hit returns the shared instance, so changes a caller makes to it are seen
            ' by every later caller.
            If (Not iIgnoreCash) AndAlso sHSHMDParam.ContainsKey(hash) Then Return CType(sHSHMDParam.Item(hash), WADcMDParam)
            '
            ' This method delivers a new object and no references to a static object
            '
            Dim lMDParam As WADcMDParam
            lMDParam = WADcMDParamContext.constructMDParam(iParamname, iParentParam, Nothing, False)
            ' A failed construction returns Nothing and is not cached, so the next request for the
            ' same key tries to construct it again.
            If lMDParam Is Nothing Then
                Return lMDParam
            End If
            ' With iIgnoreCash set, the fresh object is neither read from nor stored in the cache.
            ' The caller can change it without affecting the instance other callers receive for
            ' this key.
            If Not iIgnoreCash Then
                sHSHMDParam.Add(hash, lMDParam)
            End If

            Return lMDParam
        End SyncLock
    End Function 'getMDParam

    ' Method overwrites precalculated value with actual one from iNode
    Public Shared Function getMDParamOverwrite(ByRef iNode As XmlElement) As WADcMDParam
        ' A node other than a parameter element fails the assertion and yields Nothing, so callers
        ' must handle a Nothing result.
        Debug.Assert(iNode.LocalName = C_IXML_ELM_X_PARAM, C_USER_INFO_NODATA, "")
        If iNode.LocalName <> C_IXML_ELM_X_PARAM Then
            Return Nothing
        End If
        Dim lName As String = iNode.GetAttribute(C_IXML_ATTR_X_NAME)
        Dim lTypeName As String = ""
        ' The parent key is derived as in getMDParam(XmlElement). A nested parameter uses its
        ' parent's name; an item, command or provider parent uses its type attribute; any other
        ' parent, or none, leaves the key empty.
        If Not iNode.ParentNode Is Nothing Then
            Select Case iNode.ParentNode.LocalName
                Case C_IXML_ELM_X_PARAM
                    '
                    ' Parent will be composite or Collection so the case of composite above collection
                    ' is to be included property
                    '
                    lTypeName = CType(iNode.ParentNode, XmlElement).GetAttribute(C_IXML_ATTR_X_NAME)
                Case C_IXML_ELM_X_ITEM, C_IXML_ATTR_X_COMMAND, C_IXML_ATTR_X_PROVIDER
                    lTypeName = CType(iNode.ParentNode, XmlElement).GetAttribute(C_IXML_ATTR_X_TYPE)
            End Select
        End If
        ' GetAttribute returns an empty string, not Nothing, when the attribute is absent, so
        ' HasAttribute decides whether the node overwrites the default.
        Dim lValue As String = iNode.GetAttribute(C_IXML_ATTR_X_VALUE)
        ' Passing True returns a new object outside the cache, so writing the default below leaves
        ' the cached instance for this key unchanged.
        Dim lMDParam As WADcMDParam = getMDParam(lName, lTypeName, True)
        ' Both the default and the entry's current value take the node's value. A value attribute
        ' that is present but empty still overwrites them with an empty string.
        If iNode.HasAttribute(C_IXML_ATTR_X_VALUE) AndAlso Not lMDParam Is Nothing Then
            lMDParam.DefaultValue = lValue
            lMDParam.fParamEntry.Value = lValue
        End If
        Return lMDParam
    End Function 'getMDParamOverwrite

    ''' <summary>
    ''' Resolves a parameter element to its cached metadata. The parent key comes from the element's
    ''' parent exactly as in getMDParamOverwrite, but this overload reads and fills the cache.
    ''' </summary>
    Public Shared Function getMDParam(ByVal iNode As XmlElement) As WADcMDParam
        Debug.Assert(iNode.LocalName = C_IXML_ELM_X_PARAM, C_USER_INFO_NODATA, "")

        If iNode.LocalName <> C_IXML_ELM_X_PARAM Then
            Return Nothing
        End If
        Dim lName As String = iNode.GetAttribute(C_IXML_ATTR_X_NAME)
        Dim lTypeName As String = ""
        If Not iNode.ParentNode Is Nothing Then
            Select Case iNode.ParentNode.LocalName
                Case C_IXML_ELM_X_PARAM
                    '
                    ' Parent will be composite or Collection so the case of composite above collection
                    ' is to be included property
                    '
                    lTypeName = CType(iNode.ParentNode, XmlElement).GetAttribute(C_IXML_ATTR_X_NAME)
                Case C_IXML_ELM_X_ITEM, C_IXML_ATTR_X_COMMAND, C_IXML_ATTR_X_PROVIDER
                    lTypeName = CType(iNode.ParentNode, XmlElement).GetAttribute(C_IXML_ATTR_X_TYPE)
            End Select
        End If

        Return getMDParam(lName, lTypeName, False)
    End Function 'getMDParam

    ''' <summary>
    ''' Each of the four isXxxParameter helpers looks the name up with an empty parent key and
    ''' returns False when no metadata exists. The second getMDParam call is served from the cache
    ''' entry the first call created.
    ''' </summary>
    Public Shared Function isChoiceParameter(ByVal iParamName As String) As Boolean
        If getMDParam(iParamName, "") Is Nothing Then
            Return False
        End If
        Return getMDParam(iParamName, "").isChoice()
    End Function 'isChoiceParameter

    Public Shared Function isCollectionParameter(ByVal iParamName As String) As Boolean
        If getMDParam(iParamName, "") Is Nothing Then
            Return False
        End If
        Return getMDParam(iParamName, "").isCollection()
    End Function 'isCollectionParameter

    Public Shared Function isAtomicParameter(ByVal iParamName As String) As Boolean
        If getMDParam(iParamName, "") Is Nothing Then
            Return False
        End If
        Return getMDParam(iParamName, "").isAtomic()
    End Function 'isAtomicParameter

    Public Shared Function isCompositeParameter(ByVal iParamName As String) As Boolean
        If getMDParam(iParamName, "") Is Nothing Then
            Return False
        End If
        Return getMDParam(iParamName, "").isComposite()
    End Function 'isCompositeParameter

#End Region 'Cache handling

    Friend ReadOnly Property ChildParameters() As WADcMDParam()
        Get
            Return oChildParameters
        End Get
    End Property 'ChildParameters

    ''' <summary>
    ''' Only group instances report a name here, their group name; plain parameters give an empty
    ''' string.
    ''' </summary>
    Friend ReadOnly Property TypeName() As String
        Get
            If TypeOf Me Is WADcMDParamGroup Then
                Return CType(Me, WADcMDParamGroup).oGROUPNAME
            End If
            Return ""
        End Get
    End Property 'TypeName

    ''' <summary>
    ''' Returns "-" for Nothing, so the trace strings below never fail on a missing value.
    ''' </summary>
    Private Shared Function SafeOut(ByVal iObj As Object) As String
        If iObj Is Nothing Then
            Return "-"
        End If
        Return iObj.ToString()
    End Function 'SafeOut

    ''' <summary>
    ''' Builds a pseudo-XML trace of this parameter and, recursively, of its children, each wrapped
    ''' in an indexed child element. A Nothing child is written as an ERROR marker instead of
    ''' raising. Without a child array the opening tag is closed and the end tag follows at once.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim lStr As String, lcount As Integer
        Dim lChild As WADcMDParam

        lStr = "<WADcMDParam name='" & oPARAMNAME & "' "
        lStr &= " type='"
        lStr &= "/" & SafeOut(oParamCat) & "/" & SafeOut(oParamType)
        lStr &= "' DispCat='" & SafeOut(AttribDisplayCat) & "' "
        If Not ChildParameters Is Nothing Then
            lStr &= " children='" & ChildParameters.Length.ToString() & "'>" & vbNewLine
            lStr &= "<children count=""" & ChildParameters.Length.ToString() & """>" & vbNewLine
            lcount = 0
            For Each lChild In ChildParameters
                lStr &= "<child index=""" & lcount.ToString() & """>"
                lcount = lcount + 1
                If lChild Is Nothing Then
                    lStr &= "<ERROR CHILD='null' />" & vbNewLine
                Else
                    lStr &= lChild.ToString()
                End If
                lStr &= "</child>" & vbNewLine
            Next
            lStr &= "</children>"
        Else
            lStr &= " >" & vbNewLine
        End If
        lStr &= "</WADcMDParam>"
        Return lStr
    End Function 'ToString

    ''' <summary>
    ''' One-line variant without children. GetType is not overridable, so MyClass.GetType still
    ''' yields the runtime class and subclasses show their own name.
    ''' </summary>
    Public Overridable Function ToStringShort() As String
        Dim lStr As String
        lStr = "<" & MyClass.GetType.Name & " name='" & oPARAMNAME & "; "
        lStr &= "/" & SafeOut(oParamCat) & "/" & SafeOut(oParamType) & "/DispCat=" & SafeOut(AttribDisplayCat)
        lStr &= "' />" & vbNewLine
        Return lStr
    End Function

    '------------------------------------------------------------------
    '   Accessor methods to the attributes
    '------------------------------------------------------------------
    Public Overridable ReadOnly Property ParamName() As String
        Get
            Return oPARAMNAME
        End Get
    End Property

    Public Overridable ReadOnly Property OD_Type() As String
        Get
            Return oOD_Type
        End Get
    End Property

    Public Overridable ReadOnly Property F4TYPE() As String
        Get
            Return oF4TYPE
        End Get
    End Property


    Public Overridable ReadOnly Property F1HELP() As String
        Get
            Return oF1Help
        End Get
    End Property


    Public Overridable ReadOnly Property MANDATORY() As Boolean
        Get
            Return oMandatory
        End Get
    End Property


    ''' <summary>
    ''' False when no entry is attached. Otherwise True only when the entry's flag equals
    ''' C_PARAM_RWIPURGE_X.
    ''' </summary>
    Public Overridable ReadOnly Property RWIPurge() As Boolean
        Get
            If fParamEntry Is Nothing Then
                Return False
            End If
            Return fParamEntry.RWIPurge = C_PARAM_RWIPURGE_X
        End Get
    End Property


    ''' <summary>
    ''' Any exception while reading F4TYPE is traced and reported as False instead of reaching the
    ''' caller.
    ''' </summary>
    Public ReadOnly Property IsOpenDialog() As Boolean
        Get
            Try
                Return F4TYPE = C_PARAM_F4TYPE_OD
            Catch e As System.Exception
                Debug.Fail("Illegal Access? ", "")
                Debug.Exception(" bad Access to IsOpenDialog" & DEBUGSTRING, e)
            End Try
            Return False
        End Get
    End Property


    Public Overridable ReadOnly Property CHR_MAX_LEN() As Integer
        Get
            Return oCHR_MAX_LEN
        End Get
    End Property 'CHR_MAX_LEN

    Public Overridable ReadOnly Property Description() As String
        Get
            Return oDescription
        End Get
    End Property 'Description

    Public Overridable ReadOnly Property Caption() As String
        Get
            Return oCaption
        End Get
    End Property 'Caption

    ''' <summary>
    ''' Writable so that getMDParamOverwrite can replace the default on an uncached copy. Setting it
    ''' on a cached instance changes it for every caller sharing that key.
    ''' </summary>
    Public Overridable Property DefaultValue() As String
        Get
            Return oDefaultVALUE
        End Get
        Set(ByVal value As String)
            oDefaultVALUE = value
        End Set
    End Property 'DefaultValue

    ''' <summary>
    ''' True for the F4 types DP, IN, DQ and DS. These four, together with CMD, are also the types
    ''' TextDisplayStyle shows in a single column.
    ''' </summary>
    Public Function isVolatile() As Boolean
        Return F4TYPE = C_PARAM_F4TYPE_DP OrElse F4TYPE = C_PARAM_F4TYPE_IN OrElse F4TYPE = C_PARAM_F4TYPE_DQ OrElse F4TYPE = C_PARAM_F4TYPE_DS
    End Function 'isVolatile

    ''' <summary>
    ''' The category tests compare by reference against the shared PARAMCAT members, so a Nothing
    ''' category answers False to each of them.
    ''' </summary>
    Public Function isAtomic() As Boolean
        Return ParamCat Is PSParameterSet.PARAMCAT.ATOMIC
    End Function 'isAtomic

    Public Function isChoice() As Boolean
        Return ParamCat Is PSParameterSet.PARAMCAT.CHOICE
    End Function 'isChoice

    Public Function isChoiceBoolean() As Boolean
        Return ParamCat Is PSParameterSet.PARAMCAT.CHOICE AndAlso ParamType() Is PSParameterSet.PARAMTYPE.BOOLEAN
    End Function 'isChoiceBoolean

    Public Function isComposite() As Boolean
        'if the element is a structure( contains other parameters, but is itself no collection). It returns TRUE, otherwise FALSE
        Return ParamCat Is PSParameterSet.PARAMCAT.COMPOSITE
    End Function

    ''' <summary>
    ''' Meant only for collections, as the assertion states. For any other category it returns False
    ''' once the assertion has been reported.
    ''' </summary>
    Public Function isOrdered() As Boolean
        Debug.Assert(ParamCat Is PSParameterSet.PARAMCAT.ORDEREDLIST OrElse _
                   ParamCat Is PSParameterSet.PARAMCAT.UNORDEREDLIST, C_USER_INFO_NODATA, "")
        Return ParamCat Is PSParameterSet.PARAMCAT.ORDEREDLIST
    End Function

    Public Function isCollection() As Boolean
        Return oParamCat Is PSParameterSet.PARAMCAT.ORDEREDLIST OrElse ParamCat Is PSParameterSet.PARAMCAT.UNORDEREDLIST
    End Function

    ''' <summary>
    ''' True for an ordered or unordered collection whose first child is composite. Only
    ''' ChildParameters(0) is inspected, and a missing or empty child array gives False.
    ''' </summary>
    Public Function isCompositeCollection() As Boolean
        Return (ParamCat Is PSParameterSet.PARAMCAT.ORDEREDLIST Or _
               ParamCat Is PSParameterSet.PARAMCAT.UNORDEREDLIST) AndAlso _
               ChildParameters IsNot Nothing AndAlso ChildParameters.Length > 0 AndAlso _
               ChildParameters(0).ParamCat Is PSParameterSet.PARAMCAT.COMPOSITE
    End Function

    Public ReadOnly Property ParamCat() As PSParameterSet.PARAMCAT
        'Returns the parameter category, that is returns classification into the single categories as ATOMIC, COMPOSITE, CHOICE
        Get
            Return oParamCat
        End Get
    End Property

    Public Function ParamType() As PSParameterSet.PARAMTYPE
        'the actual type of the parameter as an enummeration of tpe PARAMTYPE.
        'For conversion purposes the strings stored in the parameter set are the same as the enummeration elements here.
        'The current implementation contains 1 which is the real type and one with prefix C which is the choice type
        'Examples: BOOLEAN, INT, TEXT, CBOOLEAN ( denoting a choice between limited fixed values, also called enumerations),
        'CTEXT ( will be a choice between different text constants

        Return oParamType
    End Function

    ''' <summary>
    ''' More than five children give STANDARD. With up to five children, Me(1) calls the default
    ''' property StructureIsVeriComplicated for one level: if any child has children of its own, the
    ''' result is STANDARD, otherwise CANHORIZONTAL. For example, three atomic children give
    ''' CANHORIZONTAL, but three children of which one has sub-parameters give STANDARD. No child
    ''' array also gives CANHORIZONTAL.
    ''' </summary>
    Public Function DisplayStyle() As EnumCompColDiplayStyles
        'DIRECT = 0
        'SUBDIALOG = 1
        'AUTO = 5
        If Not ChildParameters Is Nothing AndAlso ChildParameters.Length > 5 Then
            Return EnumCompColDiplayStyles.STANDARD
        End If
        If Not ChildParameters Is Nothing Then
            If Me(1) Then Return EnumCompColDiplayStyles.STANDARD
            Return EnumCompColDiplayStyles.CANHORIZONTAL
        End If
        Return EnumCompColDiplayStyles.CANHORIZONTAL
    End Function

    ''' <summary>
    ''' Reports whether the child tree reaches a given depth. Level 1 means some child has children,
    ''' level 2 means some grandchild has children, and level 3 means some great-grandchild exists.
    ''' The loops stop at the first hit for the requested level. ChildParameters must not be
    ''' Nothing, which DisplayStyle checks before calling.
    ''' </summary>
    Default Public ReadOnly Property StructureIsVeriComplicated(ByVal iNumberOfChecckedLevels As Integer) As Boolean
        Get
            Dim lParent As WADcMDParamContext
            Dim llevel1, llevel2, llevel3 As Boolean
            llevel1 = False : llevel2 = False : llevel3 = False

            ' Children are iterated as WADcMDParamContext, so each child must be of that type or
            ' derive from it.
            For Each lParent In ChildParameters()
                If Not lParent.ChildParameters Is Nothing AndAlso lParent.ChildParameters.Length > 0 Then
                    llevel1 = True
                    If iNumberOfChecckedLevels >= 2 Then
                        Dim lChild As WADcMDParamContext
                        For Each lChild In lParent.ChildParameters
                            If Not lChild.ChildParameters Is Nothing AndAlso lChild.ChildParameters.Length > 0 Then
                                'there is a second level, so no chance to change to push
                                llevel2 = True
                                If iNumberOfChecckedLevels = 3 Then
                                    Dim lGrandChild As WADcMDParamContext
                                    For Each lGrandChild In lChild.ChildParameters
                                        If Not lGrandChild.ChildParameters Is Nothing AndAlso lGrandChild.ChildParameters.Length > 0 Then
                                            llevel3 = True
                                            Exit For
                                        End If
                                    Next
                                    If llevel3 Then Exit For
                                End If
                                ' For level 2 the inner loop ends at the first child that has
                                ' children. For level 3 it continues until a grandchild with
                                ' children turns up.
                                If llevel2 And iNumberOfChecckedLevels = 2 Then Exit For
                            End If
                        Next
                        If (llevel2 And iNumberOfChecckedLevels = 2) OrElse llevel3 Then Exit For
                    End If
                    If llevel1 And iNumberOfChecckedLevels = 1 Then Exit For
                End If
            Next

            ' Any level outside 1 to 3 is traced as unsupported. For such values llevel3 stays
            ' False and llevel2 can only be set together with llevel1, so the result equals
            ' llevel1.
            If iNumberOfChecckedLevels = 1 Then Return llevel1
            If iNumberOfChecckedLevels = 2 Then Return llevel2
            If iNumberOfChecckedLevels = 3 Then Return llevel3

            Trace.Fail("Not supported attribute iNumberOfChecckedLevels = " & iNumberOfChecckedLevels, "")
            If llevel1 OrElse llevel2 Then Return True
            Return llevel3
        End Get
    End Property


    ''' <summary>
    ''' Maps the category's string form to a display category. ATOMIC and any unlisted category,
    ''' such as CHOICE, give Simple (0); COMPOSITE gives Composite (1); ORDEREDLIST gives
    ''' OrderedCollectionDirect (2 Or 64 = 66); UNORDEREDLIST gives Collection (2). A Nothing
    ''' category also gives Simple.
    ''' </summary>
    Public Function AttribDisplayCat() As EnumAttributeDisplayCategory
        Dim lCat As EnumAttributeDisplayCategory
        If ParamCat Is Nothing Then
            lCat = EnumAttributeDisplayCategory.Simple
        Else
            Select Case ParamCat.ToString()
                Case C_PARAMCAT_ATOMIC
                    lCat = EnumAttributeDisplayCategory.Simple
                Case C_PARAMCAT_COMPOSITE
                    lCat = EnumAttributeDisplayCategory.Composite
                Case C_PARAMCAT_ORDEREDLIST
                    lCat = EnumAttributeDisplayCategory.OrderedCollectionDirect
                Case C_PARAMCAT_UNORDEREDLIST
                    lCat = EnumAttributeDisplayCategory.Collection
                Case Else
                    lCat = EnumAttributeDisplayCategory.Simple
            End Select
        End If
        Return lCat
    End Function

    ''' <summary>
    ''' True unless the F4 type puts the value into a single column.
    ''' </summary>
    Public ReadOnly Property isKeyValue() As Boolean
        Get
            Return TextDisplayStyle = EnumTextDisplayStyle.TwoColumn
        End Get
    End Property 'isKeyValue

    ''' <summary>
    ''' Text is stored only for two-column values whose F4 type is not LI.
    ''' </summary>
    Public ReadOnly Property isStoreText() As Boolean
        Get
            Return F4TYPE <> C_PARAM_F4TYPE_LI AndAlso isKeyValue()
        End Get
    End Property 'isStoreText

    ''' <summary>
    ''' Computed from F4TYPE on each read. DP, IN, CMD, DQ and DS give SingleColumn; every other
    ''' type, including none, gives TwoColumn.
    ''' </summary>
    Public ReadOnly Property TextDisplayStyle() As EnumTextDisplayStyle
        Get
            Select Case F4TYPE
                Case C_PARAM_F4TYPE_DP, C_PARAM_F4TYPE_IN, C_PARAM_F4TYPE_CMD, C_PARAM_F4TYPE_DQ, C_PARAM_F4TYPE_DS
                    Return EnumTextDisplayStyle.SingleColumn
            End Select
            Return EnumTextDisplayStyle.TwoColumn
        End Get
    End Property 'TextDisplayStyle

    ''' <summary>
    ''' A non-empty OD_Type means history is always available. Otherwise only F4 type F4 has
    ''' history. Visual Basic compares a Nothing string as equal to String.Empty, so an unset
    ''' OD_Type counts as empty here.
    ''' </summary>
    Public ReadOnly Property hasHistory() As Boolean
        Get
            If OD_Type <> String.Empty Then Return True
            Select Case F4TYPE
                Case C_PARAM_F4TYPE_DP, C_PARAM_F4TYPE_CMD
                    Return False
                Case C_PARAM_F4TYPE_F4
                    Return True
            End Select
            Return False
        End Get
    End Property 'hasHistory

    ''' <summary>
    ''' Only F4 type CD has a namespace. NSPPrefix below follows the same rule and returns the
    ''' prefix constant instead.
    ''' </summary>
    Public ReadOnly Property NSP() As String
        ' Namespace of custom type
        Get
            Select Case Me.oF4TYPE
                Case C_PARAM_F4TYPE_CD
                    Return C_CHART_NS_MAPPING
            End Select
            Return ""
        End Get
    End Property

    Public ReadOnly Property NSPPrefix() As String
        ' Namespace prefix of custom type
        Get
            Select Case Me.oF4TYPE
                Case C_PARAM_F4TYPE_CD
                    Return C_CHART_NSP_MAPPING
            End Select
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Only F4 type CD combined with value type OPAQUEXML fetches sample XML from the metadata
    ''' store; XSDSource does the same for the schema. All other parameters get an empty string.
    ''' </summary>
    Public ReadOnly Property SampleXML() As String
        ' XML Sample of custom type
        Get
            If Me.oF4TYPE = C_PARAM_F4TYPE_CD AndAlso Me.ParamType().ToString() = C_PARAMTYPE_OPAQUEXML Then
                Return WADcMetadata.getItemDataString(C_ITYP_CM, C_IDXT_XMP, -1)
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property XSDSource() As String
        ' XSD of custom type
        Get
            If Me.oF4TYPE = C_PARAM_F4TYPE_CD AndAlso Me.ParamType().ToString() = C_PARAMTYPE_OPAQUEXML Then
                Return WADcMetadata.getItemDataString(C_ITYP_CM, C_IDXT_XSD, -1)
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Linear search that returns the first value entry whose key equals iKey, or Nothing when none
    ''' matches. fParamEntry and its value list must both be present.
    ''' </summary>
    Public Function GetParamValueEntry(ByVal iKey As String) As WADcMetadata.ParamValueEntry
        Debug.Assert(fParamEntry.ParamValues IsNot Nothing, C_USER_INFO_NODATA, "")
        For Each lValue As WADcMetadata.ParamValueEntry In Me.fParamEntry.ParamValues
            If lValue.ValueKey = iKey Then
                Return lValue
            End If
        Next
        Return Nothing
    End Function

#Region "Hidden "

    Private Shared Function GetItemTypeName(ByVal iNode As XmlElement) As String
        Return ""
    End Function 'GetItemTypeName

    'IF class was created with an internal method ( Createclass) the method which returns this cache attribute will directly
    'init the class which means it checks the cache attribute mInitialized
    '
    Friend Shared ReadOnly Property sHSHMDParam() As Hashtable
        Get
            ' mInitialized is read here without the lock. Init repeats the check under LockObj, so
            ' concurrent first callers still create the table only once.
            If Not mInitialized Then
                Init()
            End If
            Return sxHSHMDParam
        End Get
    End Property 'sHSHMDParam


#End Region 'Hidden

#Region "hierarchical cache"

    Private Shared ReadOnly Property sMDParamStaticMetadata() As F4Values
        Get
            If Not mInitialized Then
                Init()
            End If
            Return sxMDPSM
        End Get
    End Property

    ''' <summary>
    ''' Calling Init more than once has no further effect, because the check inside the lock makes
    ''' later or concurrent calls return without rebuilding. The flag is set only after BuildHash,
    ''' so it never reports a table that does not exist yet.
    ''' </summary>
    Public Shared Sub Init()
        SyncLock (LockObj)

            If mInitialized Then Return
            BuildHash()
            mInitialized = True
        End SyncLock
    End Sub

    ' Method builds up data structures for metadata type 
    ' inside hash tables
    Private Shared Sub BuildHash()
        ' The table starts empty. Entries are added only by getMDParam as parameters are
        ' requested.
        sxHSHMDParam = New Hashtable()
    End Sub

#End Region 'hierarchical cache

    'XMLNode accessors
    Public Shared Function isAtomic(ByVal iEL As XmlElement) As Boolean
        Debug.Assert(iEL.LocalName = C_IXML_ELM_X_PARAM, C_USER_INFO_NODATA, "")
        ' Works from the parameter-set entry named by the element rather than from the cache,
        ' comparing its category string. An unknown name gives False.
        Dim lPSE As ParamEntry = getParameter(iEL.GetAttribute(C_IXML_ATTR_X_NAME))
        If lPSE IsNot Nothing Then
            Return lPSE.ParamCat = C_PARAMCAT_ATOMIC
        End If
        Return False
    End Function


    '*****************************************************************************
    '** createXMLNode: creates a XMLNode for the current parameter.  current = the parameter
    '** iDocNode = the node of the XMLDocument under which the new node shall be created
    '*****************************************************************************
    Friend Function createXMLNode(ByVal iDocNode As XmlElement) As XmlElement

        Dim lelement As XmlElement
        ' The element is created in the owner document with prefix bi in the C_NSURI_BI namespace
        ' but is not appended, so the caller must insert it. Atomic parameters, and any category
        ' not listed below, get no type attribute.
        lelement = iDocNode.OwnerDocument.CreateElement("bi", C_IXML_ELM_PARAM, C_NSURI_BI)
        lelement.SetAttribute(C_IXML_ATTR_X_NAME, oPARAMNAME)

        'add the type as attribute
        Select Case ParamCat.ToString()
            Case C_PARAMCAT_CHOICE
                lelement.SetAttribute(C_IXML_ATTR_X_TYPE, "CHOICE")
            Case C_PARAMCAT_ORDEREDLIST
                lelement.SetAttribute(C_IXML_ATTR_X_TYPE, "ORDEREDLIST")
            Case C_PARAMCAT_UNORDEREDLIST
                lelement.SetAttribute(C_IXML_ATTR_X_TYPE, "UNORDEREDLIST")
            Case C_PARAMCAT_COMPOSITE
                lelement.SetAttribute(C_IXML_ATTR_X_TYPE, "COMPOSITE")
        End Select

        Return lelement
    End Function

    '**********************************************************************************
    ' ConstructDisplayType
    '**********************************************************************************
    Protected Shared Sub ConstructDisplayType(ByVal iRow As WADcMDParam)
        ' Category DUMMY short-circuits every other rule and yields TECHMASK.
        If iRow.ParamCat Is PSParameterSet.PARAMCAT.DUMMY Then
            iRow.DisplayType = WADcMDParam.ENUMTypeName.TECHMASK
            Exit Sub
        End If
        ' Order of decisions: after category DUMMY, the value-help F4 types LI, F4, IN, DP, DQ
        ' and DS win over the rest, even category CHOICE or ORDEREDLIST. Then comes CHOICE, then the
        ' remaining F4 types, then ParamType.
        If iRow.oF4TYPE <> String.Empty Then
            Select Case iRow.oF4TYPE
                Case C_PARAM_F4TYPE_LI
                    iRow.DisplayType = ENUMTypeName.DD
                    Exit Sub
                Case C_PARAM_F4TYPE_F4
                    iRow.DisplayType = ENUMTypeName.DDDYN
                    Exit Sub
                Case C_PARAM_F4TYPE_IN
                    iRow.DisplayType = ENUMTypeName.DD
                    Exit Sub
                Case C_PARAM_F4TYPE_DP
                    iRow.DisplayType = ENUMTypeName.DD
                    Exit Sub
                Case C_PARAM_F4TYPE_DQ
                    iRow.DisplayType = ENUMTypeName.DD
                    Exit Sub
                Case C_PARAM_F4TYPE_DS
                    iRow.DisplayType = ENUMTypeName.DD
                    Exit Sub
                ' These F4 types fall through to the next stage. A CHOICE category is decided
                ' first. Then CO, OD, MC, CC, RC and FN map directly, while CD, CM, HI, and ET
                ' unless hidden items are unhidden, go on to the ParamType mapping.
                Case C_PARAM_F4TYPE_CC, C_PARAM_F4TYPE_CO, C_PARAM_F4TYPE_CD, _
                     C_PARAM_F4TYPE_OD, C_PARAM_F4TYPE_MC, C_PARAM_F4TYPE_RC, _
                     C_PARAM_F4TYPE_ET, C_PARAM_F4TYPE_FN, C_PARAM_F4TYPE_CM, _
                     C_PARAM_F4TYPE_HI
                    'created here, amended below
                Case Else
                    ' An unrecognised non-empty F4 type is reported and then handled as if the
                    ' parameter had no F4 type.
                    Debug.Fail("Strange F4Type" & iRow.oF4TYPE, "")
            End Select
        End If
        ' For example, category CHOICE with type BOOLEAN and no F4 type gives BOOL. A CHOICE of
        ' any other type gives DD, even when its F4 type is CO.
        If iRow.ParamCat Is PSParameterSet.PARAMCAT.CHOICE Then
            If iRow.ParamType() Is PSParameterSet.PARAMTYPE.BOOLEAN Then
                iRow.DisplayType = ENUMTypeName.BOOL
                Exit Sub
            End If
            iRow.DisplayType = ENUMTypeName.DD
            Exit Sub
        Else
            Select Case iRow.oF4TYPE
                Case C_PARAM_F4TYPE_CO
                    iRow.DisplayType = ENUMTypeName.COLOR
                    Exit Sub
                Case C_PARAM_F4TYPE_OD
                    iRow.DisplayType = ENUMTypeName.TECHTEXTBUTTON
                    Exit Sub
                Case C_PARAM_F4TYPE_MC
                    iRow.DisplayType = ENUMTypeName.COMPLEXBUTTON
                    Exit Sub
                Case C_PARAM_F4TYPE_CC
                    iRow.DisplayType = ENUMTypeName.COMPLEXBUTTON
                    Exit Sub
                Case C_PARAM_F4TYPE_ET
                    ' Without the UnhideHidden setting, an ET parameter falls through to the
                    ' ParamType mapping below.
                    If PubSettings.AppSettings.UnhideHidden Then
                        iRow.DisplayType = ENUMTypeName.COMPLEXBUTTON
                        Exit Sub
                    End If
                Case C_PARAM_F4TYPE_RC
                    iRow.DisplayType = ENUMTypeName.TECHNAMEBUTTON
                    Exit Sub
                Case C_PARAM_F4TYPE_F4
                    iRow.DisplayType = ENUMTypeName.DDDYN
                    Exit Sub
                Case C_PARAM_F4TYPE_FN
                    iRow.DisplayType = ENUMTypeName.TEXT
                    Exit Sub
            End Select
        End If

        ' Several type names share one display type: INT and INTEGER give INT, NUMBER and DECIMAL
        ' give NUM, and TECHNAME and DATE give TECHTEXT. RAW, OPAQUEXML, COMMAND, URN and ESCAPED
        ' all give COMPLEXBUTTON.
        Select Case iRow.ParamType().ToString()
            Case C_PARAMTYPE_BOOL
                iRow.DisplayType = ENUMTypeName.BOOL
            Case C_PARAMTYPE_COLOR 'COLOR
                iRow.DisplayType = ENUMTypeName.COLOR
            Case C_PARAMTYPE_INT 'INT
                iRow.DisplayType = ENUMTypeName.INT
            Case C_PARAMTYPE_INTEGER 'INTEGER
                iRow.DisplayType = ENUMTypeName.INT
            Case C_PARAMTYPE_NUMBER
                iRow.DisplayType = ENUMTypeName.NUM
            Case C_PARAMTYPE_DECIMAL
                iRow.DisplayType = ENUMTypeName.NUM
            Case C_PARAMTYPE_HIDDEN
                iRow.DisplayType = ENUMTypeName.TECHMASK
            Case C_PARAMTYPE_CHOICE
                iRow.DisplayType = ENUMTypeName.DD
            Case C_PARAMTYPE_TEXT 'TEXT
                iRow.DisplayType = ENUMTypeName.TEXT
            Case C_PARAMTYPE_TECHTEXT 'TECHTEXT
                iRow.DisplayType = ENUMTypeName.TECHTEXT
            Case C_PARAMTYPE_MCTECHTEXT 'MCTECHTEXT
                iRow.DisplayType = ENUMTypeName.MCTECHTEXT
            Case C_PARAMTYPE_TECHMASK 'TECHMASK
                iRow.DisplayType = ENUMTypeName.TECHMASK
            Case C_PARAMTYPE_RAW, C_PARAMTYPE_OPAQUEXML
                iRow.DisplayType = ENUMTypeName.COMPLEXBUTTON
            Case C_PARAMTYPE_NONE
                ' NONE maps to 0, which names no ENUMTypeName member.
                iRow.DisplayType = CType(0, ENUMTypeName)
            Case C_PARAMTYPE_COMMAND, C_PARAMTYPE_URN  'COMMAND
                iRow.DisplayType = ENUMTypeName.COMPLEXBUTTON
            Case C_PARAMTYPE_TECHNAME
                iRow.DisplayType = ENUMTypeName.TECHTEXT
            Case C_PARAMTYPE_ESCAPED
                iRow.DisplayType = ENUMTypeName.COMPLEXBUTTON
            Case C_PARAMTYPE_DATE
                iRow.DisplayType = ENUMTypeName.TECHTEXT
            Case C_PARAMTYPE_ANY
                iRow.DisplayType = ENUMTypeName.ANY
            Case Else
                ' An unknown type is traced and logged, then shown as plain text.
                Debug.Assert(Not TrcApp.TraceVerbose, "Unknown Type : " & iRow.ParamType().ToString() & " for " & iRow.oPARAMNAME, "")
                Log.Push("Unknown Type : " & iRow.ParamType().ToString() & " for " & iRow.oPARAMNAME)
                iRow.DisplayType = ENUMTypeName.TEXT
        End Select
        ' ORDEREDLIST overrides the type-based result with COMPCOL, but only when no earlier rule
        ' has exited. An ordered list with F4 type LI therefore stays DD.
        If iRow.ParamCat Is PSParameterSet.PARAMCAT.ORDEREDLIST Then
            iRow.DisplayType = ENUMTypeName.COMPCOL
        End If

    End Sub 'ConstructDisplayType

    ''' <summary>
    ''' TECHMASK and HIDDEN share the value 12, so they compare equal and cannot be told apart once
    ''' stored in DisplayType. The unassigned value 0 is what type NONE produces.
    ''' </summary>
    Public Enum ENUMTypeName
        INT = 1
        BOOL = 2
        TEXT = 3
        DD = 4
        COLOR = 5
        COMPLEXBUTTON = 6
        TECHTEXT = 7
        TECHMASK = 12
        TECHTEXTBUTTON = 8
        LOCKEDTEXTBUTTON = 9
        COMPCOL = 10
        DDDYN = 11
        HIDDEN = 12
        NUM = 13
        TECHNAMEBUTTON = 14
        MCTECHTEXT = 15
        ANY = 16
    End Enum

    'Flags needed blank enumerates per category
    <Flags()> Enum EnumAttributeCategory
        ''' <summary>
        ''' Bit flags combined with Or. OrderedCollection is 2 Or 4 = 6, OrderedCompositeCollection
        ''' is 16 Or 4 Or 2 = 22, and UnOrderedCompositeCollection is 18. UnOrderedCollection equals
        ''' Collection (2).
        ''' </summary>
        Simple = 0
        Composite = 1
        Collection = 2
        Ordered = 4
        CHOICE = 8
        ChildComposite = 16

        OrderedCollection = Collection Or Ordered
        UnOrderedCollection = Collection
        OrderedCompositeCollection = ChildComposite Or Ordered Or Collection
        UnOrderedCompositeCollection = ChildComposite Or Collection

        Group = 1024
        Hidden = 256
    End Enum

    ''' <summary>
    ''' The combinations carry their bit sums: OrderedCollectionDirect 66,
    ''' OrderedCollectionSubDialog 98, OrderedCompositeCollection 74, CompositeSubDialogVertical 161
    ''' and CHOICEDirect 20. UnOrderedCollectionDirect and UnOrderedCollectionSubDialog both equal
    ''' Collection (2) and cannot be told apart.
    ''' </summary>
    <Flags()> Enum EnumAttributeDisplayCategory
        Simple = 0
        Composite = 1
        Collection = 2
        CHOICE = 4
        Direct = 16
        Ordered = 64
        ChildComposite = 8
        SubDialog = 32
        Vertical = 128

        OrderedCollectionDirect = Collection Or Ordered
        UnOrderedCollectionDirect = Collection
        OrderedCollectionSubDialog = Collection Or Ordered Or SubDialog
        UnOrderedCollectionSubDialog = Collection
        OrderedCompositeCollection = ChildComposite Or Ordered Or Collection
        UnOrderedCompositeCollection = ChildComposite Or Collection

        CompositeSubDialog = Composite Or SubDialog
        CompositeSubDialogVertical = Composite Or SubDialog Or Vertical
        CompositeDirectHorizontal = Composite Or Direct
        CompositeDirectVertical = Composite Or Direct Or Vertical

        CHOICESubDialog = CHOICE Or SubDialog
        CHOICEDirect = CHOICE Or Direct

        Group = 1024
        Hidden = 256
    End Enum

    ''' <summary>
    ''' The unnumbered members take 0, 1 and 2. STANDARD is set to 5 and is what DisplayStyle
    ''' returns for structures it does not lay out horizontally.
    ''' </summary>
    Public Enum EnumCompColDiplayStyles
        CANHORIZONTAL   ' small object ( #Subobjects <=5, no object > 5objects ) horizontal
        FORCEVERTICAL   ' big objects  vertical
        FORCESUBDIALOG  ' special cases
        STANDARD = 5    ' do not want to compute subdialog
    End Enum

    ''' <summary>
    ''' TwoColumn (1) is the value isKeyValue tests for; SingleColumn is 0.
    ''' </summary>
    Public Enum EnumTextDisplayStyle
        TwoColumn = 1
        SingleColumn = 0
    End Enum

    Public Overridable ReadOnly Property DEBUGSTRING() As String
        Get
            ' Short tag of name and display type, used in trace messages such as the one
            ' IsOpenDialog writes when reading F4TYPE fails.
            Return "MD:[" & oPARAMNAME & " " & DisplayType.ToString & "]"
        End Get
    End Property

    '----------------------------------------------------------------------
    '   Created Hirachical cached structures for a requested type
    '----------------------------------------------------------------------
#Region "Created Structures"
    '----------------------------------------------------------------------
    ' ConstructParameterTree () from Dialog level ( iIncludeTemplateSource )
    '-----------------------------------------------------------------------
    Public Shared Function ConstructParameterTree(ByVal iIncludeTemplateSource As XmlElement, ByVal iItemName As String, _
            ByVal iSortType As EnumParameterSortOrder) As WADcMDParam
        Dim lDMItem As XmlNode
        Debug.Assert(iIncludeTemplateSource IsNot Nothing, C_USER_INFO_NODATA, "")
        Debug.Assert(iItemName IsNot Nothing AndAlso Not iItemName.Equals(String.Empty), C_USER_INFO_NODATA, "")

        ' The first bi:item anywhere in the document whose name attribute matches is used. No
        ' match, or a match that is not an element, makes the function return Nothing.
        lDMItem = iIncludeTemplateSource.SelectSingleNode("//bi:item[@name='" & iItemName & "']", BINamespaceManager.xmlnsmgr)
        If lDMItem IsNot Nothing Then
            Debug.Assert(lDMItem IsNot Nothing, C_USER_INFO_NODATA, "")
            If TypeOf (lDMItem) Is XmlElement Then
                Dim lItemType As String = CType(lDMItem, XmlElement).GetAttribute(C_IXML_ATTR_X_TYPE)
                Debug.Assert(lItemType IsNot Nothing AndAlso Not lItemType.Equals(String.Empty), C_USER_INFO_NODATA, "")
                'Lazy Evaluation for metadata
                'Step 1
                Dim lItemxm As XmlElement = WADsMDItemMetaDataParameter.GetItemTreeCompleted(lItemType, iSortType, CType(lDMItem, XmlElement))

                'Step 2
                'Create Item Level
                Dim lTreeDeepestSubtree As WADcMDParamGroup
                ' The root is a group named after the item type with no parent. SetChildLength
                ' sizes it to the number of child nodes before the adds fill it.
                lTreeDeepestSubtree = New WADcMDParamGroup(lItemType, Nothing)
                lTreeDeepestSubtree.SetChildLength(lItemxm.ChildNodes.Count)
                'Depending on cacheing, the node will be preparesd or not

                ' Search for Parameters/Groups on first level
                For Each lChild As XmlNode In lItemxm.ChildNodes
                    ' Non-group children are parameters resolved through the cache, with the item
                    ' type as parent key.
                    If Not lChild.LocalName = "group" Then
                        Dim lTreeChild As WADcMDParam

                        lTreeChild = WADcMDParam.getMDParam(CType(lChild, XmlElement).GetAttribute(C_IXML_ATTR_X_NAME), lItemType)
                        lTreeDeepestSubtree.add(lTreeChild)
                    Else
                        ' Child  is a group
                        Dim lGrp As WADcMDParam = New WADcMDParamGroup(CType(lChild, XmlElement).GetAttribute("GROUPNAME"), lItemType)
                        ' A group child becomes a WADcMDParamGroup named by its GROUPNAME
                        ' attribute. It is added to the root first, then sized to its own child
                        ' count before its members are added.
                        lTreeDeepestSubtree.add(lGrp)
                        CType(lGrp, WADcMDParamGroup).SetChildLength(lChild.ChildNodes.Count)
                        ' Search for Parameters in groups
                        For Each lChild2 As XmlElement In lChild.ChildNodes
                            Dim lTreeChild As WADcMDParam

                            ' Group members are looked up with the item type, not the group name,
                            ' as parent key. They therefore share cache entries with parameters of
                            ' the same name directly under the item.
                            lTreeChild = WADcMDParam.getMDParam(lChild2.GetAttribute(C_IXML_ATTR_X_NAME), lItemType)
                            CType(lGrp, WADcMDParamGroup).add(lTreeChild)
                        Next
                    End If
                Next
                Return lTreeDeepestSubtree
            End If
        End If
        Return Nothing
    End Function

    '----------------------------------------------------------------------
    ' ConstructParameterTree () from  type name
    '-----------------------------------------------------------------------
    Public Shared Function ConstructParameterTree(ByVal iTypeName As String, _
                           ByVal iSortOrder As EnumParameterSortOrder) As WADcMDParam
        Debug.Assert(iTypeName <> String.Empty, C_USER_INFO_NODATA, "")
        ' Builds the same tree as the overload above, but the item tree comes straight from the
        ' type name. This overload never returns Nothing itself: the root group is created even
        ' when the tree has no children.
        Dim lItemxm As XmlNode = WADsMDItemMetaDataParameter.GetMDItemTree(iTypeName, iSortOrder)

        'Step 2
        'Create Item Level
        Dim lTreeDeepestSubtree As WADcMDParamGroup
        lTreeDeepestSubtree = New WADcMDParamGroup(iTypeName, Nothing)
        lTreeDeepestSubtree.SetChildLength(lItemxm.ChildNodes.Count)
        'Depending on cacheing, the node will be preparesd or not

        ' Search for Parameters/Groups on first level
        For Each lChild As XmlNode In lItemxm.ChildNodes
            If Not lChild.LocalName = "group" Then
                Dim lTreeChild As WADcMDParam

                lTreeChild = WADcMDParam.getMDParam(CType(lChild, XmlElement).GetAttribute(C_IXML_ATTR_X_NAME), iTypeName)
                lTreeDeepestSubtree.add(lTreeChild)
            Else
                ' Child  is a group
                Dim lGrp As WADcMDParam = New WADcMDParamGroup(CType(lChild, XmlElement).GetAttribute("GROUPNAME"), iTypeName)
                lTreeDeepestSubtree.add(lGrp)
                CType(lGrp, WADcMDParamGroup).SetChildLength(lChild.ChildNodes.Count)
                ' Search for Parameters in groups
                For Each lChild2 As XmlElement In lChild.ChildNodes
                    Dim lTreeChild As WADcMDParam

                    ' As above, members inside a group are keyed by the type name, so they resolve
                    ' to the same cached objects as top-level parameters with that name.
                    lTreeChild = WADcMDParam.getMDParam(lChild2.GetAttribute(C_IXML_ATTR_X_NAME), iTypeName)
                    CType(lGrp, WADcMDParamGroup).add(lTreeChild)
                Next
            End If
        Next
        Return lTreeDeepestSubtree
    End Function

#End Region


End Class 'WADcMDParam
