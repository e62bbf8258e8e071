' Builds parameter metadata objects from the catalogue held by WADcMetadata.
' WADcMDParamContext.constructMDParam looks a parameter up by name and copies its catalogue
' fields. An entry found under the parent, either a multi item or a parent parameter's child list,
' may then override the mandatory flag, caption and description. For choice, composite and list
' categories it also builds one child parameter per catalogue child through
' WADcMDParam.getMDParam. WADcMDParamGroup collects a group's children: SetChildLength must run
' before the add calls, which fill the slots in order.
Option Explicit On
Option Strict On
Imports dramevel.bi.et.WAD.WADConst
Imports BExCommon
Imports BExCommon.BExCommonHelper
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.appl.Log
Imports dramevel.bi.et.common.BExXMLServices

''' <summary>
''' Generate MDParam derived from Context
''' 
''' </summary>
''' <remarks></remarks>
Public Class WADcMDParamContext
    Inherits WADcMDParam
    ' the parameter overwrites the values

    Private mContextCaption As String
    Private mContextDescription As String
    Protected oParentName As String

    Public Overrides Function ToString() As String
        ' Wraps the base class output in an element whose name shows the parameter name and, after
        ' "[=:", the parent name.
        Return "<WADcMDParamContext name='" + oPARAMNAME + "[=:" + oParentName + "]'>" + MyBase.ToString + "</WADcMDParamContext>"
    End Function

    Public Overrides Function ToStringShort() As String
        Return "<WPC name='" + oPARAMNAME + "[=:" + oParentName + "]'>" + MyBase.ToStringShort + "</WPC>"
    End Function



    ''' <summary>
    ''' don't use the constructor => use static 
    ''' </summary>
    ''' <param name="iPAramname"></param>
    ''' <param name="iParentName"></param>
    ''' <remarks></remarks>
    Public Sub New(iPAramname As String, iParentName As String)
        ' Sets only the two names; all other fields are filled in by constructMDParam.
        oPARAMNAME = iPAramname
        oParentName = iParentName
    End Sub
    ''' <summary>
    ''' In VB a Nothing string compares equal to String.Empty, so both an empty and an unset context
    ''' caption fall back to the base caption.
    ''' </summary>
    Public Overrides ReadOnly Property Caption() As String
        Get
            If mContextCaption <> String.Empty Then
                Return mContextCaption
            Else
                Return MyBase.Caption
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property Description() As String
        Get
            ' Follows the same fallback rule as Caption: an empty or Nothing context description
            ' yields the base description.
            If mContextDescription <> String.Empty Then
                Return mContextDescription
            Else
                Return MyBase.Description
            End If

        End Get
    End Property

    ''' <summary>
    ''' overwrite value from Metadata
    ''' </summary>
    ''' <param name="iParamname"></param>
    ''' <param name="iParentName"></param>
    ''' <param name="iReferenceNode"></param>
    ''' <param name="iAlreadycalledBySelectorCheck"></param>
    ''' <returns></returns>
    ''' <remarks>the iItemTypeName derives from the corresponding item</remarks>
    Public Shared Overloads Function constructMDParamOverwrite(iParamname As String, iParentName As String, ByVal iReferenceNode As System.Xml.XmlElement, Optional ByVal iItemTypeName As String = Nothing, Optional ByVal iAlreadycalledBySelectorCheck As Boolean = False) As WADcMDParam
        ' A name missing from the catalogue gives Nothing, which is returned as it is.
        Dim _par As WADcMDParam = WADcMDParamContext.constructMDParam(iParamname, iParentName, iItemTypeName, iAlreadycalledBySelectorCheck)
        ' GetAttribute returns an empty string when the attribute is absent, so the HasAttribute
        ' test below is what separates an explicit value="" from no attribute at all.
        Dim _def As String = iReferenceNode.GetAttribute("value")
        If iReferenceNode.HasAttribute("value") AndAlso _par IsNot Nothing Then
            ' Both the parameter's DefaultValue and its catalogue entry's Value receive the
            ' attribute text, and both are left untouched when the attribute is missing.
            _par.DefaultValue = _def
            _par.fParamEntry.Value = _def
        End If
        Return _par
    End Function

    ''' <summary>
    ''' iItemTypeName only set for paramcontext
    ''' </summary>
    ''' <param name="iParamname"></param>
    ''' <param name="iParentName"></param>
    ''' <param name="iItemTypeName"></param>
    ''' <param name="iAlreadyCalledBySelectorCheck"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Overloads Function constructMDParam(iParamname As String, iParentName As String, Optional ByVal iItemTypeName As String = Nothing, Optional ByVal iAlreadyCalledBySelectorCheck As Boolean = False) As WADcMDParam
        Log.Push("BuildDTAMDParam:Start")
        Dim mMainparam As New WADcMDParamContext(iParamname, iParentName)

        ' If the name is not in the catalogue, the method returns Nothing before any other work is
        ' done, so callers must check the result.
        Dim mParamEntry As WADcMetadata.ParamEntry = WADcMetadata.getParameter(iParamname)
        Dim mParamChildEntry As WADcMetadata.ParamChildEntry


        If mParamEntry Is Nothing Then
            BExTrace.WriteLineADMIN("Parameter name: ", iParamname, " no present")
            Return Nothing
        End If

        mMainparam.fParamEntry = mParamEntry

        Debug.Assert(mParamEntry IsNot Nothing, "No information provided")

        ' These catalogue values are provisional: caption and description can still be replaced
        ' further down by a matching child entry of the parent.
        mMainparam.oCaption = mParamEntry.Caption
        ''Caption Text
        mMainparam.oDescription = mParamEntry.Description
        ''DescriptionText

        mMainparam.oParamCat = PSParameterSet.PARAMCAT.fromString(mParamEntry.ParamCat)
        ''MainCat
        mMainparam.oParamType = PSParameterSet.PARAMTYPE.fromString(mParamEntry.ParamType)
        ''ParamType
        mMainparam.oOD_Type = mParamEntry.OD_Type
        mMainparam.oF4TYPE = mParamEntry.F4Type
        ''F4Type
        mMainparam.oGROUPNAME = mParamEntry.Groupname
        ''GroupName
        mMainparam.oCHR_MAX_LEN = mParamEntry.CHR_MAX_LEN
        mMainparam.oDefaultVALUE = mParamEntry.Value
        mMainparam.oF1Help = mParamEntry.F1Help
        ' Runs only after the type, category, F4 and length fields have been copied onto
        ' mMainparam.
        WADcMDParam.ConstructDisplayType(mMainparam)
        '
        ' set the multi item specialization
        If WADcMetadata.hasMItem(iParentName) Then
            ' there is mitem
            Dim mMitem = WADcMetadata.getMItem(iParentName)

            ' Only the multi item's ItemParam list is searched, and the first entry whose
            ' ParamName matches wins.
            If mMitem.ItemParam IsNot Nothing Then
                For Each mParamChildEntryX As WADcMetadata.ParamChildEntry In mMitem.ItemParam
                    If mParamChildEntryX.ParamName = iParamname Then
                        mParamChildEntry = mParamChildEntryX
                        Exit For
                    End If
                Next
            End If
        ElseIf WADcMetadata.hasParameters(iParentName) Then
            ' these are the normal parameters
            Dim mParamEntryX = WADcMetadata.getParameter(iParentName)
            ' is the parent a list?
            ' then have to get the example from the children of the listparameter
            Debug.Assert(mParamEntryX.Children IsNot Nothing, "Bad Parent-Child relation in parameters" + vbNewLine + "Parent has no children: Parent=" + iParentName + vbNewLine + " presumed child: " + iParamname)
            ' Debug.Assert is removed from release builds, so this test is what prevents a parent
            ' without children from causing an error in the loop.
            If mParamEntryX.Children IsNot Nothing Then
                For Each mParamChildEntryX As WADcMetadata.ParamChildEntry In mParamEntryX.Children
                    If mParamChildEntryX.ParamName = iParamname Then
                        mParamChildEntry = mParamChildEntryX
                        Exit For
                    End If
                Next
            End If
        End If

        ' If no child entry was found, oMandatory keeps its default. If one was found, it becomes
        ' true only for the exact text "X"; any other value, including lowercase "x", gives false.
        If (mParamChildEntry IsNot Nothing) Then
            mMainparam.oMandatory = (mParamChildEntry.Mandatory = "X")   'this is a Mitem

            ' An empty child caption or description does not erase the catalogue text; only
            ' non-empty values override it.
            If mParamChildEntry.Caption <> String.Empty Then
                mMainparam.oCaption = mParamChildEntry.Caption

            End If
            If mParamChildEntry.Description <> String.Empty Then
                mMainparam.oDescription = mParamChildEntry.Description

            End If
        End If

        ' Process the processing related stuff
        ' common for list and choice
        If mMainparam.ParamCat Is PSParameterSet.PARAMCAT.CHOICE Or mMainparam.ParamCat Is PSParameterSet.PARAMCAT.COMPOSITE Or mMainparam.ParamCat Is PSParameterSet.PARAMCAT.ORDEREDLIST Or mMainparam.ParamCat Is PSParameterSet.PARAMCAT.UNORDEREDLIST Then

            ' Child parameters are built from this parameter's own catalogue children, not from
            ' the parent's.
            Dim mChildEntries = mParamEntry.Children

            ' An empty array is used instead of Nothing, so code that loops over the children sees
            ' zero elements rather than a null.
            If mChildEntries Is Nothing Then
                mMainparam.oChildParameters =
                    CType(System.Array.CreateInstance(GetType(WADcMDParam), 0), WADcMDParam())
            Else
                mMainparam.oChildParameters =
                    CType(System.Array.CreateInstance(GetType(WADcMDParam), mParamEntry.Children.Length), WADcMDParam())

            End If

            ' cnt walks the array in catalogue order. For example, three children fill slots 0, 1
            ' and 2 of an array of length 3.
            Dim cnt As Integer = 0

            If mChildEntries IsNot Nothing Then
                For Each mChildentry In mChildEntries
                    Dim mChildparamname As String = mChildentry.ParamName
                    ' Each child is built with this parameter's name as its parent, so the child's
                    ' caption override is found through the Children list of this parameter.
                    mMainparam.oChildParameters(cnt) = WADcMDParam.getMDParam(mChildparamname, iParamname, False)
                    cnt = cnt + 1
                Next
            Else
                ' Debug.Fail only acts in debug builds; in release builds the parameter is
                ' returned with its empty child array.
                Debug.Fail("WHY EMPTY" + iParamname)
                ' kann imemr noch vorkommen
            End If

        End If
        Return mMainparam

    End Function


    ''' <summary>
    ''' Pairs an XML element with its display order so that ArrayList.Sort can order the elements
    ''' through CompareTo.
    ''' </summary>
    Private Structure DO_Node
        Implements IComparable
        Friend Node As System.Xml.XmlElement
        Friend Displayorder As Integer
        Friend Sub New(iDO As Integer, iNode As System.Xml.XmlElement)
            Displayorder = iDO
            Node = iNode
        End Sub
        ''' <summary>
        ''' Sorts in ascending order. For example, if this node has order 5 and the other has 2, the
        ''' method returns 1, so this node goes after the other.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim lOther As DO_Node = CType(obj, DO_Node)
            If lOther.Displayorder = Displayorder Then
                Return 0
            ElseIf lOther.Displayorder < Displayorder Then
                Return 1
            Else
                Return -1
            End If

        End Function

    End Structure
    ''' <summary>
    ''' Reads the DISPLAYORDER child of each element as an integer, defaulting to 0, and returns the
    ''' elements sorted by it. ArrayList.Sort is not stable, so elements with equal order may not
    ''' keep their document order.
    ''' </summary>
    Private Shared Function SortNodeListByDisplayOrder(ByVal iNodeSet As System.Xml.XmlNodeList) As ArrayList
        Dim hsh As New ArrayList
        ' The loop casts every node to XmlElement, so the list must contain only elements.
        For Each lElement As System.Xml.XmlElement In iNodeSet
            hsh.Add(New DO_Node(BExXMLShared.ABAPXML.GetChildValueInt(lElement, "DISPLAYORDER", 0), lElement))
        Next
        hsh.Sort()
        Dim res As New ArrayList(hsh.Count)
        Dim lNode As DO_Node
        For Each nx In hsh
            lNode = CType(nx, DO_Node)
            res.Add(lNode.Node)
        Next
        Return res
    End Function

End Class


Public Class WADcMDParamGroup
    Inherits WADcMDParam
    Private oParentName As String
    Private mItemEntry As WADcMetadata.MItemEntry

    ''' <summary>
    ''' The description defaults to the group name. Caption and description come from the multi item
    ''' only when the name is not cDEFAULTPARAMNAME and appears in hshAllMItems; otherwise the
    ''' caption stays unset.
    ''' </summary>
    Friend Sub New(iGroupName As String, iParentName As String)
        oGROUPNAME = iGroupName
        oParentName = iParentName
        oDescription = iGroupName
        If cDEFAULTPARAMNAME <> iGroupName AndAlso WADcMetadata.hshAllMItems.ContainsKey(iGroupName) Then
            mItemEntry = WADcMetadata.getAllMItem(iGroupName)
            oCaption = mItemEntry.Caption
            oDescription = mItemEntry.Description
        Else
            Debug.Assert(False, "strange group " + iGroupName)
        End If
    End Sub
    ''' <summary>
    ''' Returns oCaption directly, with no fallback, so a group without a multi item entry has no
    ''' caption.
    ''' </summary>
    Public Overrides ReadOnly Property Caption() As String
        Get
            Return oCaption
        End Get
    End Property
    ''' <summary>
    ''' Must be called before add. It allocates the slots and resets the write position to 0.
    ''' </summary>
    Friend Sub SetChildLength(ByVal iLength As Integer)
        oChildParameters =
                CType(System.Array.CreateInstance(GetType(WADcMDParam), iLength), WADcMDParam())
        mPos = 0
    End Sub
    ''' <summary>
    ''' Fills slots in call order. For example, after SetChildLength(2), adding a and then b puts
    ''' them in slots 0 and 1 and leaves mPos at 2. A third add would fail the assert and then throw
    ''' an IndexOutOfRangeException from SetValue.
    ''' </summary>
    Friend Sub add(ByVal iWADcMDParam As WADcMDParam)
        Debug.Assert(Not oChildParameters Is Nothing, "No information provided")
        Debug.Assert(mPos < oChildParameters.Length, "No information provided")
        Me.ChildParameters.SetValue(iWADcMDParam, mPos)
        mPos += 1
    End Sub
    Public Overrides Function ToString() As String
        Return "<WADcMDParamGroup Group='" + oGROUPNAME + "[=:" + oParentName + "]'>" + MyBase.ToString + "</WADcMDParamGroup>"
    End Function

    ''' <summary>
    ''' The next free slot in oChildParameters; it is advanced only by add.
    ''' </summary>
    Private mPos As Integer = 0

    Public ReadOnly Property GroupName() As String
        Get
            Return oGROUPNAME

        End Get
    End Property
    Public Overrides ReadOnly Property DEBUGSTRING() As String
        Get
            ' The parent name may be Nothing, so SafeOut shows it as "(nothing)" instead.
            Return "GROUP:[" + oGROUPNAME + "[=:" + SafeOut(oParentName) + "]"
        End Get
    End Property
    Private Shared Function SafeOut(ByVal iStr As String) As String
        If iStr Is Nothing Then Return "(nothing)" Else Return iStr

    End Function

End Class

Public Class WADcParameterInstanceOrSet

End Class
