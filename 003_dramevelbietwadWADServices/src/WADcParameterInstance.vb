Imports System.Xml
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.wad.wadconst
Imports dramevel.bi.et.wad.wadconst.WADcMetadata
Imports Bex.Xlib.PS


Public Class WADcParameterInstance
    Inherits WADcParameterInstanceOrSet

#Region "Static Methods"

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Create a new Parameter Instance
    ''' </summary>
    ''' <param name="iNode">XmlElement: the Node to which I am attached. </param>
    ''' <param name="iWebTemplate">IWebTemplate: backpointer to the webtemplate to which
    '''       I belong. The Node is in this Webtemplate</param>
    ''' -----------------------------------------------------------------------------
    Shared Function createParameterInstance(ByVal iNode As XmlElement, ByRef iWebTemplate As IWebTemplate) As WADcParameterInstance
        '
        'Yet again, just go back to the enveloping parameterSet
        '
        Try
            ' Searches the parameter set of the enclosing BI context element for iNode. A
            ' missing set or any exception gives Nothing.
            Dim lParamSet As WADcParameterSet = WADcParameterSet.getParameterSet(WADsBIXDoc.GetBIContextElement(iNode, False), Nothing, iWebTemplate)
            If lParamSet Is Nothing Then Return Nothing
            createParameterInstance = lParamSet.getParameterInstanceOfChildNode(iNode)
        Catch lEx As Exception
            Log.Trace.Exception(lEx, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the ParameterInstance belonging to the given node in me or below me
    ''' </summary>
    Friend Function getParameterInstanceOfChildNode(ByVal iNode As XmlElement) As WADcParameterInstance
        ' Depth-first by node reference; the first match wins and empty child slots are
        ' skipped.
        If Node Is iNode Then Return Me
        For Each lWPI As WADcParameterInstance In ChildParams
            If lWPI IsNot Nothing Then
                Dim lFound As WADcParameterInstance = lWPI.getParameterInstanceOfChildNode(iNode)
                If lFound IsNot Nothing Then
                    Return lFound
                End If
            End If
        Next
        Return Nothing
    End Function

#End Region

#Region "Members"
    Friend Const cMAXCOLLECTIONINDEX As Integer = 50

    Private oMD As WADcMDParam            ' my MetaData
    Friend fPrevNode As XmlElement        ' My previous Value

    Private mValueKeySet As WADKeyValueSet
    Friend fHugeCollection As Boolean = False       ' This is a collection for which I assume it has to many lines to present them all in the treeview
    Private mChildParams As New ArrayList
    Private mParentParam As WADcParameterInstanceOrSet   ' backpointer to my parent Param
    Private pNode As XmlElement
    Public Event DetachParameterInstance(ByVal iSender As Object, ByVal eEventArgs As WADcParameterInstanceEventArgs) ' raised by every paramterInstance when it detaches
    Public Event ExchangeParameterInstance(ByVal iSender As Object, ByVal eEventArgs As WADcParameterInstanceEventArgs) ' raised when a sample row is replaced by a new row

#End Region

#Region "Properties behind REsource Queries in here?"
    Public ReadOnly Property MDParam() As WADcMDParam
        Get
            Return oMD
        End Get
    End Property
#End Region

#Region "Properties Directly related to Members"
    ''' <summary>
    ''' Get or SET node.
    ''' The Node is the in the webTemplate document, that corresponds to this
    ''' ParameterInstance. It is Nothing, if:
    ''' - the paramterInstance is derived from a collection and contains default values at 
    '''   the time of deriviation (in collections with NO
    '''   Then no node is created untill the node has to have actual values, e.g. 
    '''   directFieldsVisible     Then I exist as non-default-Parameters from the start
    ''' - the webTemplate parsed has no value for the Parameter <br/>
    ''' Do not just delete a node. If a Node is detached, so is the ParameterInstance and
    ''' all its children and no ValueHandling shall ever happen again.
    ''' Views should detach their subtrees.
    ''' </summary>
    Public Property Node() As XmlElement
        Get
            Return pNode
        End Get
        Set(ByVal value As XmlElement)
            pNode = value
        End Set
    End Property

    Public ReadOnly Property PreviousNode() As XmlElement
        Get
            Return fPrevNode
        End Get
    End Property

    Public Property ValueKeySet() As WADKeyValueSet
        Get
            Return mValueKeySet
        End Get
        Set(ByVal Value As WADKeyValueSet)
            mValueKeySet = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows, not Overrides: a call through an Object reference gets Object.ToString, not
    ''' this.
    ''' </summary>
    Public Shadows Function ToString() As String
        Dim ls As String = "<" & Me.GetType.Name & ">" & DEBUGSTRING

        If MDParam IsNot Nothing Then
            ls += "<MDPARAM>" & MDParam.ToStringShort & "</MDPARAM>" & vbCrLf
        Else
            ls += "<MDPARAM>NULL</MDPARAM>" & vbCrLf
        End If

        'parent is full paramterInstanceOrSet -1 deep recursion
        If mParentParam Is Nothing Then
            ls += "<parentParam>NULL</parentParam>"
        Else
            ls += "<parentParam>"
            ' The parent is shown by its short debug string only; a full ToString of the
            ' parent would list this instance again and recurse without end.
            If TypeOf (mParentParam) Is WADcParameterInstance Then
                ls += CType(mParentParam, WADcParameterInstance).DEBUGSTRING
            ElseIf TypeOf (mParentParam) Is WADcParameterSet Then
                ls += "parameterSet"
            End If
            ls += "</parentParam>"
        End If


        OutXML(ls, "node", Node)
        OutXML(ls, "PreviousNode", PreviousNode)
        If mChildParams Is Nothing Then
            ls += "<childrenNULL/>"
        Else
            Dim lWPI As WADcParameterInstance
            Dim lIndex As Integer
            ls += "<children count=""" & mChildParams.Count.ToString & """>" & vbCrLf
            lIndex = 0
            For Each lWPI In mChildParams
                lIndex += 1
                ls += "<child index=""" & lIndex.ToString & """>" & vbCrLf
                If lWPI Is Nothing Then
                    ls += "NULL"
                Else
                    ls += lWPI.ToString
                End If
                ls += "</child>"
            Next
            ls += "</children>"
        End If
        ls += "</" & Me.GetType.Name & ">"
        Return ls
    End Function

    Private Sub OutXML(ByRef ls As String, ByVal label As String, ByVal ixml As XmlElement)
        ls += "<" & label & ">"
        If ixml Is Nothing Then
            ls += "NULL"
        Else
            ls += ixml.OuterXml & vbCrLf
        End If
        ls += "</" & label & ">"
    End Sub

#End Region

#Region "Children"

    Public ReadOnly Property ChildParams() As ArrayList
        Get
            Return mChildParams
        End Get
    End Property

    Public ReadOnly Property ChildParamsCount() As Integer
        Get
            If mChildParams Is Nothing Then
                Return 0
            End If
            Return mChildParams.Count
        End Get
    End Property


    Public ReadOnly Property HasVisibleChildren() As Boolean
        Get
            If ChildParamsCount = 0 Then
                Return False
            End If
            Dim lWPI As Object
            For Each lWPI In mChildParams
                Dim lmdp As WADcMDParam
                lmdp = CType(lWPI, WADcParameterInstance).MDParam
                Try
                    ' IsNot compares references, so a child counts as visible unless its type
                    ' is that exact scHIDDEN instance. A child without MDParam throws here, is
                    ' traced and is treated as not visible.
                    If lmdp.ParamType IsNot PSParameterSet.PARAMTYPE.scHIDDEN Then
                        Return True
                    End If
                Catch ex As Exception
                    Log.Trace.Exception(ex, "All Parameters should have MDParam")
                End Try
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Properties for paramInstance in huge collections
    ''' </summary>
    Public ReadOnly Property IsHugeCollection() As Boolean
        Get
            Return fHugeCollection
        End Get
    End Property


    '****************************************************************
    ' Properties for paramInstance in horizontal composite line
    '****************************************************************

    Public ReadOnly Property isHorizontalCompositeLine() As Boolean
        Get
            If Not MDParam.isComposite Then Return False
            ' Classified as neither field nor root.
            Select Case ClassifyAttributeDisplay(False, False)
                Case WADcMDParam.EnumAttributeDisplayCategory.CompositeDirectHorizontal
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

#End Region

#Region "VisibleChildren"
    'Logic about what of "the world" is visible
    ''' <summary>
    ''' The children that the rest of the world sees (mostly for supressed choicetrees)
    ''' </summary>
    Public ReadOnly Property VisibleChildParams() As ArrayList
        Get
            ' A choice exposes at most its active branch; other types expose the live child
            ' list, not a copy.
            If MDParam.isChoice Then
                Dim lVisibleChildren As New ArrayList(1)
                If getActiveChoiceChild() Is Nothing Then
                    Return lVisibleChildren
                Else
                    lVisibleChildren.Add(getActiveChoiceChild())
                    Return lVisibleChildren
                End If
            Else
                Return mChildParams
            End If
        End Get
    End Property

    ''' <summary>
    ''' uses the value to determine the current chosen child
    ''' or return nithing 
    ''' </summary>
    Private Function getActiveChoiceChild() As WADcParameterInstance
        'NR: there is a problem with "value" when no value is set at all
        Dim lValue As String = Value    'NVR
        ' Fallback order for the chosen branch: current value, then previous value, then the
        ' metadata default. "%NV%" and "%NM%" mean not set at each step.
        If lValue = "%NV%" Or lValue = "%NM%" Then
            lValue = PrevValue
            If lValue = "%NV%" Or lValue = "%NM%" Then
                lValue = MDParam.DefaultValue
            End If
        End If

        If MDParam.ParamType Is PSParameterSet.PARAMTYPE.BOOLEAN Then
            ' A boolean choice has one branch: "X" or "true" in any case selects child 0, and
            ' anything else selects none. The empty check comes first because Nothing equals
            ' "" in VB string comparisons and must not reach ToLower.
            If (lValue = "X") OrElse (lValue <> String.Empty AndAlso lValue.ToLower = "true") Then
                Return mChildParams.Item(0)
            Else
                Return Nothing
            End If
        End If


        ' The value is upper-cased before comparing, so a child's ParamName only matches when
        ' stored in upper case. Example: value "table" selects the child named "TABLE".
        lValue = lValue.ToUpper
        Dim lWPI As WADcParameterInstance
        For Each lWPI In mChildParams
            If lWPI.ParamName = lValue Then
                Return lWPI
            End If
        Next
        ' An unknown value is logged and child 0 is returned, so a choice always shows some
        ' branch.
        BExTrace.WriteLineADMIN("Illegal Value for ", DEBUGSTRING, "value = " + lValue)
        Return mChildParams.Item(0)
    End Function

#End Region

#Region " children management "
    Private Sub mChildParamsAdd(ByVal iWPCI As WADcParameterInstance)
        mChildParams.Add(iWPCI)
        AlignIndexStartingAt(mChildParams.Count - 1)
    End Sub

    Private Sub mChildParamsInsert(ByVal iIndex As Integer, ByVal iWPCI As WADcParameterInstance)
        mChildParams.Insert(iIndex, iWPCI)
        AlignIndexStartingAt(iIndex)
    End Sub


    Private Sub mChildParamsRemoveClearingNode(ByVal iWPCI As WADcParameterInstance)
        Dim lIndex As Integer = mChildParams.IndexOf(iWPCI)
        mChildParamsRemoveAt(lIndex, iWPCI, True)
    End Sub

    Private Sub mChildParamsRemoveAtClearingNode(ByVal iIndex As Integer)
        Dim lWPI As WADcParameterInstance = mChildParams.Item(iIndex)
        mChildParamsRemoveAt(iIndex, lWPI, True)
    End Sub

    Private Sub mChildParamsRemoveAt(ByVal iIndex As Integer, ByVal iWPCI As WADcParameterInstance, ByVal iClearingNode As Boolean)
        ' iIndex and iWPCI must refer to the same row.
        Log.Debug.Assert(mChildParams.IndexOf(iWPCI) = iIndex, "No information provided", "")
        ' Moves pass False so the row keeps its XML node; only deletions take the node out of
        ' the document.
        If iClearingNode Then
            If iWPCI.Node IsNot Nothing Then
                If iWPCI.Node.ParentNode IsNot Nothing Then
                    iWPCI.Node.ParentNode.RemoveChild(iWPCI.Node)
                End If
            End If
        End If
        mChildParams.RemoveAt(iIndex)
        AlignIndexStartingAt(iIndex)
    End Sub

    Private Sub AlignIndexStartingAt(ByVal iIndex As Integer)
        ' Only collection rows carry an index attribute, and it must equal the row's list
        ' position. Renumbering runs from iIndex to the end: after removing row 2 of rows 0..4
        ' the former rows 3 and 4 become 2 and 3. Rows without node are skipped by forceIndex.
        If MDParam.isCollection Then
            For lIndex As Integer = iIndex To mChildParams.Count - 1
                CType(mChildParams.Item(lIndex), WADcParameterInstance).forceIndex(lIndex)
            Next
        End If
    End Sub

#End Region

#Region "Readonly Properties (Simple)"
    Public ReadOnly Property ParamName() As String
        Get
            Return MDParam.ParamName
        End Get
    End Property

    Public ReadOnly Property isHidden() As Boolean
        Get
            Return PARAMTYPE Is PSParameterSet.PARAMTYPE.scHIDDEN
        End Get
    End Property


    Public Overridable ReadOnly Property ExpansionKey() As String
        Get
            If TypeOf (MDParam) Is WADcMDParamGroup Then
                Return CType(MDParam, WADcMDParamGroup).GroupName
            Else
                Return MDParam.ParamName
            End If
        End Get
    End Property

    Public ReadOnly Property ContextNode() As XmlElement
        Get
            ' Walks up until an ancestor owns a node and takes that node's BI context element.
            ' In that case the parent must be a WADcParameterInstance.
            If Node Is Nothing Then
                Debug.Assert(Not mParentParam Is Nothing, "No parent for Param with MD (NIY!)")
                Return CType(mParentParam, WADcParameterInstance).ContextNode
            Else
                Return WADsBIXDoc.GetBIContextElement(Node, False)
            End If
        End Get
    End Property


    Public Function getParamXPathBelowContext() As String
        If mParentParam Is Nothing Then
            Return getThisXPathStep()
        ElseIf TypeOf mParentParam Is WADcParameterInstance Then
            ' Alternate
            Return CType(mParentParam, WADcParameterInstance).getParamXPathBelowContext & "/" & getThisXPathStep()
        ElseIf TypeOf mParentParam Is WADcParameterSet Then
            Return getThisXPathStep()
        Else
            Return getThisXPathStep()
        End If
    End Function

    Public Function getCompactParamXPathBelowContext() As String
        ' Unnamed parameters contribute nothing, and a child of an unnamed parent starts the
        ' path itself, so no leading "/" appears. Example: LIST[2]/FIELD.
        If ParamName = String.Empty Then
            Return ""
        ElseIf mParentParam Is Nothing Then
            Return getThisCompactXPathStep()
        ElseIf TypeOf mParentParam Is WADcParameterInstance Then
            ' Alternate
            If CType(mParentParam, WADcParameterInstance).ParamName = String.Empty Then
                Return getThisCompactXPathStep()
            Else
                Return CType(mParentParam, WADcParameterInstance).getCompactParamXPathBelowContext & "/" & getThisCompactXPathStep()
            End If
        ElseIf TypeOf mParentParam Is WADcParameterSet Then
            Return getThisCompactXPathStep()
        Else
            Return getThisCompactXPathStep()
        End If
    End Function

    Public Function getUniqueTreePositionBelowContext() As String
        If mParentParam Is Nothing Then
            Return getThisUniqueTreePosition()
        ElseIf TypeOf mParentParam Is WADcParameterInstance Then
            Return CType(mParentParam, WADcParameterInstance).getUniqueTreePositionBelowContext & "/" & getThisUniqueTreePosition()
        ElseIf TypeOf mParentParam Is WADcParameterSet Then
            Return getThisUniqueTreePosition()
        Else
            Return getThisUniqueTreePosition()
        End If
    End Function

    Private Function getThisXPathStep() As String
        If mParentParam IsNot Nothing Then
            If TypeOf (mParentParam) Is WADcParameterInstance Then
                If CType(mParentParam, WADcParameterInstance).MDParam.isCollection Then
                    ' The index here is the list position, where the sample row counts as 0.
                    ' Example: row ROW at position 2 of collection LIST gives
                    ' bi:param[@name="LIST"]/bi:param[@name="ROW" and @index="2"].
                    Return "bi:param[@name=""" & ParamName & """ and @index=""" & getIndex() & """]"
                End If
            End If
        End If
        Return "bi:param[@name=""" & ParamName & """]"
    End Function

    Private Function getXPathIndex() As Integer
        ' The stored index attribute is used, and an unparsable one falls back to list
        ' position + 1. Without node or attribute the function returns 0, the Integer default.
        If Node IsNot Nothing Then
            If Node.GetAttribute("index") <> String.Empty Then
                Return BExTextServices.ParseIntSafe(Node.GetAttribute("index"), getIndex() + 1)
            End If
        End If
    End Function


    Private Function getThisCompactXPathStep() As String
        If mParentParam IsNot Nothing Then
            If TypeOf (mParentParam) Is WADcParameterInstance Then
                If CType(mParentParam, WADcParameterInstance).MDParam.isCollection Then
                    Return ParamName & "[" & getXPathIndex() & "]"
                End If
            End If
        End If
        Return ParamName
    End Function

    Private Function getThisUniqueTreePosition() As String
        If mParentParam IsNot Nothing Then
            If TypeOf (mParentParam) Is WADcParameterInstance Then
                If CType(mParentParam, WADcParameterInstance).MDParam.isCollection Then
                    ' Example: "x/x_i2_/x" for a field inside row 2 of a collection.
                    Return "x_i" & getIndex().ToString & "_"
                End If
            End If
        End If
        Return "x"
    End Function

    Public ReadOnly Property IsNonParam() As Boolean
        Get
            Return Not TypeOf (MDParam) Is WADcMDParamContext
        End Get
    End Property

    Public ReadOnly Property getUniqueTreePosition() As String
        Get
            Return getUniqueTreePositionBelowContext()
        End Get
    End Property


    Public ReadOnly Property hasValue() As Boolean
        Get
            ' Also True for a stored "%NV%" written by setValue with iIndetermined set.
            Return Node IsNot Nothing AndAlso Node.HasAttribute("value")
        End Get
    End Property


    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            ' Read-only is inherited from any parent instance; otherwise only RWIPurge
            ' parameters in a library-item context are read-only.
            If mParentParam IsNot Nothing And TypeOf (mParentParam) Is WADcParameterInstance AndAlso CType(mParentParam, WADcParameterInstance).IsReadOnly Then
                Return True
            End If
            If mParentParam IsNot Nothing And TypeOf (mParentParam) Is WADcParameterSet Then
                Log.Debug.Fail("", "")
            End If

            If MDParam Is Nothing Then
                Return False
            End If
            Return MDParam.RWIPurge AndAlso IsLibItemParameterSet
        End Get
    End Property

    Private ReadOnly Property IsLibItemParameterSet() As Boolean
        Get
            Dim lContextNode As XmlElement = ContextNode
            Log.Debug.Assert(lContextNode IsNot Nothing, "No information provided", "")
            ' Any non-empty islibitem attribute counts.
            Return lContextNode.GetAttribute("islibitem") <> String.Empty
        End Get
    End Property
#End Region

#Region "Value Related Read only"
    '  IF the value did not get set as a valid mandatory Vor NV anyhow
    '       - NOVALUE is changed to NoVALUE CHANGED 
    '       - MANDATORY is changed to REMOVED NV
    '       - daheer: the "non-default-selected" values do not have a prevNode and return "%NV" twice 
    '                 which is fine. Then all defaultlines are without node, and then prevnode is nothing => MD.Default
    ' The value on WebTemplate is 
    '   - no PrevNode => MD.Default
    '   - NM => MANDATORY   => typed NV if field typed, M if List typed
    '   - NV => NOVALUE     => typed NV 


    Public ReadOnly Property IndeterminedText() As String
        Get
            ' Without a previous node the fixed no-value text is used; otherwise the no-value
            ' text is built from the previous value.
            If PreviousNode Is Nothing Then
                Return GlobalConst.cNOVALUEFixText
            Else
                Return GlobalConst.cNoValueText(PreviousNode.GetAttribute("value"))
            End If
        End Get
    End Property

    Public Sub SetValueXML(ByVal iValueXML As String)
        'Note: Setting it NOT on the sampleRow, but on the next possible "real" node
        Dim lNode As XmlElement = AssureNodeCreated()

        'Value is clean or NV: empty the node
        Dim lDoc As New BExXMLServices.BExXMLDoc

        'General problem one possibility: leave node as it is (this treats it like value
        If iValueXML = String.Empty OrElse iValueXML = "%NV%" Then
            ' The node is created even when only clearing. Empty input or "%NV%" removes all
            ' child content but keeps the node and its attributes.
            BExXMLServices.BExXMLShared.removeAllChildren(lNode)
            Return
        End If
        Try
            lDoc.LoadXml(iValueXML)
        Catch ex As Exception
            Log.Debug.Exception("Not XML in SetValueXML", ex)
            Return
        End Try

        ' Existing content is replaced, never merged.
        BExXMLServices.BExXMLShared.removeAllChildren(lNode)

        ' ImportNode copies the parsed element into the template's document;
        ' XmlNode.AppendChild rejects a node owned by another document.
        Dim lnewNode As XmlNode = lNode.OwnerDocument.ImportNode(lDoc.DocumentElement, True)
        lNode.AppendChild(lnewNode)
    End Sub

    Public ReadOnly Property ValueXML() As String
        Get
            'REturn the current value or if no value can be found, the value it would 
            If Node Is Nothing Then
                Return ""
            Else
                Return Node.InnerXml
            End If
        End Get
    End Property

    ''' <summary>
    ''' This is the value in OLAP notation as text (entity encode not escaped)
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' This is the value as free text (not the dataType) but in the OLAP-value-syntax.
    ''' so the values may be XML entity-encoded , but there may NOT be smybols (<,>,&) in 
    ''' this string. This also means that some Stuff has to happen when this value is read.
    ''' Too look at a node just to get a value when this is actually called does not work.
    ''' </remarks>
    Public Property Value() As String
        Get
            ' Without a node the value is a sentinel. Mandatory parameters with F4TYPE "LI"
            ' give "%NV%", other mandatory ones "%NM%", all others "%NV%".
            If Node Is Nothing Then
                If MDParam.MANDATORY Then
                    If MDParam.F4TYPE = "LI" Then
                        Return "%NV%"
                    Else
                        Return "%NM%"
                    End If
                Else
                    Return "%NV%"
                End If
            Else
                ' For text and complex-button parameters Value is a display string; writing it
                ' back through the setter would store that string.
                If MDParam.DisplayType = WADcMDParam.ENUMTypeName.TEXT Then
                    Return MakeVisibleTextString(Node)
                ElseIf MDParam.DisplayType = WADcMDParam.ENUMTypeName.COMPLEXBUTTON Then

                    Select Case MDParam.ParamType.ToString()
                        Case "URL", "URN"
                            Return "URI: " & Node.GetAttribute("value")
                        Case "COMMAND"
                            ' A single <command> child shows its type; zero or several
                            ' children show the plural label.
                            If Node IsNot Nothing AndAlso _
                                Node.FirstChild IsNot Nothing AndAlso _
                                Node.FirstChild.LocalName = "command" AndAlso _
                                Node.ChildNodes.Count = 1 Then

                                Return WADR3Text.WADText("035", "Command") & ": " & CType(Node.FirstChild, XmlElement).GetAttribute("type")  ' Command:REACT (optional cmdType?)
                            Else
                                Return WADR3Text.WADText("028", "Commands") ' Commands
                            End If
                        Case Else

                            'Return start of inner XML, where inner XML should look as follows for Value-HLink and not happen 
                            '        <command value="" type="" />
                            Return Node.GetAttribute("value")
                    End Select
                Else
                    ' A node without a value attribute reports "%NV%", the same as a missing
                    ' node.
                    If Node.HasAttribute("value") Then
                        Return Node.GetAttribute("value")
                    Else
                        Return "%NV%"
                    End If
                End If

            End If
        End Get
        Set(ByVal Value As String)
            ' Needs Node to be set; unlike setValue this does not create the node and leaves
            ' path and text untouched.
            Node.SetAttribute("value", Value)
        End Set
    End Property

    Private Shared Function MakeVisibleTextString(ByVal iNode As XmlElement) As String
        Dim lResult As String

        ' Precedence for a <text> child: an own value attribute, then localkey in braces, then
        ' bextextkey in square brackets, then program-key in parentheses, else the value with
        ' a trace.
        If iNode IsNot Nothing AndAlso iNode.FirstChild IsNot Nothing AndAlso iNode.FirstChild.LocalName = "text" Then
            If iNode.HasAttribute("value") Then
                ' CRLF is replaced before lone CR and LF, so one line break becomes one space:
                ' "a" CRLF "b" gives "a b", not "a  b".
                lResult = iNode.GetAttribute("value").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
            ElseIf CType(iNode.FirstChild, XmlElement).HasAttribute("localkey") Then
                lResult = WADR3Text.WADText("736", "Text") & ": {" & CType(iNode.FirstChild, XmlElement).GetAttribute("localkey") & "}"
            ElseIf CType(iNode.FirstChild, XmlElement).HasAttribute("bextextkey") Then
                lResult = WADR3Text.WADText("736", "Text") & ": [" & CType(iNode.FirstChild, XmlElement).GetAttribute("bextextkey") & "]"
            ElseIf CType(iNode.FirstChild, XmlElement).HasAttribute("program") AndAlso CType(iNode.FirstChild, XmlElement).HasAttribute("key") Then
                lResult = WADR3Text.WADText("736", "Text") & ": (" & CType(iNode.FirstChild, XmlElement).GetAttribute("program") & "-" & CType(iNode.FirstChild, XmlElement).GetAttribute("key") & ")"
            Else
                Log.Trace.Fail("Unknown BI-text tag. Visualized value will eb set to default", "")
                lResult = WADR3Text.WADText("736", "Text") & ": " & iNode.GetAttribute("value")
            End If
        Else
            'set from serverside, therefore never more than one line 
            lResult = iNode.GetAttribute("value").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' This is the previous Value in OLAP notation as text (entity encode not escaped)
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' This is the value as free text (not the dataType) but in the OLAP-value-syntax.
    ''' so the values may be XML entity-encoded , but there may NOT be smybols (<,>,&) in 
    ''' this string. This also means that some Stuff has to happen when this value is read.
    ''' Too look at a node just to get a value when this is actually called does not work.
    ''' </remarks>
    Public ReadOnly Property PrevValue() As String
        Get
            ' Without a previous node only atomic and choice parameters fall back to the
            ' metadata default; others report "%NV%".
            If PreviousNode Is Nothing Then
                If MDParam.isAtomic Or MDParam.isChoice Then
                    Return MDParam.DefaultValue
                Else
                    'For now: Default only for atomics
                    Return "%NV%"
                End If
            Else
                Return PreviousNode.GetAttribute("value")
            End If
        End Get
    End Property

    Public ReadOnly Property PrevValueText() As String
        Get
            Return PrevValueDescription()
        End Get
    End Property

    ''' <summary>
    ''' This is the boolean which is somehow a synopsis for the previous three succinctly
    ''' </summary>
    ''' <remarks>
    ''' There is a problem with the other ValueProperties when things are not determined
    ''' Whe they are needed (neew?). No more time now.
    ''' </remarks>
    Public ReadOnly Property IsDifferent() As Boolean
        Get
            ' Sentinels compare as plain strings. Example: an atomic parameter with neither
            ' node nor previous node has Value "%NV%" and PrevValue equal to its default, so
            ' it counts as different unless the default is "%NV%".
            Return Value <> PrevValue
        End Get
    End Property

    Public ReadOnly Property IsNotSet() As Boolean
        Get
            Return Value = "%NV%" OrElse Value = "%NM%"
        End Get
    End Property
#End Region


#Region "GUI-only Properties"
    Public ReadOnly Property LabelText() As String
        Get
            If PubSettings.AppSettings.BoolTechNameMode Then
                Return MDParam.ParamName
            Else
                Return MDParam.Caption
            End If
        End Get
    End Property


    Public ReadOnly Property LabelDescription() As String
        Get
            If PubSettings.AppSettings.BoolTechNameMode Then
                Return MDParam.Caption & " (" & MDParam.Description & ")"
            Else
                Return MDParam.Description
            End If
        End Get
    End Property

    ' Other GUI-Only Stuff
    Public ReadOnly Property ValueText(Optional ByVal iTreatQMQMAsNoValue As Boolean = False) As String
        Get
            Return ValueDescription(iTreatQMQMAsNoValue)
        End Get
    End Property


    Private Function PrevValueDescription() As String
        PrevValueDescription = Me.PrevValue
    End Function
#End Region

#Region "GUI-only Read only"
    Public ReadOnly Property ValueDescription(Optional ByVal iTreatQMQMasNoValue As Boolean = False) As String
        Get

            ' "??" counts as unset only when iTreatQMQMasNoValue is True.
            If Value = "%NV%" OrElse _
          Value = "%NM%" OrElse _
          (Value = "??" AndAlso iTreatQMQMasNoValue) Then
                'value is not actually set, so use PrevValue
                If (PrevValue <> "%NV%" AndAlso _
                PrevValue <> "%NM%") OrElse _
                (Value = "??" AndAlso iTreatQMQMasNoValue) Then
                    ' An unset value is described through the previous value; when the
                    ' previous value is itself a sentinel, a fixed no-value or mandatory text
                    ' is used.
                    Return GlobalConst.cNoValueText(PrevValueDescription)
                ElseIf PrevValue = "%NV%" Then
                    Return GlobalConst.cNOVALUEFixText
                ElseIf PrevValue = "%NM%" Then
                    Return GlobalConst.cMANDATORYFixText
                Else
                    'It can only be NV in the editFields if the text is set from the prevNode
                    Return GlobalConst.cNOVALUEFixText
                End If
            End If


            ' For F4TYPE "LI" the caption of the matching value entry wins over the stored
            ' text.
            If Me.MDParam.F4TYPE = "LI" Then
                Dim ltxt As WADcMetadata.ParamValueEntry
                ltxt = Me.MDParam.GetParamValueEntry(Me.Value)
                If ltxt IsNot Nothing Then
                    Return ltxt.Caption
                End If
            End If
            If Not Node Is Nothing Then
                ' GetAttribute returns "" for a missing attribute, so a node with a value but
                ' no text attribute is described as an empty string.
                Return Node.GetAttribute("text")
            Else
                Return Value
            End If
        End Get
    End Property
#End Region


#Region "Missing Function"
    '
    '   Maxlength
    '
    Public ReadOnly Property MaxLength() As Integer
        Get
            ' A failing metadata access gives 0 instead of an exception; isOpenDialog and
            ' OD_Type likewise give False and Nothing.
            Try
                Return MDParam.CHR_MAX_LEN
            Catch lEx As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' ISOpenDialog
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property isOpenDialog() As Boolean
        Get
            Try
                Return MDParam.F4TYPE = "OD"
            Catch lex As Exception
                Log.Debug.Fail("Illegal Access? ", "")
                Log.Debug.Exception(" bad Access to IsOpenDialog" & DEBUGSTRING, lex)
            End Try
            Return False
        End Get
    End Property

    'Test for ODtype
    Public ReadOnly Property OD_Type() As String
        Get
            Try
                Return MDParam.OD_Type
            Catch lex As Exception
                Log.Debug.Fail("Illegal Access? ", "")
                Log.Debug.Exception("bad access to OD_TYPE" + DEBUGSTRING, lex)
            End Try
            Return Nothing
        End Get
    End Property

    '
    ' ParameterExplanation
    '
    Public ReadOnly Property ParameterExplanation() As String
        Get
            ' Without a name the bracketed part is left out.
            If ParamName Is Nothing OrElse ParamName.Length = 0 Then
                Return LabelText & ": " & LabelDescription
            Else
                Return LabelText & " [" & ParamName & "]: " & LabelDescription
            End If
        End Get
    End Property

#End Region

#Region "Debug / Trace"
    Public ReadOnly Property DEBUGSTRING() As String
        Get
            Dim lIndex As Integer = getIndex()
            Return "<WPI name='" & SafeOut(ParamName) & "' idx='" & lIndex.ToString & "' Displaytype='" & MDParam.DEBUGSTRING & "'><node>" & SafeOutOuterXML(Node) & "</node></WPI>"
        End Get
    End Property

    Private Function getIndex() As Integer
        ' -2 for a parameter without parent and -1 when it is not in the parent's list. For a
        ' parameter set parent the failure is logged and 0, the Integer default, is returned.
        If mParentParam Is Nothing Then
            Return -2
        ElseIf TypeOf mParentParam Is WADcParameterInstance Then
            Return CType(mParentParam, WADcParameterInstance).ChildParams.IndexOf(Me)
        ElseIf TypeOf mParentParam Is WADcParameterSet Then
            Log.Debug.Fail("", "")
        End If
    End Function

    Private Shared Function SafeOut(ByVal iStr As String) As String
        If iStr Is Nothing Then
            Return "NULL"
        Else
            Return iStr
        End If
    End Function

    Private Shared Function SafeOutOuterXML(ByVal iStr As XmlElement) As String
        If iStr Is Nothing Then
            Return "NULL"
        Else
            Return iStr.OuterXml
        End If
    End Function
#End Region

#Region "Temporary GUI-Only"
    '
    '   ButtonMoreVHIconIndex
    '
    Public ReadOnly Property ButtonMoreVHIconIndex() As Integer
        Get
            ' A DDDYN display type takes precedence over the parameter type.
            If MDParam.DisplayType = WADcMDParam.ENUMTypeName.DDDYN Then
                Return 551
            End If

            Select Case MDParam.ParamType.ToString()
                Case "URL", "URN"
                    'the url icon.
                    Return 145
                Case "COMMAND"
                    Return Resources.WADImages.IconIndex_bicommand
                Case "TEXT"
                    Return Resources.WADImages.IconIndex_bitext
                Case "COLOR"
                    Return 555
                Case "RAW", "OPAQUEXML"
                    'now build the proper glyph for composite collection
                    Select Case MDParam.ParamCat.ToString
                        Case "CC"
                            Return 471
                        Case "MC"
                            Return 552
                        Case Else
                            Return 491
                    End Select
                Case Else
                    Return 554
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Accessor for MDPARAM 
    ''' </summary>
    Public ReadOnly Property PARAMTYPE() As PSParameterSet.PARAMTYPE
        Get
            Return MDParam.ParamType
        End Get
    End Property

    ''' <summary>
    ''' returns the label for the "Add a composite line"-Link
    ''' </summary>
    Public ReadOnly Property LabelMoreString() As String
        Get
            Dim tCommand As String
            Dim lParamCat As String = MDParam.ParamCat.ToString

            Select Case lParamCat.ToUpper
                Case "CO"
                    tCommand = "Composite ..."
                Case "OL", "UL"
                    tCommand = "Collection ..."
                Case Else
                    ' Unknown categories show the category code itself.
                    tCommand = lParamCat  'it is a default value if command cannot be understood
            End Select

            Return tCommand

        End Get
    End Property

#End Region

#Region "Display Classification"
    ''' <summary>
    ''' Classifies how this parameter instance is to be displayed
    ''' </summary>
    Public Function ClassifyAttributeDisplay(ByVal iAsField As Boolean, Optional ByVal iAsRoot As Boolean = False) As WADcMDParam.EnumAttributeDisplayCategory
        ' The order of checks matters: non-params first, then TECHMASK as hidden unless
        ' UnhideHidden is set, then atomics, then composite collections before plain lists of
        ' the same category. iAsRoot wins over iAsField.
        Dim lWPI As WADcParameterInstance = Me
        Dim lParentIsCollection As Boolean = False
        If TypeOf mParentParam Is WADcParameterInstance Then
            lParentIsCollection = CType(mParentParam, WADcParameterInstance).MDParam.isCollection
        Else
            lParentIsCollection = False
        End If

        If lWPI.IsNonParam Then
            Return WADcMDParam.EnumAttributeDisplayCategory.CompositeDirectVertical
        ElseIf lWPI.MDParam.DisplayType = WADcMDParam.ENUMTypeName.TECHMASK AndAlso Not PubSettings.AppSettings.UnhideHidden Then
            Return WADcMDParam.EnumAttributeDisplayCategory.Hidden
        ElseIf lWPI.MDParam.isAtomic Then
            Return WADcMDParam.EnumAttributeDisplayCategory.Simple
        ElseIf lWPI.MDParam.ParamCat Is PSParameterSet.PARAMCAT.ORDEREDLIST AndAlso lWPI.MDParam.isCompositeCollection Then
            If iAsRoot Then
                Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCompositeCollection
            ElseIf iAsField Then
                Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCollectionSubDialog
            Else
                ' The branches that are neither root nor field need the parent to be a
                ' WADcParameterInstance.
                Log.Trace.Assert(Not CType(mParentParam, WADcParameterInstance).isHorizontalCompositeLine, "Wow, I thought this implied field")
                If lParentIsCollection Then
                    Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCollectionSubDialog
                Else
                    Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCompositeCollection
                End If
            End If
        ElseIf lWPI.MDParam.ParamCat Is PSParameterSet.PARAMCAT.ORDEREDLIST Then
            If iAsRoot Then
                Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCollectionDirect
            ElseIf iAsField Then
                Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCollectionSubDialog
            ElseIf lParentIsCollection Then
                Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCollectionSubDialog
            ElseIf CType(mParentParam, WADcParameterInstance).ClassifyAttributeDisplay(False, False) = WADcMDParam.EnumAttributeDisplayCategory.Composite Then
                Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCollectionSubDialog
            ElseIf lWPI.MDParam.DisplayStyle = WADcMDParam.EnumCompColDiplayStyles.FORCESUBDIALOG Then
                Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCollectionSubDialog
            Else
                Return WADcMDParam.EnumAttributeDisplayCategory.OrderedCollectionDirect
            End If
        ElseIf lWPI.MDParam.ParamCat Is PSParameterSet.PARAMCAT.UNORDEREDLIST AndAlso lWPI.MDParam.isCompositeCollection Then
            If iAsRoot Then
                Return WADcMDParam.EnumAttributeDisplayCategory.UnOrderedCompositeCollection
            ElseIf iAsField Then
                Return WADcMDParam.EnumAttributeDisplayCategory.Collection
            Else
                Log.Trace.Assert(Not CType(mParentParam, WADcParameterInstance).isHorizontalCompositeLine, "Wow, I thought this implied field")
                If lParentIsCollection Then
                    Return WADcMDParam.EnumAttributeDisplayCategory.Collection
                Else
                    Return WADcMDParam.EnumAttributeDisplayCategory.UnOrderedCompositeCollection
                End If
            End If
        ElseIf lWPI.MDParam.ParamCat Is PSParameterSet.PARAMCAT.UNORDEREDLIST Then
            If iAsRoot Then
                Return WADcMDParam.EnumAttributeDisplayCategory.Collection
            ElseIf iAsField Then
                Return WADcMDParam.EnumAttributeDisplayCategory.Collection
            ElseIf lParentIsCollection Then
                Return WADcMDParam.EnumAttributeDisplayCategory.Collection
            ElseIf CType(mParentParam, WADcParameterInstance).ClassifyAttributeDisplay(False, False) = WADcMDParam.EnumAttributeDisplayCategory.Composite Then
                Return WADcMDParam.EnumAttributeDisplayCategory.Collection
            Else
                Select Case lWPI.MDParam.DisplayStyle
                    Case Else
                        Return WADcMDParam.EnumAttributeDisplayCategory.Collection
                End Select
            End If
        ElseIf lWPI.MDParam.ParamCat Is PSParameterSet.PARAMCAT.COMPOSITE Then
            If iAsRoot Then
                Select Case lWPI.MDParam.DisplayStyle
                    Case WADcMDParam.EnumCompColDiplayStyles.STANDARD
                        Return WADcMDParam.EnumAttributeDisplayCategory.CompositeDirectVertical
                    Case WADcMDParam.EnumCompColDiplayStyles.FORCESUBDIALOG
                        Return WADcMDParam.EnumAttributeDisplayCategory.CompositeSubDialog
                    Case WADcMDParam.EnumCompColDiplayStyles.FORCEVERTICAL
                        Return WADcMDParam.EnumAttributeDisplayCategory.CompositeDirectVertical
                    Case WADcMDParam.EnumCompColDiplayStyles.CANHORIZONTAL
                        Return WADcMDParam.EnumAttributeDisplayCategory.CompositeDirectHorizontal
                End Select
                ' A style matching no case is traced, and classification continues as for a
                ' non-root.
                Log.Trace.Fail("Should not get here", "")
            End If
            If iAsField Then
                Return WADcMDParam.EnumAttributeDisplayCategory.CompositeSubDialog
            ElseIf lParentIsCollection Then
                ' Inside a collection a composite with DisplayStyle 0 becomes a horizontal
                ' line; any other style becomes a subdialog.
                If lWPI.MDParam.DisplayStyle = 0 Then
                    Return WADcMDParam.EnumAttributeDisplayCategory.CompositeDirectHorizontal
                Else
                    Return WADcMDParam.EnumAttributeDisplayCategory.CompositeSubDialog
                End If
            ElseIf lWPI.MDParam(2) Then
                Return WADcMDParam.EnumAttributeDisplayCategory.CompositeSubDialog
            Else
                Return WADcMDParam.EnumAttributeDisplayCategory.CompositeDirectVertical
            End If
        ElseIf lWPI.MDParam.ParamCat Is PSParameterSet.PARAMCAT.CHOICE Then
            If iAsRoot Then
                Return WADcMDParam.EnumAttributeDisplayCategory.CHOICEDirect
            End If
            If iAsField Then
                Return WADcMDParam.EnumAttributeDisplayCategory.CHOICESubDialog
            End If
            Select Case lWPI.MDParam.DisplayStyle
                Case WADcMDParam.EnumCompColDiplayStyles.FORCESUBDIALOG
                    Return WADcMDParam.EnumAttributeDisplayCategory.CHOICESubDialog
                Case WADcMDParam.EnumCompColDiplayStyles.STANDARD
                    Return WADcMDParam.EnumAttributeDisplayCategory.CHOICEDirect
                Case Else
                    Return WADcMDParam.EnumAttributeDisplayCategory.CHOICEDirect
            End Select
        Else
            Return WADcMDParam.EnumAttributeDisplayCategory.Simple
        End If
    End Function
#End Region

#Region " public functions used for value setting / alignment"

    Public Sub createNode()
        Dim lXmlNode As XmlElement = AssureNodeCreated(Nothing)
        Log.Debug.Assert(Not lXmlNode Is Nothing, "No information provided", "")
    End Sub

    ''' <summary>
    ''' set Value and text ID for the parameterInstance
    ''' </summary>
    ''' <param name="iNewValue"></param>
    ''' <remarks>
    ''' The node this update acts on is AssureNode'ed, so that changes within a composite
    ''' directly descendant from a choice is set correctly
    ''' </remarks>
    Public Sub setValue(ByVal iNewValue As String, ByVal iNewText As String)

        Dim lNode As XmlElement = AssureNodeCreated(Nothing)
        Log.Debug.Assert(Not lNode Is Nothing, "No information provided", "")
        If lNode Is Nothing Then Return
        lNode.SetAttribute("value", iNewValue)
        lNode.RemoveAttribute("path") ' Setting a value and a path is a discouraged pattern (possibly forbidden), so remove path
        ' Text is kept only for store-text parameters. A text of "%NV%" removes the attribute
        ' instead of storing the sentinel.
        If Me.MDParam.isStoreText Then
            'Set text(ID)
            If "%NV%" = iNewText Then
                'erase TEXT
                If lNode.HasAttribute("text") Then
                    lNode.RemoveAttribute("text")
                End If
            Else
                lNode.SetAttribute("text", iNewText)
            End If
        End If
    End Sub

    Public Sub setPath(ByVal iNewPath As String)
        Dim lNode As XmlElement = AssureNodeCreated(Nothing)
        Log.Debug.Assert(Not lNode Is Nothing, "No information provided", "")
        If lNode Is Nothing Then Return
        lNode.SetAttribute("path", iNewPath)
        lNode.RemoveAttribute("value") ' Setting a value and a path is a discouraged pattern (possibly forbidden), so remove value
    End Sub


    Private Sub SetTheValuesForChoicesXXX(ByVal ln As XmlElement)

        If mParentParam IsNot Nothing Then
            If TypeOf mParentParam Is WADcParameterInstance Then
                If CType(mParentParam, WADcParameterInstance).MDParam IsNot Nothing Then
                    If CType(mParentParam, WADcParameterInstance).MDParam.isChoice Then
                        'this is done by forcing a value onto the paramenter directly above
                        '... implizit: the value and the xpath are set relative to each other
                        '... expl: value="" is name removed or first child 
                        '... expl: value="value" value is name and child with name is generated
                        If ln.ParentNode IsNot Nothing AndAlso TypeOf ln.ParentNode Is XmlElement Then
                            ' The choice's value becomes the name of the parent XML node's
                            ' first element child, which need not be ln.
                            If TypeOf DirectCast(ln.ParentNode, XmlElement).FirstChild Is XmlElement Then
                                DirectCast(ln.ParentNode, XmlElement).SetAttribute("value", CType(DirectCast(ln.ParentNode, XmlElement).FirstChild, XmlElement).GetAttribute("name"))
                            Else
                                Log.Debug.Fail("first child is not an element?", "")
                            End If
                        Else
                            Log.Debug.Fail("parent node can be nothing?", "")
                        End If
                    End If
                Else
                    Log.Debug.Fail("MDParam is nothing?", "")
                End If
            Else
                Log.Debug.Fail("what is this then?", "")
            End If
        Else
            Log.Debug.Fail("parent param can be nothing?", "")
        End If
    End Sub


    Public Sub setValue(ByVal iNewValue As String, ByVal iIndetermined As Boolean)
        Dim lNode As XmlElement = AssureNodeCreated(Nothing)
        Log.Debug.Assert(Not lNode Is Nothing, "No information provided", "")
        If lNode Is Nothing Then Return
        ' Indetermined writes the literal "%NV%" into value instead of removing it, so
        ' hasValue stays True; the text is dropped.
        If iIndetermined Then
            'erase VALUE and TEXT
            lNode.SetAttribute("value", "%NV%")
            lNode.RemoveAttribute("text")
        Else
            'set VALUE
            lNode.SetAttribute("value", iNewValue)
        End If
    End Sub

    Public Sub setIndex(ByVal iIndex As Integer)
        If Node IsNot Nothing Then
            ' The index is overwritten in any case; a differing existing index is only
            ' reported. Without a node nothing is stored.
            If Node.HasAttribute("index") And Node.GetAttribute("index") <> iIndex.ToString Then
                Log.Debug.Fail("Index misalignment!", "")
            End If
            Node.SetAttribute("index", iIndex.ToString)
        End If
    End Sub

    ''' <summary>
    ''' forces the Index to be set to a certain value. May have no effect, but is clean
    ''' </summary>
    ''' <param name="iIndex"></param>
    ''' <remarks></remarks>
    Public Sub forceIndex(ByVal iIndex As Integer)
        If Node Is Nothing Then Return
        If Node.HasAttribute("index") And Node.GetAttribute("index") = iIndex.ToString Then Return 'already set
        Node.SetAttribute("index", iIndex.ToString)
    End Sub

    ''' <summary>
    ''' create the node to me or to one of my children and append it to the right
    ''' parent.
    ''' </summary>
    Public Function ReAttachNode() As XmlElement
        Return AssureNodeCreated(Nothing)
    End Function

    Public Function AssureNodeCreated() As XmlElement
        Return AssureNodeCreated(Nothing)
    End Function

    Friend Function AssureNodeCreated(ByVal iChild As WADcParameterInstance) As XmlElement
        If Node IsNot Nothing Then
            AssureNodeAligned(iChild)
            Return Node
        End If

        Dim lParentNode As XmlElement
        Dim lParentIsCollection As Boolean

        ' Select Case True takes the first case whose expression is True, so IsNonParam wins
        ' even when the parent is an instance. A non-param shares its parent's node, taken as
        ' it is without creating it.
        Select Case True
            Case IsNonParam
                'Node creation is here: very early, so no value is set, yet we return the parentNode as our node
                Node = CType(mParentParam, WADcParameterInstance).Node
                Return Node

            Case TypeOf mParentParam Is WADcParameterInstance
                ' Passing Me lets a parent that already has a node point any choice on the way
                ' up at this branch.
                lParentNode = CType(mParentParam, WADcParameterInstance).AssureNodeCreated(Me)
                lParentIsCollection = CType(mParentParam, WADcParameterInstance).MDParam.isCollection
            Case mParentParam Is Nothing
                Log.Debug.Assert(IsNonParam, "No information provided", "")
                lParentNode = ContextNode
        End Select

        ' SPECIALCASE: COllections names "text"
        If lParentIsCollection Then GoTo COLLECTIONCASE
        'See if I already have a node, or if I have to add one to the tree
        Dim lExistingChildNode As XmlElement = WADsBIXDoc.GetParamNode(lParentNode, ParamName)
        If lExistingChildNode IsNot Nothing Then
            Node = lExistingChildNode
            ' A reused node still updates the enclosing choice, so its value names the branch
            ' now in use.
            AlignChoiceOfParent(mParentParam, Me)
            Return Node
        End If
        Node = MDParam.createXMLNode(lParentNode)
        lParentNode.AppendChild(Node)
        ' The new node is the last child of the parent node. The parent choice's value then
        ' becomes this child's name, or "X" for a boolean choice.
        AlignChoiceOfParent(mParentParam, Me)
        Return Node

COLLECTIONCASE:
        ' look and see if the last node has the right name then recreate it
        ' else create the one before that, etc. ( or insert???) after that last node.
        ' so insert the new node instantly in the right place
        Dim lIndex As Integer = CType(mParentParam, WADcParameterInstance).mChildParams.IndexOf(Me)
        ' Row 0 of a collection is the sample row and never receives a node itself. Asking it
        ' for a node appends a deep copy as a new last row and raises
        ' ExchangeParameterInstance so views can swap in the copy. It returns the copy's node,
        ' and this instance stays without a node.
        If lIndex = 0 Then
            Dim lnewWPI As WADcParameterInstance = createDeep(Me)
            CType(mParentParam, WADcParameterInstance).mChildParamsAdd(lnewWPI)
            ' The event fires before the copy has a node, so handlers see its Node as Nothing.
            RaiseEvent ExchangeParameterInstance(Me, New WADcParameterInstanceEventArgs(lnewWPI))
            lnewWPI.Node = MDParam.createXMLNode(lParentNode)
            lParentNode.AppendChild(lnewWPI.Node)
            ' mChildParamsAdd ran while the copy had no node, so its renumbering skipped it
            ' and the index is written here. Example: with rows 0..3 the copy becomes row 4
            ' and gets index="4".
            lnewWPI.forceIndex(CType(mParentParam, WADcParameterInstance).mChildParams.Count - 1)
            Return lnewWPI.Node
        Else
            ' Rows past 0 reuse a node whose index attribute equals their list position; only
            ' if none exists is a new one created.
            Dim lExistingChildNodeCollection As XmlElement = WADsBIXDoc.Simple.getExistingParameterNode(lParentNode, "bi:param[@name='" & Me.ParamName & "' and @index='" & lIndex.ToString & "']")
            If lExistingChildNodeCollection IsNot Nothing Then
                Node = lExistingChildNodeCollection
                Return Node
            End If
            Node = MDParam.createXMLNode(lParentNode)
            Dim lInsertionNode As XmlElement = FindPreviousChildNode(lParentNode, lIndex)
            ' The new node goes right after the nearest earlier param sibling, so document
            ' order follows the index. XmlNode.InsertAfter with a Nothing reference node
            ' inserts at the start of the child list, which is where the node lands when no
            ' earlier param node is found.
            lParentNode.InsertAfter(Node, lInsertionNode)
            forceIndex(lIndex) 'SPeedup as I already have this
            Return Node
        End If
    End Function

    ''' <summary>
    ''' This function ensures that the value for a choice is set correctly only used if a child has just been 
    ''' created (?).
    ''' </summary>
    ''' <param name="iParent">Usually mParentParm, can be collection</param>
    ''' <param name="iChild">refering to one of possible ChoiceChildren. For reference the value is aligned with the child which asked</param>
    ''' <remarks></remarks>
    Private Sub AlignChoiceOfParent(ByVal iParent As WADcParameterInstanceOrSet, ByVal iChild As WADcParameterInstance)
        If TypeOf (iParent) Is WADcParameterInstance Then
            If CType(iParent, WADcParameterInstance).MDParam.ParamCat IsNot Nothing AndAlso CType(iParent, WADcParameterInstance).MDParam.ParamCat Is PSParameterSet.PARAMCAT.scCHOICE Then
                'default common is one child of choice becomes "the" child
                If CType(iParent, WADcParameterInstance).MDParam.ParamType IsNot PSParameterSet.PARAMTYPE.scBOOLEAN Then
                    CType(iParent, WADcParameterInstance).setValue(iChild.ParamName, "")
                ElseIf CType(iParent, WADcParameterInstance).MDParam.ParamType Is PSParameterSet.PARAMTYPE.scBOOLEAN Then
                    CType(iParent, WADcParameterInstance).setValue("X", "")
                End If
            End If
        Else
            Log.Debug.Fail("", "")
        End If
    End Sub

    ''' <summary>
    ''' find the node which should be before this node if it exists some where. (maybe to be deleted)
    ''' </summary>
    ''' <param name="iParentNode"></param>
    ''' <param name="iIndex"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Priority is to do this fast and save. So it uses the index to find the possible neighbour
    ''' </remarks>
    Private Function FindPreviousChildNode(ByVal iParentNode As XmlElement, ByVal iIndex As Integer) As XmlElement
        'begin search at first node
        Dim lPreviousChildNode As XmlElement = Nothing
        Dim ln As XmlNode
        Dim lPreviousChildFound As Integer = 0
        For Each ln In iParentNode.ChildNodes ' This is only the next n, so this does have performance, 
            '                                   as the thing is just flying throug the list and remembering the element before this
            '                                   it would be good, if we could really use ln.previousElementSibling()
            If WADsBIXDoc.isParamNode(ln) Then
                lPreviousChildFound += 1
                If lPreviousChildFound > iIndex Then Return lPreviousChildNode 'internal boundary condition: now sibling is the way to go
                If iIndex < BExXMLServices.BExXMLShared.ParseAttrIntVal(ln, "index", -1) Then Return lPreviousChildNode 'internal boundary condition: now sibling is the way to go
                lPreviousChildNode = CType(ln, XmlElement)
            End If
        Next
        Return lPreviousChildNode
    End Function


    ''' <summary>
    ''' after the node is set, and when no parent was yet created, align the composites etc
    ''' (only called by AssureNodeCreated)
    ''' </summary>
    ''' <remarks>Problem: I may have a different subtype of Parameter-instance returned
    ''' like choice on top?
    ''' Async. Choice Solution: (1. The choice can force its child to have the correct name whenever
    ''' the parent is created (in add node), and is used for fixed fields
    ''' (2. Only children can be created if a value is set in a collection (that makes sense
    '''     => solution is in the child)
    ''' 
    ''' </remarks>
    Private Sub AssureNodeAligned(ByVal iChild As WADcParameterInstance)
        ' Only runs when a child asked for the node. Every choice on the path to the root then
        ' selects the branch the child is in, so a value written below a choice is not hidden
        ' by a choice pointing elsewhere.
        If iChild IsNot Nothing Then
            If MDParam.isChoice Then
                If MDParam.ParamType Is PSParameterSet.PARAMTYPE.BOOLEAN Then
                    ' DirectCast(Nothing, String) pins the call to the setValue(String,
                    ' String) overload rather than setValue(String, Boolean).
                    setValue("X", DirectCast(Nothing, String))
                Else
                    setValue(iChild.ParamName, DirectCast(Nothing, String))
                End If
            End If
            ' The walk goes up through parent instances only and stops at a parameter set.
            If mParentParam IsNot Nothing AndAlso TypeOf mParentParam Is WADcParameterInstance Then
                CType(mParentParam, WADcParameterInstance).AssureNodeAligned(Me)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Raised for Collections to recreate the default row
    ''' </summary>
    ''' <remarks>
    ''' The recreation at only really triggered by editing birtementValue in the html.
    ''' If this is done the default value must be recreated.
    ''' </remarks>
    Public Event RecreateDefaultLine(ByVal iSender As Object, ByVal eEventArgs As WADcParameterInstanceEventArgs)

    ''' <summary>
    ''' Raises RecreateDefaultLine
    ''' </summary>
    ''' <param name="iDefaultChild">The current deefault Child, which has to be removed (by recreation)</param>
    Private Sub RaiseRecreateDefaultLine(ByVal iDefaultChild As WADcParameterInstance)
        RaiseEvent RecreateDefaultLine(Me, New WADcParameterInstanceEventArgs(iDefaultChild))
    End Sub
#End Region

#Region "Manipulate Children (move/delete/insert)"
    ''' <summary>
    ''' This is ususally called by composite replacement
    ''' </summary>
    Public Sub moveRowUp(ByVal iRow As WADcParameterInstance)
        Dim lIndex As Integer = mChildParams.IndexOf(iRow)
        ' Row 0 is the sample row, so row 1 is already the top real row.
        If lIndex = 1 Then Return
        'swaps child subTree
        swapPrevTree(mChildParams.Item(lIndex), mChildParams.Item(lIndex - 1))

        'now isdone
        Dim lWPI As WADcParameterInstance = mChildParams.Item(lIndex)
        ' Removing renumbers from lIndex and inserting from lIndex - 1, so both swapped rows
        ' get their new index attribute.
        mChildParamsRemoveAt(lIndex, lWPI, False)
        mChildParamsInsert(lIndex - 1, lWPI)

        Return
    End Sub


    ''' <summary>
    ''' Just like the method above, but only for direct fields or simple collections
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub moveRowDown(ByVal iRow As WADcParameterInstance)
        Dim lIndex As Integer = mChildParams.IndexOf(iRow)
        ' For the last row a blank row is inserted before it, which moves it down by one.
        ' Example: with rows 0..3, moving row 3 down inserts a blank row at 3 and pushes it to
        ' 4.
        If lIndex >= mChildParams.Count - 1 Then
            'Insert a new blank Row
            insertRow(iRow)
            Return
        End If
        'swaps child subTree
        swapPrevTree(mChildParams.Item(lIndex), mChildParams.Item(lIndex + 1))

        'now isdone
        Dim lWPI As WADcParameterInstance = mChildParams.Item(lIndex)
        mChildParamsRemoveAt(lIndex, lWPI, False)
        mChildParamsInsert(lIndex + 1, lWPI)

        Return
    End Sub


    ''' <summary>
    ''' This inserts a row "before" iRow, where iRow==Nothing means at the end.
    ''' </summary>
    ''' <param name="iRow">The ParameterInstance the insert should happen before, =Nothing at the end</param>
    ''' <returns>The added child</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function insertRow(ByVal iRow As WADcParameterInstance) As WADcParameterInstance
        Dim lRowIndex As Integer = -1
        If iRow IsNot Nothing Then
            lRowIndex = mChildParams.IndexOf(iRow)
            ' Index 0, the sample row, and rows not in this list are refused and the function
            ' returns Nothing. Passing Nothing appends at the end.
            If lRowIndex <= 0 Then
                Log.Trace.Fail("Illegal Insertion point (or node not a member)", lRowIndex.ToString)
                Exit Function
            End If
        End If
        Log.Debug.Assert(MDParam.isCollection, "No information provided", "")

        'if the node is default, then make it non-default
        Dim lneWPI As WADcParameterInstance = createDeep(Me.mChildParams(0))
        If lRowIndex > 0 Then
            mChildParamsInsert(lRowIndex, lneWPI)
            Dim lIndex As Integer
            Dim lPrevNode As XmlElement
            ' Previous values stay with positions, not rows. Each position from the insertion
            ' point takes the previous node of the row now one below it, which is the one that
            ' position held before the insert. Going upward reads each source before it is
            ' overwritten. Example: rows S,A,B,C with previous p1,p2,p3 and an insert at 2
            ' give N p2 and B p3.
            For lIndex = lRowIndex To mChildParams.Count - 2
                lPrevNode = CType(Me.mChildParams(lIndex + 1), WADcParameterInstance).fPrevNode
                With CType(Me.mChildParams(lIndex), WADcParameterInstance)
                    .clearPrevNodes()
                    .setPrevNode(lPrevNode)
                    .pruneTree()
                End With
            Next
            ' After the loop lIndex equals Count - 1, so this prunes the last row, which the
            ' loop did not visit.
            CType(Me.mChildParams(lIndex), WADcParameterInstance).pruneTree()
        Else
            mChildParamsAdd(lneWPI)
        End If

        Return lneWPI
    End Function

    ''' <summary>
    ''' delete a Row by simply removing it from the array so that it disapears on a repaint
    ''' </summary>
    ''' <param name="iChild">The child which has to be removed</param>
    ''' <remarks>This has to remove the child (the next event repaint) and recalalibrate
    ''' the previousNodes so that 
    ''' </remarks>
    Public Sub DeleteRow(ByVal iChild As WADcParameterInstance)
        Log.Debug.Assert(ChildParams.IndexOf(iChild) >= 0, "No information provided", "")
        ' With stable indexes the row object stays in the list and only its XML node goes, so
        ' the previous value at that position still shows.
        If PubSettings.AppSettings.CollectionsStableIndex Then
            iChild.deleteNode()
            Return
        End If
        'This is basically expensive at the moment as it is a one pass Stack and on the way down 
        'It is n*n steps on average and a copy operation at the end overall
        Dim lHandleIndex As Integer = mChildParams.IndexOf(iChild)
        ' Previous values are shifted toward the end first and then the row is removed, so
        ' each remaining position keeps its previous value. Example: rows S,A,B,C with
        ' previous p1,p2,p3; deleting A gives C p2 and B p1, and after the removal
        ' S,B(p1),C(p2). p3 goes with the old last position.
        RealignPreviousNodesForDeletionStartingAt(mChildParams.IndexOf(iChild))
        Log.Debug.Assert(mChildParams.Item(lHandleIndex) Is iChild, "No information provided", "")
        mChildParamsRemoveAtClearingNode(lHandleIndex)

        'the one thing left is the current node and the prevNodes
        iChild.clearPrevNodes()
        ' detachSubtree raises DetachParameterInstance for the row and every descendant so
        ' views can drop them.
        iChild.detachSubtree()
    End Sub


    'Swaps the prevNodes 
    Private Sub swapPrevTree(ByVal iObj1 As Object, ByVal iobj2 As Object)
        Dim lChild1 As WADcParameterInstance = CType(iObj1, WADcParameterInstance)
        Dim lChild2 As WADcParameterInstance = CType(iobj2, WADcParameterInstance)
        Dim lPrevNode1 As XmlElement = lChild1.PreviousNode
        Dim lPrevNode2 As XmlElement = lChild2.PreviousNode
        lChild1.clearPrevNodes()
        lChild1.setPrevNode(lPrevNode2)
        lChild2.clearPrevNodes()
        lChild2.setPrevNode(lPrevNode1)
    End Sub

    ''' <summary>
    ''' Sets a prevTree and fully descends to the leafNodes, aligning the whole tree
    ''' </summary>
    ''' <param name="iPrevNode"></param>
    ''' <remarks></remarks>
    Private Sub setPrevNode(ByVal iPrevNode As XmlElement)
        fPrevNode = iPrevNode
        If Not iPrevNode Is Nothing Then
            Dim lliWPI As WADcParameterInstance = Me
            WADcParameterSet.completePrevMItemInstanceSubTree(iPrevNode, lliWPI)
        End If
    End Sub

    ''' <summary>
    ''' Re-Gives all the children their correct previousNodes, so that the first array is the maximum of all 
    ''' other indexes, and so on.
    ''' </summary>
    ''' <param name="iIndex"></param>
    ''' <remarks>
    ''' <para>
    ''' This procedure is a speciality (exception) for the "delete" operation for "late" children so that the 
    ''' Value (newNode/prevNode) does not follow the Index but the opposite all nodes (len COLLECTION_LENGHT) shift
    ''' down so that their previouVelue gets added to one up
    ''' </para> 
    ''' </remarks>
    Private Function RealignPreviousNodesForDeletionStartingAt(ByVal iIndex As Integer) As Boolean
        Dim lKillAllNodeValues As Boolean = False
        'check starting condition
        Dim lprev As WADcParameterInstance = CType(Me.ChildParams(ChildParams.Count - 1), WADcParameterInstance)
        If lprev Is Nothing Then Return lKillAllNodeValues 'special case: Represents a sampleRow (the top row)
        lprev = CType(Me.ChildParams(ChildParams.Count - 1), WADcParameterInstance)
        Dim lnext As WADcParameterInstance
        Dim lIndex As Integer
        'shift the values one down in the copy, but don't copy the values in and to
        '   the top row, of there is no prevValue there in any case
        For lIndex = Me.ChildParams.Count - 2 To iIndex Step -1
            lnext = CType(Me.ChildParams(lIndex), WADcParameterInstance)
            'Now lnext is what lIndex was before being PrevTrimmed 
            lprev.CopyPrevNodesFrom(lnext)
            lprev = lnext
        Next
        Return lKillAllNodeValues
    End Function


#End Region

#Region "Deep Manipulation (detach, copy, prevNodes)"

    Private Sub CopyPrevNodesFrom(ByVal lprev As WADcParameterInstance)
        clearPrevNodes()
        ' A source without previous node leaves this subtree with current nodes only, and rows
        ' with neither are then trimmed.
        If lprev.PreviousNode Is Nothing Then
            'if no current Node, I remove everything below me
            'This is very expensive, but it is a quick rewrite for the proto
            'We could solve the problem by solving the one pass problem, which means
            'we may not have to do something like this. Also this will be very rare I guess...
            pruneTree()
        Else
            fPrevNode = lprev.PreviousNode
            If MDParam.isCollection Then
                Dim iIndex As Integer
                Dim lMaxIndex As Integer = mChildParams.Count
                Dim lMaxNewWPI As Integer = getMaxIndexChildWithPrevNode(lprev.mChildParams)
                ' Rows the source has beyond this list are added as deep copies that carry the
                ' source's previous nodes; existing rows copy recursively.
                For iIndex = 0 To lMaxNewWPI
                    If iIndex >= mChildParams.Count Then
                        Dim lNewChild As WADcParameterInstance = WADcParameterInstance.createDeepCopyingPrev(lprev.mChildParams(iIndex))
                        mChildParamsAdd(lNewChild)
                    Else
                        CType(mChildParams.Item(iIndex), WADcParameterInstance).CopyPrevNodesFrom(lprev.mChildParams(iIndex))
                    End If
                Next

                'Per definition the first Child must exist (is default)
                'maxMew >= 0
                'maxNew >= maxOld
                Dim lMaxCurrWPI As Integer = getMaxIndexChildWithNode(mChildParams)
                ' Rows are kept up to the larger of the last row with a node here and the last
                ' row with a previous node in the source, and row 0 always. Example: nodes up
                ' to row 2 and source previous nodes up to row 4 keep rows 0..4.
                Dim lMaxCalc As Integer = Math.Max(0, Math.Max(lMaxCurrWPI, lMaxNewWPI)) ' Neither the new nor the old can have missing nodes deeper than the other has Nodes 
                While mChildParams.Count > lMaxCalc + 1
                    Dim lDeleteChild As WADcParameterInstance = CType(mChildParams.Item(mChildParams.Count - 1), WADcParameterInstance)
                    ' Rows past both limits own no node here, so plain RemoveAt needs no
                    ' renumbering; detachSubtree still raises the detach events.
                    mChildParams.RemoveAt(mChildParams.Count - 1)
                    lDeleteChild.detachSubtree()
                End While
                For iIndex = lMaxNewWPI To mChildParams.Count - 1 ' This is only the new ones. (the others will be found out if these Changed)
                    CType(mChildParams.Item(iIndex), WADcParameterInstance).pruneTree()
                Next
            Else
                'works correctly as paramcat was the same, so childcount also matches 
                Log.Debug.Assert(mChildParams.Count = lprev.mChildParams.Count, "No information provided", "")
                For lIndex As Integer = 0 To mChildParams.Count - 1
                    Dim lCurrentWPI As WADcParameterInstance = DirectCast(mChildParams.Item(lIndex), WADcParameterInstance)
                    If lCurrentWPI IsNot Nothing Then
                        lCurrentWPI.CopyPrevNodesFrom(DirectCast(lprev.mChildParams.Item(lIndex), WADcParameterInstance))
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub pruneTree()
        ' A row with neither node nor previous node ends the walk; nothing below it is
        ' visited.
        If PreviousNode Is Nothing AndAlso Node Is Nothing Then 'nothing to prune here, as I am deleted
            'The next node I am the last vallid child of me, and each parent is the last valid child of the parent above it
            Return
        End If
        If MDParam.isCollection Then
            Dim lMaxIndex As Integer = getMaxIndexChildWithNode(mChildParams)
            Dim lMaxNew As Integer = getMaxIndexChildWithPrevNode(mChildParams)
            ' Row 0 is always kept, even when no row has a node or previous node and both
            ' maxima are -1. Example: rows S,A(node),B,C are trimmed to S,A.
            lMaxIndex = Math.Max(0, Math.Max(lMaxIndex, lMaxNew))
            While mChildParams.Count > lMaxIndex + 1
                Dim lChild As WADcParameterInstance = CType(mChildParams.Item(mChildParams.Count - 1), WADcParameterInstance)
                mChildParams.RemoveAt(mChildParams.Count - 1)
                lChild.detachSubtree()
            End While
        End If
        For Each lChildInstance As WADcParameterInstance In mChildParams
            lChildInstance.pruneTree()
        Next
    End Sub

    'end all the childTree 
    'Returns the maximum
    Private Function getMaxIndexChildWithNode(ByVal iArrayWPI As ArrayList) As Integer
        ' Returns -1 when no row has a node; callers clamp with Math.Max(0, ...).
        Dim lCounter As Integer
        For lCounter = iArrayWPI.Count - 1 To 0 Step -1
            If CType(iArrayWPI.Item(lCounter), WADcParameterInstance).Node IsNot Nothing Then
                Return lCounter
            End If
        Next
        Return -1
    End Function

    'end all the childTree 
    'Returns the maximum
    Private Function getMaxIndexChildWithPrevNode(ByVal iArrayWPI As ArrayList) As Integer
        Dim lCounter As Integer
        For lCounter = iArrayWPI.Count - 1 To 0 Step -1
            If CType(iArrayWPI.Item(lCounter), WADcParameterInstance).fPrevNode IsNot Nothing Then
                Return lCounter
            End If
        Next
        Return -1
    End Function


#End Region

#Region "Node (Deletion and deep manipulations)"


    ''' <summary>
    ''' If a row within a collection is deleted, the node is deleted, but the object persists to
    ''' make the PrevValue run out smoothly
    ''' </summary>
    Private Sub deleteNode()
        ' The node must still be attached to a parent. The instance remains so its previous
        ' value can still be shown.
        If Node IsNot Nothing Then
            'Delete node
            Node.ParentNode.RemoveChild(Node)
            Node = Nothing
        End If
    End Sub
#End Region

#Region "Collection LifeTime handling"
    ''' <summary>
    ''' Make A Default Row 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub MakeNonSampleRow()
        ' Called on the current sample row. A fresh copy with the same previous node and no
        ' node takes slot 0, and this instance moves to the end as a real row. The XML is not
        ' touched.
        Dim lNewDefaultChild As WADcParameterInstance = createNewSampleRow(Me)
        'STructure stuff: fix array and parent reference
        CType(mParentParam, WADcParameterInstance).ChildParams.Item(0) = lNewDefaultChild
        ' Slot assignment does not renumber, so forceIndex is called directly; without a node
        ' it writes nothing.
        lNewDefaultChild.forceIndex(0)
        ' This instance has no node yet, so no index attribute is written now; it gets one
        ' when its node is created at its new position.
        CType(mParentParam, WADcParameterInstance).mChildParamsAdd(Me)
        'No NODE movement
    End Sub

#End Region

#Region "Child Events"
    '
    '   MoveChildRowUp
    '
    Friend Sub MoveChildRowUp(ByVal iRow As WADcParameterInstance)

    End Sub

    '
    '   MoveChildRowDown
    '
    Friend Sub MoveChildRowDown(ByVal iRow As WADcParameterInstance)

    End Sub

    '
    '   DeleteChildRow 
    '
    Friend Sub DeleteChildRow(ByVal iRow As WADcParameterInstance)

    End Sub

    '
    '   NEW 
    '
    Friend Sub InsertChildRow(ByVal iRow As WADcParameterInstance)

    End Sub

#End Region

#Region "Initialization"
    'Hidden default constructor, to force build of the child
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Children are not built here; callers add them.
    ''' </summary>
    Friend Shared Function create(ByVal iWADcMDParam As WADcMDParam, ByVal iParent As WADcParameterInstance) As WADcParameterInstance
        create = New WADcParameterInstance
        create.mParentParam = iParent
        create.oMD = iWADcMDParam
    End Function

    Friend Shared Function createDeep(ByVal iWADcParameterInstanceToCopy As WADcParameterInstance) As WADcParameterInstance
        ' This is a children add, and thus directly console out to the constructor
        createDeep = New WADcParameterInstance
        createDeep.mParentParam = iWADcParameterInstanceToCopy.mParentParam
        ' The metadata must be set before children are added, because mChildParamsAdd
        ' renumbers through MDParam.isCollection.
        createDeep.oMD = iWADcParameterInstanceToCopy.MDParam
        ' The copy gets structure only, without node or previous nodes. Each child copy is
        ' reparented to the new instance after being added.
        createDeep.mChildParams = New ArrayList(iWADcParameterInstanceToCopy.ChildParams.Count)
        For Each lWPI As WADcParameterInstance In iWADcParameterInstanceToCopy.ChildParams
            Dim lIndex As WADcParameterInstance = WADcParameterInstance.createDeep(lWPI)
            createDeep.mChildParamsAdd(lIndex)
            lIndex.mParentParam = createDeep
        Next
    End Function

    Friend Shared Function createDeepCopyingPrev(ByVal iWADcParameterInstanceToCopy As WADcParameterInstance) As WADcParameterInstance
        ' This is a children add, and thus directly console out to the constructor
        createDeepCopyingPrev = New WADcParameterInstance
        createDeepCopyingPrev.mParentParam = iWADcParameterInstanceToCopy.mParentParam
        createDeepCopyingPrev.oMD = iWADcParameterInstanceToCopy.MDParam
        ' Same as createDeep, but the previous node of every level is kept.
        createDeepCopyingPrev.fPrevNode = iWADcParameterInstanceToCopy.PreviousNode
        createDeepCopyingPrev.mChildParams = New ArrayList(iWADcParameterInstanceToCopy.ChildParams.Count)
        For Each lWPI As WADcParameterInstance In iWADcParameterInstanceToCopy.ChildParams
            Dim lIndex As WADcParameterInstance = WADcParameterInstance.createDeepCopyingPrev(lWPI)
            createDeepCopyingPrev.mChildParamsAdd(lIndex)
            lIndex.mParentParam = createDeepCopyingPrev
        Next
    End Function

    Friend Shared Function createNewSampleRow(ByVal iWADcParameterInstanceToCopy As WADcParameterInstance) As WADcParameterInstance
        createNewSampleRow = New WADcParameterInstance
        createNewSampleRow.mParentParam = iWADcParameterInstanceToCopy.mParentParam
        ' Previous nodes are kept; the source must have no node, since a sample row never owns
        ' one.
        createNewSampleRow.fPrevNode = iWADcParameterInstanceToCopy.fPrevNode
        Log.Debug.Assert(iWADcParameterInstanceToCopy.Node Is Nothing, "No information provided", "")
        createNewSampleRow.oMD = iWADcParameterInstanceToCopy.MDParam
        createNewSampleRow.mChildParams = New ArrayList(iWADcParameterInstanceToCopy.ChildParams.Count)
        For Each lWPI As WADcParameterInstance In iWADcParameterInstanceToCopy.ChildParams
            Dim lIndex As WADcParameterInstance = WADcParameterInstance.createNewSampleRow(lWPI)
            createNewSampleRow.mChildParamsAdd(lIndex)
            lIndex.mParentParam = createNewSampleRow
        Next
    End Function


    Friend Sub clearPrevNodes()
        ' Clears previous nodes of the whole subtree; current nodes are kept.
        fPrevNode = Nothing
        Dim lChild As WADcParameterInstance
        For Each lChild In ChildParams
            lChild.clearPrevNodes()
        Next
    End Sub

    ''' <summary>
    ''' Afterwards the instance is dead: node removed from the document, parent and children
    ''' cleared, and ChildParams returns Nothing. Children detach before the event fires, so
    ''' DetachParameterInstance arrives bottom-up, with Nothing as arguments.
    ''' </summary>
    Friend Sub detachSubtree()
        fPrevNode = Nothing
        If pNode IsNot Nothing Then
            If pNode.ParentNode IsNot Nothing Then
                pNode.ParentNode.RemoveChild(pNode)
            End If
        End If
        pNode = Nothing
        mParentParam = Nothing
        Dim lChild As WADcParameterInstance
        For Each lChild In ChildParams
            lChild.detachSubtree()
        Next
        mChildParams = Nothing
        RaiseEvent DetachParameterInstance(Me, Nothing)
    End Sub
#End Region

#Region "WADcParameterInstance Data Container for Cut/Copy Operations"
    Public Class WADcParameterInstanceEventArgs
        'This should be internal classs, public for processing reasons
        Public cNewPI As WADcParameterInstance
        Friend Sub New(ByVal iNewPI As WADcParameterInstance)
            cNewPI = iNewPI
        End Sub
    End Class
#End Region

#Region "Substrate Find Methods for check and create"
    '
    '   FindParameterChildCreating  : Child only
    '

    Friend Function FindParameterChildCreating(ByVal iParamName As String, ByVal iParentName As String, ByVal iIndex As Integer) As WADcParameterInstance
        Log.Debug.Assert(iIndex >= 0, "No information provided", "")
        Log.Debug.Assert(MDParam.isCollection, "No information provided", "")
        ' A present row is returned as it is. An index past the end pads the list with copies
        ' of row 0 up to iIndex, and slot iIndex is then filled with one more fresh copy.
        ' Example: 2 rows and iIndex 4 add rows 2, 3 and 4 and replace row 4.
        If ChildParams.Count > iIndex Then
            Dim lWPI As WADcParameterInstance = ChildParams(iIndex)
            If lWPI IsNot Nothing Then
                Return lWPI
            End If
        Else
            Dim lindex As Integer
            For lindex = ChildParams.Count To iIndex
                mChildParamsAdd(createDeep(ChildParams(0)))
            Next
        End If

        'create 
        Dim lNewWPI As WADcParameterInstance = createDeep(ChildParams(0))
        ' Slot assignment bypasses renumbering, so forceIndex follows.
        ChildParams(iIndex) = lNewWPI
        lNewWPI.forceIndex(iIndex)
        Return lNewWPI
    End Function

    '
    '   FindParameter
    '

    Friend Function FindParameter(ByVal iParamName As String, ByVal iParentName As String, ByVal iDepth As Integer) As WADcParameterInstance
        Dim lMDParam As WADcMDParam = WADcMDParam.getMDParam(iParamName, iParentName, False)
        Return FindParameterRecursive(lMDParam, iDepth)
    End Function

    ''' <summary>
    ''' When multiple iMapping/oMapping expressions are in one macro,
    '''                 then they may duplicate utput values, e.g. by multiple use of the
    '''                 same command
    ''' </summary>
    ''' <param name="iParamName"></param>
    ''' <param name="iParentName"></param>
    ''' <param name="iDepth"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' This recursively finds a ParameterInstance
    ''' </remarks>
    Friend Function FindParameterRecursive(ByVal iParamName As String, ByVal iParentName As String, ByVal iDepth As Integer) As WADcParameterInstance
        Dim lMDParam As WADcMDParam = WADcMDParam.getMDParam(iParamName, iParentName, False)
        If lMDParam IsNot Nothing Then
            Return FindParameterRecursive(lMDParam, iDepth)
        Else
            Log.Debug.Fail("NIY:FindParamRecursive non MD", "")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' When multiple iMapping/oMapping expressions are in one macro,
    '''                 then they may duplicate utput values, e.g. by multiple use of the
    '''                 same command
    ''' </summary>
    ''' <param name="iMD"></param>
    ''' <param name="iDepth"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' This recursively finds a ParameterInstance
    ''' </remarks>
    Friend Function FindParameterRecursive(ByVal iMD As WADcMDParam, ByVal iDepth As Integer) As WADcParameterInstance
        ' Matches by metadata reference, not by name.
        If MDParam Is iMD Then Return Me
        If iDepth <= 0 Then Return Nothing

        ' A non-param level does not use up depth. Depth 0 checks only this instance; depth 1
        ' also its direct children.
        If IsNonParam Then iDepth += 1
        If ChildParams IsNot Nothing Then
            Dim lWPI As WADcParameterInstance
            For Each lWPI In ChildParams
                If lWPI IsNot Nothing Then
                    Dim lFind As WADcParameterInstance = lWPI.FindParameterRecursive(iMD, iDepth - 1)
                    If lFind IsNot Nothing Then
                        Return lFind
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

#End Region


End Class
