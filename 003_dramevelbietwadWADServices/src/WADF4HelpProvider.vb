' Builds and caches the value-help lists (WADKeyValueSet) that a WAD parameter instance offers,
' keyed by F4 key strings in one shared Hashtable. getDtv is the entry point. ConstructF4Key
' derives the key and list type from the parameter metadata, and GetF4TypeOverwriteIfProvided may
' replace the type from F4D item metadata. The list then comes from the cache, from metadata, from
' a scan of the owning document, or from the backend through GetValueHelps or VHPF. The Add
' routines fill the cache from backend tables one row at a time, and the node-value helpers put a
' "%NV%" or "%NM%" marker row on top of each list.
Option Strict On
Option Explicit On

Imports dramevel.bi.et.Communication.RRXWS
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.wad.wadconst
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExSB
Imports dramevel.bi.et.common.BExFileServices
Imports dramevel.bi.et.Communication

''' <summary>
''' This class deals with provinding the values for Value Helps
''' <br/>The general design is that the data are treated object oriented
''' <br/>For each parameter (WADParameterNode) an F4Key tells,
''' where to find the F4 Data
''' <br/>In context to the WAD2005 it may be that a certain item
''' has a datafrovider or is bound by actions to another ..
''' So it may be that a value key set depends on the context
''' </summary>
Public Class WADF4HelpProvider

  Public Class NeverValueHelp
    Public Shared Sub addNeverValueHelp(iNode As WADcParameterInstance)
    End Sub
    ''' <summary>
    ''' Answers False for every parameter instance, so ConstructF4SetServerNew never takes its
    ''' second not-connected branch because of this check.
    ''' </summary>
    Public Shared Function isNeverValueHelp(inode As WADcParameterInstance) As Boolean
      Return False
    End Function
  End Class

  ''' <summary>
  ''' Resolution order is a cache hit on the F4 key, then on-demand loading of metadata lists for
  ''' F4TYPE "LI", then a rebuild from the document for the volatile types, and otherwise the server
  ''' dummy or an empty set. Every path except the volatile ones ends in instanceLocalizeAndCopy,
  ''' which also assigns the result to iNode.ValueKeySet.
  ''' </summary>
  Public Shared Function getDtv(iNode As WADcParameterInstance) As WADKeyValueSet
    ' leType starts as Nothing, and ConstructF4Key assigns it only for types other than "LI" and
    ' "F4". With the = operator, Nothing compares equal to String.Empty, so those two types reach
    ' the empty branch below unless an F4D override supplies a type.
    Dim leType As String
    Dim lVolatile As Boolean = False
    ' lVolatile becomes True only for the document-scanned types DP, DQ, DS and IN.
    Dim lF4Key As String = ConstructF4Key(iNode.MDParam, lVolatile, leType)

    'Improve the F4TYPE by a paramspecific f4d  (param f4d) ?!
    Dim leType4Node As String = GetF4TypeOverwriteIfProvided(iNode)
    ' Any override that is not Nothing replaces the metadata type, an empty string included.
    If leType4Node IsNot Nothing Then
      leType = leType4Node
    End If
    'it would be regrettable if this would one day result in a register entry in the CountryDTV
    Dim lresDTV As New WADKeyValueSet(lF4Key, iNode.MDParam.isKeyValue)

    ' A cached set is shared by every node with the same key, so a new WADKeyValueSet is built
    ' from it here and the per-node marker and value rows are added to that new object.
    If smSets.ContainsKey(lF4Key) Then
      lresDTV = New WADKeyValueSet(CType(smSets(lF4Key), WADKeyValueSet))
      Return instanceLocalizeAndCopy(lresDTV, lF4Key, leType, lVolatile, iNode, iNode.MDParam.MANDATORY)
    End If

    ' Only metadata lists ("LI") are loaded on demand. AddF4MDParamValues registers them under the
    ' same "F4Param:" key that ConstructF4Key produced, so the second lookup normally hits. Unlike
    ' the branch above, the cached set itself is passed on here.
    If iNode.MDParam.F4TYPE = "LI" Then
      'uncur, but it should not happen!
      AddF4MDParamValues(iNode.MDParam)
      If smSets.ContainsKey(lF4Key) Then
        lresDTV = CType(smSets(lF4Key), WADKeyValueSet)
        Return instanceLocalizeAndCopy(lresDTV, lF4Key, leType, lVolatile, iNode, iNode.MDParam.MANDATORY)
      End If
      ' Reached when the metadata has no parameter values, because AddF4MDParamValues then caches
      ' nothing. Execution falls through to the type dispatch with the empty set.
      Log.Debug.Fail("Funny!", "")
    End If

    ' An empty type, which includes "LI" and "F4" without an override, adds nothing here. The
    ' empty set goes on to localization.
    If leType = String.Empty Then
    ElseIf leType = "IN" Then
      'CA Semantics
      Return constructVolatileF4Set(iNode, lF4Key, leType, lresDTV)
    ElseIf (leType = "DP") OrElse (leType = "DQ") OrElse (leType = "DS") Then
      'QDP
      Return constructVolatileF4Set(iNode, lF4Key, leType, lresDTV)
    ElseIf leType = "F4" Then
      ' The "F4" type, which only an F4D override can put here, makes no backend call. The shared
      ' not-connected set (ResultSubrc 64) is used.
      lresDTV = ConstructF4SetServerDummy(iNode, iNode.MDParam, lresDTV)
    Else
      ' Types that ConstructF4Key rewrote to "F4Domain:" plus the metadata type arrive here, for
      ' example "F4Domain:XY". They are traced and then localized like the empty case.
      Log.Trace.Fail("out of my wits? " + lF4Key + "-" + leType, "")
    End If

    ' This is the common tail for cached, metadata, dummy and empty lists: markers are added, the
    ' node value is handled and ValueKeySet is assigned.
    Return instanceLocalizeAndCopy(lresDTV, lF4Key, leType, lVolatile, iNode, iNode.MDParam.MANDATORY)

  End Function

  ''' <summary>Gets the F4TYPE from the F4D, if provided</summary>
  ''' <remarks> F4D mechanism is natively used instead of the MD
  '''           This method will search for the F4D by PARAMNAME and depending on
  '''           the F4D PARAM NODE values set in the F4D node for
  '''           F4TYPE
  '''          </remarks>
  Public Shared Function GetF4TypeOverwriteIfProvided(ByRef iNode As WADcParameterInstance) As String
    ' The context element's "type" attribute names the metadata item whose F4D entries are
    ' searched. Without it no override is possible and getDtv keeps the metadata type.
    Dim lMDItemName As String = iNode.ContextNode.GetAttribute("type")
    If lMDItemName Is Nothing OrElse lMDItemName.Equals(String.Empty) Then
      Return Nothing
    End If

    Dim lz As WADcMetadata.MItemDataEntry
    ' Each index points to one F4D XML document stored for the item. Entries are tried in index
    ' order, and the first matching element ends the search.
    Dim ii As Integer() = WADcMetadata.GetItemDataIndexes(lMDItemName, "F4D")
    Dim i As Integer
    If ii IsNot Nothing Then
      For Each i In ii
        lz = WADcMetadata.getItemData(lMDItemName, "F4D", i)
        Dim lxdocA As New BExXMLDoc()
        Try
          ' An unparsable entry is traced and skipped, so later entries can still supply the type.
          lxdocA.LoadXml(lz.Data)
        Catch ex As Exception
          Log.Trace.Fail("The meta data for item " + lMDItemName + " are probably wrong for DATTYPE F4D!", "")
          Continue For
        End Try
        'Improve the F4TYPE by a paramspecific f4d  (in case of param f4d)
        Dim Paramtocompare As String = iNode.ParamName
        ' This selects every bi:param with the parameter's name at any depth. The ancestor
        ' comparison below is what separates equally named parameters in different branches of the
        ' F4D.
        Dim lF4DNodeList As System.Xml.XmlNodeList = lxdocA.DocumentElement.SelectNodes(".//bi:param[@name='" + Paramtocompare + "']", BINamespaceManager.xmlnsmgr)
        Dim lF4DNode As System.Xml.XmlNode
        For Each lF4DNode In lF4DNodeList
          If TypeOf lF4DNode Is System.Xml.XmlElement Then
            Dim lF4DElement As System.Xml.XmlElement = CType(lF4DNode, System.Xml.XmlElement)

            'We need to check all parents xml nodes until the item xml node if these are F4 equal to the MD in order to rule out other params
            'with the same paramname within the F4D node
            ' First we check if the element's valuehelp type of the F4D is the same than that of the MD
            ' Then We check recursively if all parent nodes which define values (param, command, name are equal (in case of similarly structured sub trees of the F4D
            '    Do not work for similar structured !)
            Dim liselementF4equalMd As Boolean
            ' If the comparison throws, the flag keeps its default False and the element counts as
            ' not matching.
            Try
              liselementF4equalMd = ElementsAreF4EqualRecursive(lF4DElement, iNode.Node)
            Catch ex As Exception
              Log.Trace.Exception(ex, Nothing) 'Proofs that describing DTDs is rather worhless and motherless!
            End Try

            If liselementF4equalMd Then
              ' XmlElement.GetAttribute returns an empty string for a missing attribute. A
              ' matching element without f4type therefore returns empty, and getDtv then uses that
              ' as the type.
              Dim F4FromF4NodeString As String = lF4DElement.GetAttribute("f4type")
              If F4FromF4NodeString IsNot Nothing Then
                Return F4FromF4NodeString
              End If
            End If
          End If
        Next
      Next
      ' No entry matched, and Nothing tells getDtv to keep the metadata type.
      Return Nothing
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Walks up from both elements in step. Returns True only if, at every level up to and including
  ''' the first item or command element, the local names match and the identifying attribute is
  ''' non-empty and equal. Example: an F4D item type="DROPDOWN_ITEM" holding param A holding param B
  ''' matches a design element B under A under an item of the same type; if A differs on either
  ''' side, the result is False.
  ''' </summary>
  Private Shared Function ElementsAreF4EqualRecursive(ByRef iF4DXmlElement As System.Xml.XmlElement, ByRef iMdXmlElement As System.Xml.XmlElement) As Boolean
    If iMdXmlElement Is Nothing OrElse iF4DXmlElement Is Nothing Then
      Return False
    End If

    Dim F4DNodeLocalName As String = iF4DXmlElement.LocalName
    Dim MdNodeLocalName As String = iMdXmlElement.LocalName
    ' Empty local names never match, so such nodes end the comparison as unequal.
    If F4DNodeLocalName IsNot Nothing AndAlso Not F4DNodeLocalName.Equals(String.Empty) AndAlso MdNodeLocalName IsNot Nothing AndAlso Not MdNodeLocalName.Equals(String.Empty) Then
      If Not F4DNodeLocalName.Equals(MdNodeLocalName) Then
        Return False
      End If
    Else
      Return False
    End If

    Dim F4DNodeName As String
    Dim MdNodeName As String
    ' Param elements are identified by their name attribute and all other elements by their type
    ' attribute. The local-name test ignores case.
    If F4DNodeLocalName.ToUpper.Equals("PARAM") Then
      F4DNodeName = iF4DXmlElement.GetAttribute("name")
      MdNodeName = iMdXmlElement.GetAttribute("name")
    Else
      F4DNodeName = iF4DXmlElement.GetAttribute("type")
      MdNodeName = iMdXmlElement.GetAttribute("type")
    End If
    If F4DNodeName IsNot Nothing AndAlso Not F4DNodeName.Equals(String.Empty) AndAlso MdNodeName IsNot Nothing AndAlso Not MdNodeName.Equals(String.Empty) Then
      If Not F4DNodeName.Equals(MdNodeName) Then
        Return False
      End If
    Else
      Return False
    End If

    'A command is the most left child of any item, so the check ends with command
    If F4DNodeLocalName.ToUpper.Equals("COMMAND") OrElse F4DNodeLocalName.ToUpper.Equals("ITEM") Then
      Return True
    Else
      Dim F4DBmlParentNode As System.Xml.XmlNode = iF4DXmlElement.ParentNode
      Dim MdBmlParentNode As System.Xml.XmlNode = iMdXmlElement.ParentNode
      If F4DBmlParentNode IsNot Nothing AndAlso MdBmlParentNode IsNot Nothing Then
        ' Reaching the document node, which is not an element, before any item or command means
        ' the chain has no anchor, and that counts as unequal.
        If TypeOf F4DBmlParentNode Is System.Xml.XmlElement AndAlso TypeOf MdBmlParentNode Is System.Xml.XmlElement Then
          Return ElementsAreF4EqualRecursive(CType(F4DBmlParentNode, System.Xml.XmlElement), CType(MdBmlParentNode, System.Xml.XmlElement))
        Else
          Return False
        End If
      Else
        Return False
      End If
    End If
  End Function

  ''' <summary>Use this, when it is "near" to execution as it "catches" potentially dirty data</summary>
  Public Shared Function GetValueRow(iNode As WADcParameterInstance) As WADKeyValue
    ' Looks up the row for the node's current value in an already cached list. Nothing is loaded
    ' here, so the result is Nothing when the list was never built.
    Dim lPS As WADcMDParam = iNode.MDParam
    ' "LI" is only a starting value, because ConstructF4Key overwrites it for types other than LI
    ' and F4. The key itself depends only on the metadata F4TYPE.
    Dim leType As String = "LI"
    Dim lF4Key As String = ConstructF4Key(lPS, False, leType)
    Dim lresDTV As WADKeyValueSet

    If Not smSets.ContainsKey(lF4Key) Then
      Return Nothing
    End If

    lresDTV = CType(smSets(lF4Key), WADKeyValueSet)
    Dim lValueRow As WADKeyValue = lresDTV.GetValueKey(iNode.Value)

    ' A value missing from the cached list is logged as illegal and Nothing is returned. Otherwise
    ' the row gets the parameter's key-value flag before it is handed out.
    If lValueRow Is Nothing Then
      Log.Push("illegal value: " + iNode.DEBUGSTRING + ":" + iNode.Value + ": " + lF4Key)
    Else
      lValueRow.isKeyValue = iNode.MDParam.isKeyValue
    End If

    Return lValueRow
  End Function

  ''' <summary>calls f4 methods in the appropriate way </summary>
  Private Shared Function constructVolatileF4Set(iNode As WADcParameterInstance, iF4Key As String, iF4Type As String, aResDTV As WADKeyValueSet) As WADKeyValueSet

    Dim ln As String = "F4KEY = '" + iF4Key + "'"
    Dim lCount As Integer = 0

    ' One key is shared by all DP, DQ and DS parameters, and another by all IN parameters. The key
    ' is dropped from the cache first, and the list is rebuilt from the current document on each
    ' call without being cached again here.
    DeleteF4KeyEntries(iF4Key)

    ' Lets callers pass Nothing. A new set is then created with the parameter's key-value flag.
    If aResDTV Is Nothing Then
      aResDTV = New WADKeyValueSet(iF4Key, iNode.MDParam.isKeyValue)
    End If

    Select Case iF4Type
      Case "DP"

        ' Every named data provider anywhere in the owning document becomes a row, in document
        ' order, with sort ids 1, 2, 3 taken from lCount.
        Dim lDP_Nl As System.Xml.XmlNodeList = iNode.ContextNode.OwnerDocument.SelectNodes("//bi:data_provider[@name]", BINamespaceManager.xmlnsmgr)
        Dim lElem As Xml.XmlElement

        For Each lElem In lDP_Nl

          lCount = lCount + 1
          Dim lKey As String = lElem.GetAttribute("name")
          Dim lText As String = lElem.GetAttribute("name")

          ' The row text shows the initial query view or query. A data_provider named "DP_1" whose
          ' INITIAL_STATE is VIEW with nested VIEW value "QV1" gives key "DP_1" and text "DP_1[
          ' Queryview:QV1]". With INITIAL_STATE QUERY and QUERY value "Q1" it gives
          ' "DP_1[Query:Q1]".
          Dim myquerynode As System.Xml.XmlNode = lElem.SelectSingleNode("./bi:param[@name='INITIAL_STATE' and @value='VIEW']/bi:param[@name='VIEW' and @value]", BINamespaceManager.xmlnsmgr)

          If myquerynode IsNot Nothing Then
            lText += "[ Queryview:" + CType(myquerynode, Xml.XmlElement).GetAttribute("value") + "]"
          Else
            myquerynode = lElem.SelectSingleNode("./bi:param[@name='INITIAL_STATE' and @value='QUERY']/bi:param[@name='QUERY']", BINamespaceManager.xmlnsmgr)

            If myquerynode IsNot Nothing Then
              lText += "[Query:" + CType(myquerynode, Xml.XmlElement).GetAttribute("value") + "]"
            End If
          End If

          Dim lRow As New WADKeyValue
          lRow.mSortid = lCount
          lRow.mF4Type = "DP"
          lRow.KeyValue = lKey
          lRow.Text = lText
          ' Data provider rows are marked as not key-values whatever the parameter's own flag
          ' says.
          lRow.isKeyValue = False
          lRow.mTMSTMP = DateTime.Now
          aResDTV.Add(lRow)
        Next
        ' The WADcParameterInstance overload runs here. It puts the %NV% or %NM% marker on top,
        ' depending on MANDATORY, and turns a "??" node value into "%NV%".
        AddNodeValueIfNecessary(aResDTV, iF4Key, iF4Type, True, iNode, iNode.MDParam.MANDATORY)

        aResDTV.F4Key = iF4Key
        ' EndInit is called last, after the rows and the marker, as in every branch and in
        ' AddF4MDParamValues.
        aResDTV.EndInit()
        Return aResDTV

      Case "IN"
        ' Every named item in the document is a candidate, including the context item itself.
        Dim lDP_Nl As System.Xml.XmlNodeList = iNode.ContextNode.OwnerDocument.SelectNodes("//bi:item[@name]", BINamespaceManager.xmlnsmgr)
        Dim lElem As Xml.XmlElement

        'MS Editor for template is buggy as it generates items without name! This will ban these items from the DDLB.
        For Each lElem In lDP_Nl
          'Never display template item in drop down
          If lElem.GetAttribute("type") = "TEMPLATE_PARAMETERS" Then
            Continue For
          End If

          ' lCount also counts items hidden below, so sort ids can have gaps but still follow
          ' document order.
          lCount = lCount + 1

          'Cut off items they cannot access. This is done only for parameters CHILD_ITEM_REF/COLLAPSIBLE_GROUP_REF and the item is a container type item
          Dim lShowItem As Boolean = True
          ' This applies only to CHILD_ITEM_REF on a GROUP_ITEM, TABSTRIP_CONTAINER_ITEM or
          ' CONTAINER_LAYOUT_ITEM. A candidate is hidden unless one of its ancestors below the
          ' document element is the context item or has a title equal to the context item's name.
          ' The context item is never offered as its own child.
          If iNode.ParamName.Equals("CHILD_ITEM_REF") Then
            If iNode.ContextNode.GetAttribute("type").Equals("GROUP_ITEM") OrElse
               iNode.ContextNode.GetAttribute("type").Equals("TABSTRIP_CONTAINER_ITEM") OrElse
               iNode.ContextNode.GetAttribute("type").Equals("CONTAINER_LAYOUT_ITEM") Then
              lShowItem = False
              Dim lParentElement As System.Xml.XmlElement = lElem
              ' The loop does not stop at the first hit. It climbs until the parent is the
              ' document element, checking every ancestor on the way.
              While lParentElement.ParentNode IsNot Nothing AndAlso Not (lParentElement.ParentNode Is lElem.OwnerDocument.DocumentElement)
                Dim lParentNode As System.Xml.XmlNode = lParentElement.ParentNode
                If TypeOf lParentNode Is System.Xml.XmlElement Then
                  lParentElement = CType(lParentNode, System.Xml.XmlElement)
                  If lParentElement Is iNode.ContextNode OrElse lParentElement.GetAttribute("title").Equals(iNode.ContextNode.GetAttribute("name")) Then
                    'Don´t cut off group members of self, only members of other containers
                    If Not (iNode.ContextNode Is lElem) Then
                      lShowItem = True
                    End If
                  End If
                End If
              End While
            End If
          End If

          If lShowItem Then
            Dim lKey As String = lElem.GetAttribute("name")
            Dim lText As String = lElem.GetAttribute("name")

            ' The text is the name, then the item type in parentheses, then the referenced data
            ' provider. An item "CHART_1" of type "CHART_ITEM" with DATA_PROVIDER_REF "DP_1" gives
            ' "CHART_1(CHART_ITEM)[ data provider:DP_1]".
            Dim myquerynode1 As System.Xml.XmlNode = lElem.SelectSingleNode("./bi:param[@name='DATA_PROVIDER_REF' and @value]", BINamespaceManager.xmlnsmgr)
            If lElem.HasAttribute("type") Then
              lText += "(" + lElem.GetAttribute("type") + ")"
            End If
            If myquerynode1 IsNot Nothing Then
              lText += "[ data provider:" + CType(myquerynode1, Xml.XmlElement).GetAttribute("value") + "]"
            End If
            ' isKeyValue keeps the WADKeyValue default here, unlike in the data provider branches.
            Dim lRow As New WADKeyValue
            lRow.mSortid = lCount
            lRow.mF4Type = "IN"
            lRow.KeyValue = lKey
            lRow.Text = lText
            lRow.mTMSTMP = DateTime.Now
            aResDTV.Add(lRow)
          End If
        Next
        AddNodeValueIfNecessary(aResDTV, iF4Key, iF4Type, True, iNode, iNode.MDParam.MANDATORY)

        aResDTV.F4Key = iF4Key
        aResDTV.EndInit()
        Return aResDTV

      Case "DQ"
        'same as DP with a given QueryView referenced
        Dim lDP_Nl As System.Xml.XmlNodeList = iNode.ContextNode.OwnerDocument.SelectNodes("//bi:data_provider[@type= 'QUERY_VIEW_DATA_PROVIDER' and @name]", BINamespaceManager.xmlnsmgr)
        Dim lElem As Xml.XmlElement
        For Each lElem In lDP_Nl
          lCount = lCount + 1
          Dim lKey As String = lElem.GetAttribute("name")
          Dim lText As String = lElem.GetAttribute("name")

          Dim myquerynode As System.Xml.XmlNode = lElem.SelectSingleNode("./bi:param[@name='INITIAL_STATE' and @value='VIEW']/bi:param[@name='VIEW' and @value]", BINamespaceManager.xmlnsmgr)

          If myquerynode IsNot Nothing Then
            lText += "[ Queryview:" + CType(myquerynode, System.Xml.XmlElement).GetAttribute("value") + "]"
          Else
            myquerynode = lElem.SelectSingleNode("./bi:param[@name='INITIAL_STATE' and @value='QUERY']/bi:param[@name='QUERY']", BINamespaceManager.xmlnsmgr)

            If myquerynode IsNot Nothing Then
              lText += "[Query:" + CType(myquerynode, System.Xml.XmlElement).GetAttribute("value") + "]"
            End If
          End If

          Dim lRow As New WADKeyValue
          lRow.mSortid = lCount
          lRow.mF4Type = "DP"
          lRow.KeyValue = lKey
          lRow.Text = lText
          lRow.isKeyValue = False
          lRow.mTMSTMP = DateTime.Now
          aResDTV.Add(lRow)
        Next
        AddNodeValueIfNecessary(aResDTV, iF4Key, iF4Type, True, iNode, iNode.MDParam.MANDATORY)

        aResDTV.F4Key = iF4Key
        aResDTV.EndInit()
        Return aResDTV

      Case "DS"
        'same as QDP including Selectors
        Dim lDP_Nl As System.Xml.XmlNodeList = iNode.ContextNode.OwnerDocument.SelectNodes("//bi:data_provider[@type= 'SELECTOR_DATA_PROVIDER' and @name]|//bi:data_provider[@type= 'QUERY_VIEW_DATA_PROVIDER' and @name]", BINamespaceManager.xmlnsmgr)
        Dim lElem As Xml.XmlElement
        For Each lElem In lDP_Nl
          lCount = lCount + 1
          Dim lKey As String = lElem.GetAttribute("name")
          Dim lText As String = lElem.GetAttribute("name")

          Dim myquerynode As System.Xml.XmlNode = lElem.SelectSingleNode("./bi:param[@name='INITIAL_STATE' and @value='VIEW']/bi:param[@name='VIEW' and @value]", BINamespaceManager.xmlnsmgr)

          If myquerynode IsNot Nothing Then
            lText += "[ Queryview:" + CType(myquerynode, System.Xml.XmlElement).GetAttribute("value") + "]"
          Else
            myquerynode = lElem.SelectSingleNode("./bi:param[@name='INITIAL_STATE' and @value='QUERY']/bi:param[@name='QUERY']", BINamespaceManager.xmlnsmgr)

            If myquerynode IsNot Nothing Then
              lText += "[Query:" + CType(myquerynode, System.Xml.XmlElement).GetAttribute("value") + "]"
            End If
          End If

          Dim lRow As New WADKeyValue
          lRow.mSortid = lCount
          lRow.mF4Type = "DP"
          lRow.KeyValue = lKey
          lRow.Text = lText
          lRow.isKeyValue = False
          lRow.mTMSTMP = DateTime.Now
          aResDTV.Add(lRow)
        Next
        AddNodeValueIfNecessary(aResDTV, iF4Key, iF4Type, True, iNode, iNode.MDParam.MANDATORY)

        aResDTV.F4Key = iF4Key
        aResDTV.EndInit()
        Return aResDTV

      Case Else
        ' An unexpected type is only traced, and the function then returns Nothing.
        Log.Trace.Fail("Unexpected type !?", "")
    End Select
  End Function

  '*********************************************
  ' Dealing with the decentral DIPs


  ''' <summary>We have several types of F4 KEYS
  ''' <br/>A: they distinguish by F4 semantics
  ''' <br/>B: second, some F4 values are common to all parameters of a role such as language
  ''' Such values should be replicated
  ''' <br/>there is a specific behaviour for dimensions: individual for SingleValuesParameters,
  '''       System.Collections.Common for authorized Values and prevbious settings
  ''' <br/>C: there is a class of previous settings for each parameter
  ''' </summary>
  Private Shared lEnforce As Boolean = False

  ''' <summary>
  ''' Shared switch read by ConstructF4SetServerNew. When it is set and the parameter has no F1HELP,
  ''' an ENFORCE_STRUCTURE=X row is added to the backend parameter table.
  ''' </summary>
  Public Shared Property EnforceStructureCall As Boolean
    Get
      Return lEnforce
    End Get
    Set(value As Boolean)
      lEnforce = value
    End Set
  End Property

  ''' <summary> Defines a datatype we can sort and "single provide" for fixed
  ''' value lists</summary>
  '''
  Private Shared smSets As New System.Collections.Hashtable
  ''' <summary>
  ''' smSets maps F4 key strings to WADKeyValueSet and is shared by all callers. cDTVNotConnected is
  ''' the single set returned for every "no value help" outcome, and callers recognize it by
  ''' reference. GetValueHelps overwrites its return code and messages with SetReturn, so its state
  ''' reflects the last such call.
  ''' </summary>
  Private Shared cDTVNotConnected As WADKeyValueSet

  ''' <summary> Defines a datatype we can sort and "single provide" for dyn.
  ''' keyparams values #(backend)</summary>

  Public Class RSWAD_VH_ERRORCODES
    ''' <summary>
    ''' These are bit flags in the server return code. GetValueHelps tests NeverValueHelp with And,
    ''' so a code of 192 (128 + 64) still counts as never. ResultToDTV records NOVALUESRETURNED when
    ''' a call succeeds without rows.
    ''' </summary>
    Public Const NoValueHelp As Integer = 64
    Public Const NeverValueHelp As Integer = 128
    Public Const NOVALUESRETURNED As Integer = 256
  End Class

#Region " F4 Classes "

  ''' <summary>
  ''' Row type tags that the Add routines store in WADKeyValue.mF4Type. The string value is what
  ''' gets stored, so F4AttribDyn stores "F4AttrDyn".
  ''' </summary>
  Public Class F4Type
    Public Const F4ItemPar As String = "F4ItemPar"
    Public Const F4Domain As String = "F4Domain"
    Public Const F4Attrib As String = "F4Attrib"
    Public Const F4AttribDyn As String = "F4AttrDyn"    'query time attrib F4
  End Class

#End Region

#Region " Adding F4 Values "

  ''' <summary>
  ''' Hook assigned by the host. It receives the resolved data provider element, which may be
  ''' Nothing, and the parameter table. The cache key comes by reference, so the hook can make the
  ''' key depend on the data provider.
  ''' </summary>
  Public Delegate Sub DelegAddDPToItParams(iDPNode As Xml.XmlElement, cTParams As RSWEBPUB_T_PARAMETER, ByRef cKey As String)
  Public Shared AddDPToItParams As DelegAddDPToItParams

  ''' <summary>
  ''' Shared field initializers run before this body, so smSets is an empty table either way. The
  ''' sentinel gets key "NC" and return code 64, the NoValueHelp flag.
  ''' </summary>
  Shared Sub New()
    smSets = New Hashtable
    cDTVNotConnected = New WADKeyValueSet("NC")
    cDTVNotConnected.ResultSubrc = 64
    cDTVNotConnected.F4Key = "NC"
  End Sub

#Region " F4 for Parameters "

  ''' <summary> Internal representation of F4Help-values - ParamSpecific</summary>
  Public Shared Sub AddF4Value(ByVal lRow As RRXWS_S_F4_LIST, ByVal iSYstem As String)
    ' Appends one backend row to the list keyed by item and parameter. ITEM "CHART_ITEM" with
    ' PARAMETER "TYPE" gives "F4ItemPar|CHART_ITEM|TYPE". The set is created on the first row for
    ' its key, and no marker row or EndInit is added here.
    Dim lValue As WADKeyValue
    Dim lKey As String

    lValue = New WADKeyValue
    lValue.mSortid = lRow.INDEX
    lKey = ConstructF4KeyItemPar(lRow.ITEM, lRow.PARAMETER)

    lValue.mF4Type = WADF4HelpProvider.F4Type.F4ItemPar
    lValue.KeyValue = lRow.VALUE
    lValue.Text = lRow.TEXT
    lValue.mTMSTMP = Date.Now

    lValue.mArtificial = False
    If smSets.ContainsKey(lKey) Then
      DirectCast(smSets(lKey), WADKeyValueSet).Add(lValue)
    Else
      Dim lValueEntry As New WADKeyValueSet(lKey)
      lValueEntry.Add(lValue)
      smSets.Add(lKey, lValueEntry)
    End If
  End Sub

  ''' <summary>Add F4 items (item-param specific ) to the valuehelp list </summary>
  Public Shared Sub AddF4Values(ByVal itParams As RRXWS_S_F4_LISTTable, ByVal iSystem As String)
    Dim lF4Entry As RRXWS_S_F4_LIST
    Dim le As System.Collections.IEnumerator

    ' Walks the table in its own order. Sort ids come from each row's INDEX, not from this loop.
    le = itParams.GetEnumerator
    While le.MoveNext
      lF4Entry = CType(le.Current, RRXWS_S_F4_LIST)
      AddF4Value(lF4Entry, iSystem)
    End While
  End Sub

#End Region

#Region " F4 for Attributes in non-dynamic valuehelp "

  ''' <Summary> Dynamic attributes valuehelp F4 mechanism </Summary>
  ''' <remarks></remarks>
  Public Shared Sub AddF4ValueATRF4Dynamic(ByVal iAttrib As String, ByVal lRow As RSWEBPUB_S_ATR_F4, ByVal iSystem As String)
    ' Same pattern as the item-parameter rows, keyed by "F4Attrib:" plus the attribute name. Every
    ' row gets sort id 1.
    Dim lValue As WADKeyValue
    Dim lKey As String

    lValue = New WADKeyValue
    'This is special item value, only one exists

    lValue.mSortid = 1
    lKey = ConstructF4KeyAttribute(iAttrib)

    lValue.mF4Type = WADF4HelpProvider.F4Type.F4AttribDyn
    lValue.KeyValue = lRow.CHAVL
    lValue.Text = lRow.TEXT

    lValue.mTMSTMP = DateTime.Now

    lValue.mArtificial = False
    If smSets.ContainsKey(lKey) Then
      DirectCast(smSets(lKey), WADKeyValueSet).Add(lValue)
    Else
      Dim lValueEntry As New WADKeyValueSet(lKey)
      lValueEntry.Add(lValue)
      smSets.Add(lKey, lValueEntry)
    End If

  End Sub

  Public Shared Sub AddF4ValuesATRF4Dynamic(ByVal iAttr As String, ByVal itParams As RSWEBPUB_S_ATR_F4Table, ByVal iSystem As String)
    Dim lF4Entry As RSWEBPUB_S_ATR_F4
    Dim le As System.Collections.IEnumerator

    le = itParams.GetEnumerator
    While le.MoveNext
      lF4Entry = CType(le.Current, RSWEBPUB_S_ATR_F4)
      AddF4ValueATRF4Dynamic(iAttr, lF4Entry, iSystem)
    End While
  End Sub

  ''' <summary>
  ''' Adds one backend attribute row under the caller's key and creates the set if needed. The set
  ''' is registered only after the row is in, under its own F4Key.
  ''' </summary>
  Public Shared Sub AddF4ServerValues(ByVal iF4Key As String, ByVal lRow As RSWEBPUB_S_ATR_F4, ByVal iSystem As String)
    Dim lValue As WADKeyValue
    Dim lDTV As WADKeyValueSet

    If smSets.ContainsKey(iF4Key) Then
      lDTV = CType(smSets(iF4Key), WADKeyValueSet)
    Else
      lDTV = New WADKeyValueSet(iF4Key)
    End If

    lValue = New WADKeyValue

    lValue.mSortid = 1
    'This is special item value, only one exists

    lValue.mF4Type = F4Type.F4AttribDyn

    lValue.KeyValue = lRow.CHAVL
    lValue.Text = lRow.TEXT

    lValue.mTMSTMP = DateTime.Now

    lValue.mArtificial = False
    lDTV.Add(lValue)

    If Not smSets.ContainsKey(iF4Key) Then
      smSets.Add(lDTV.F4Key, lDTV)
    End If

  End Sub

  ''' <summary>
  ''' Feeds each table row to the single-row overload with the same key. ConstructF4SetServerNew
  ''' clears the key first, so the cached set then holds only the latest server result.
  ''' </summary>
  Public Shared Sub AddF4ServerValues(ByVal iF4Key As String, ByVal itParams As RSWEBPUB_T_ATR_F4, ByVal iSystem As String)
    Dim lF4Entry As RSWEBPUB_S_ATR_F4
    Dim le As System.Collections.IEnumerator

    le = itParams.GetEnumerator
    While le.MoveNext
      lF4Entry = CType(le.Current, RSWEBPUB_S_ATR_F4)
      AddF4ServerValues(iF4Key, lF4Entry, iSystem)
    End While

  End Sub

#End Region

#Region " F4 for Dimensions "

  ''' <summary>
  ''' Adds one fixed value under "F4Domain:" plus the row's domain. The sort id is passed in by
  ''' AddF4Values.
  ''' </summary>
  Public Shared Sub AddF4Value(ByVal lRow As RRXW1_FIXVAL, ByVal iSystem As String, iIndex As Integer)
    Dim lValue As WADKeyValue
    Dim lDomain As String
    Dim lKey As String

    lValue = New WADKeyValue
    lValue.mSortid = iIndex
    lDomain = lRow.DOMAIN
    lKey = ConstructF4KeyDomain(lDomain)

    'It may also be, that incoming values have to be reordered or such ...
    lValue.mF4Type = F4Type.F4Domain
    lValue.KeyValue = lRow.CHAVL
    lValue.Text = lRow.TEXT
    lValue.mTMSTMP = DateTime.Now

    lValue.mArtificial = False
    If smSets.ContainsKey(lKey) Then
      DirectCast(smSets(lKey), WADKeyValueSet).Add(lValue)
    Else
      Dim lValueDTV As New WADKeyValueSet(lKey)
      lValueDTV.Add(lValue)
      smSets.Add(lKey, lValueDTV)
    End If
  End Sub

  ''' <summary>
  ''' The index runs across the whole table, not per domain. Rows for domains A, A, B get sort ids
  ''' 1, 2 and 3, so the B list starts at 3.
  ''' </summary>
  Public Shared Sub AddF4Values(ByVal itParams As RRXW1_FIXVALTable, ByVal iSystem As String)
    Dim lF4Entry As RRXW1_FIXVAL
    Dim le As System.Collections.IEnumerator
    Dim lIndex As Integer = 0

    le = itParams.GetEnumerator
    While le.MoveNext
      lF4Entry = CType(le.Current, RRXW1_FIXVAL)
      lIndex = lIndex + 1
      AddF4Value(lF4Entry, iSystem, lIndex)
    End While
  End Sub

#End Region

  ''' <summary>
  ''' Add MD provided ValueHelps (F4Type = 'LI')
  ''' to the buffer to make them available. They are converted in the DTVs
  ''' in that way they are stored as to be available ...
  ''' </summary>
  Public Shared Sub AddF4MDParamValues(ByVal iMDParam As WADcMDParam)
    ' lList only makes sure the %NV% marker is inserted once. The key is the same for every value,
    ' so the marker goes in after the first value and stays first because it is inserted at index
    ' 0. Values X and Y give rows %NV%, X (sort 1), Y (sort 2).
    Dim lList As New System.Collections.Hashtable

    Dim lMDEntry As WADcMetadata.ParamValueEntry

    ' Without metadata values nothing is cached, and getDtv's second lookup finds nothing.
    If iMDParam.fParamEntry.ParamValues Is Nothing Then
      Exit Sub
    End If

    Dim lValue As WADKeyValue
    Dim lValueSet As WADKeyValueSet
    Dim i As Integer = 0
    Dim lPrimKey As String = iMDParam.ParamName

    lValueSet = New WADKeyValueSet(ConstructF4KeyParamname(lPrimKey))

    For Each lMDEntry In iMDParam.fParamEntry.ParamValues

      i = i + 1
      ' Key and text both start as the value key, with sort id and index i. A caption, when
      ' present, replaces the text.
      lValue = New WADKeyValue(i, i, lMDEntry.ValueKey, lMDEntry.ValueKey, False, DateTime.Now, WADF4HelpProvider.F4Type.F4Domain, False, iMDParam.isKeyValue)
      If Not lMDEntry.Caption Is Nothing Then
        lValue.Text = lMDEntry.Caption
      End If
      lValueSet.Add(lValue)
      If Not lList.ContainsKey(lValueSet.F4Key) Then
        lList.Add(lValueSet.F4Key, "1")
        AddDefaultNodeValue(lValueSet, lValueSet.F4Key, "F4Domain", False)
      End If
    Next
    ' Hashtable.Add throws on an existing key, so this must run only while "F4Param:" plus the
    ' name is not cached, which getDtv checks before calling. The marker here is %NV% even for
    ' mandatory parameters, and the marker helpers keep it because they skip when either marker
    ' exists.
    smSets.Add(lValueSet.F4Key, lValueSet)
    lValueSet.EndInit()
  End Sub

#End Region

#Region " Getting F4 Values "

#Region " F4 for parameters "

  Public Shared Function ConstructF4SetServerNew(ByVal iNode As WADcParameterInstance, ByVal iPS As WADcMDParam, _
       ByVal aResDTV As WADKeyValueSet) As WADKeyValueSet
    ' The cache key starts as "F4:" plus the parameter name and grows through AddParamToItParams
    ' and the data provider hook. For example it becomes "F4:FOO;ATR_NAME=FOO" plus whatever the
    ' hook appends, and it is checked against smSets before any server call.
    Dim lTParams As New RSWEBPUB_T_PARAMETER
    Dim lKey As String = "F4:" + iPS.ParamName

    ' One logon attempt is made. If the connection is still missing, a warning is shown and the
    ' not-connected set is returned.
    If Not CommunicationFactory.Connected Then
      CommunicationFactory.LogOn(Nothing, True, BExSAPConnection.BExDebugLevel.Undefined)
    End If

    If Not CommunicationFactory.Connected Then
      BExSBMgr.SetSBMessage(New BExSBMsg(BExSBMsg.EnumBEXSBState.WARNING, WADR3Text.WADText("758", "Valuehelp for Parameter &1 not available ( not connected )", iNode.ParamName)))
      Return cDTVNotConnected
    ElseIf NeverValueHelp.isNeverValueHelp(iNode) Then
      BExSBMgr.SetSBMessage(New BExSBMsg(BExSBMsg.EnumBEXSBState.WARNING, WADR3Text.WADText("758", "Valuehelp for Parameter &1 not available ( not connected )", iNode.ParamName)))
      Return cDTVNotConnected
    Else
      Dim lxdocAUX, lxdocOBJ As BExXMLDoc
      Dim lMDItemName, lF4Key As String
      Dim lParamName As String = iPS.ParamName
      lxdocAUX = New BExXMLDoc
      Dim lF1Help As String = iPS.F1HELP

      ' With no F1HELP, the auxiliary document gets every data provider of the design and the
      ' object document is the context element. ENFORCE_STRUCTURE is passed with a literal as the
      ' key argument, so it reaches the parameter table but not the cache key.
      If lF1Help = String.Empty Then
        lF1Help = ""
        CollectAllDPs(lxdocAUX, iNode)
        lxdocOBJ = CollectContextNodeDocument(iNode)
        If EnforceStructureCall Then
          AddParamToItParams(lTParams, "ENFORCE_STRUCTURE", "X", "ENFORCE_STRUCTURE")
        End If
      Else
        lF1Help = ""
        If lF1Help.IndexOf("FD;") >= 0 Then
          lxdocAUX.LoadXml(iNode.Node.OwnerDocument.OuterXml)
        ElseIf lF1Help.IndexOf("A-DP;") >= 0 Then
          CollectAllDPs(lxdocAUX, iNode)
        ElseIf lF1Help.IndexOf("DP;") >= 0 Then
          CollectDP(lxdocAUX, iNode)
        End If
        If lF1Help.IndexOf("A-DP;") < 0 Then
          CollectAllDPs(lxdocAUX, iNode)
        End If
        lxdocOBJ = CollectContextNodeDocument(iNode)
        If lF1Help.IndexOf("CON;") >= 0 Then
          lxdocOBJ = CollectContextNodeDocument(iNode)
        End If
        If lF1Help.IndexOf("KAUX;") >= 0 Then
          lKey = lKey + "AUX=[" + lxdocAUX.OuterXml + "]"
        End If
        If lF1Help.IndexOf("KCON;") >= 0 Then
          lKey = lKey + "AUX=" + lxdocOBJ.OuterXml + "]"
        End If
      End If

      ' Makes sure the auxiliary document has a bi:bisp root with the data providers, which
      ' GetValueHelps asserts.
      If lxdocAUX.DocumentElement Is Nothing Then
        CollectAllDPs(lxdocAUX, iNode)
      End If
      AddParamToItParams(lTParams, "ATR_NAME", iPS.ParamName, lKey)
      AddDPToCTParams(iNode.Node, lTParams, lKey)
      ' The root of the object document decides both the planning-function route and the group
      ' name below.
      lMDItemName = lxdocOBJ.DocumentElement.GetAttribute("type")
      lF4Key = lKey

      ' A cache hit skips the server call. Markers are added to the caller's set, and that set is
      ' returned.
      If smSets.ContainsKey(lF4Key) Then
        AddNodeValueIfNecessary(aResDTV, lF4Key, "F4", True, iNode, iPS.MANDATORY)
        Log.Push(Log.Level.Verbose, "Found Result" + lF4Key, Nothing)
        Return aResDTV
      ElseIf Not CommunicationFactory.Connected Then
        Return cDTVNotConnected
      ElseIf lMDItemName = "EXECUTE_PLANNING_FUNCTION" Then
        Return VHPF(iNode, iPS, aResDTV)
      Else
        Dim lTAtrF4 As New RSWEBPUB_T_ATR_F4
        Dim lItemParam As New RSZWMD_X_ITEMPARAM
        lItemParam.MDITEMNAME = lMDItemName
        ' GROUPNAME encodes the kind of element the parameter belongs to: ITE, CMD or DP, and
        ' "???" for anything else.
        Select Case lxdocOBJ.DocumentElement.LocalName.ToUpper
          Case "ITEM"
            lItemParam.GROUPNAME = "ITE"
          Case "COMMAND"
            lItemParam.GROUPNAME = "CMD"
          Case "DATA_PROVIDER"
            lItemParam.GROUPNAME = "DP"
          Case Else
            lItemParam.GROUPNAME = "???"
        End Select
        lItemParam.NAMESPACEPREFIX = "BI"
        lItemParam.PARAMNAME = iPS.ParamName
        lItemParam.PARAMTYPE = iPS.ParamType.ToString
        lItemParam.PARAMCAT = iPS.ParamCat.ToString
        lItemParam.F4TYPE = iPS.F4TYPE
        lItemParam.F1HELP = iPS.F1HELP
        ' The parameter's XPath relative to the context element, which tells the server which
        ' parameter the help is for.
        Dim lAtrXPath As String = iNode.getCompactParamXPathBelowContext

        'Dropdown items with an unset binding type get a temporary value for the server call
        Dim lBindingTypeSet As Boolean = False
        ' For dropdown items, DATA_BINDING_TYPE in the object document is set before the call.
        ' "%NV%" becomes empty, and a missing value gets the metadata default. lBindingTypeSet
        ' records that the attribute must be removed afterwards.
        If lItemParam.MDITEMNAME = "DROPDOWN_ITEM" Then
          Dim lBindingType As Xml.XmlElement = CType(lxdocOBJ.SelectSingleNode("//bi:param[@name='DATA_BINDING_TYPE']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
          If lBindingType IsNot Nothing Then
            If lBindingType.HasAttribute("value") Then
              If lBindingType.GetAttribute("value") = "%NV%" Then
                lBindingType.SetAttribute("value", "")
                lBindingTypeSet = True
              End If
            ElseIf WADcMDParam.getMDParam(lBindingType) IsNot Nothing Then
              lBindingType.SetAttribute("value", WADcMDParam.getMDParam(lBindingType).fParamEntry.Value)
              lBindingTypeSet = True
            End If
          End If
        End If

        aResDTV = GetValueHelps(lTParams, lItemParam, lxdocAUX, lxdocOBJ, lAtrXPath, lTAtrF4, aResDTV)
        If aResDTV Is cDTVNotConnected Then
          NeverValueHelp.addNeverValueHelp(iNode)
          BExSBMgr.SetSBMessage(New BExSBMsg(BExSBMsg.EnumBEXSBState.WARNING, WADR3Text.WADText("758", "Valuehelp for Parameter &1 not available ( not connected )", iNode.ParamName)))
        End If

        ' The value attribute is removed rather than restored, so in both cases the element ends
        ' without a value attribute.
        If lBindingTypeSet Then
          Dim lBindingTypeParam As Xml.XmlElement = CType(lxdocOBJ.SelectSingleNode("//bi:param[@name='DATA_BINDING_TYPE']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
          If lBindingTypeParam IsNot Nothing AndAlso lBindingTypeParam.HasAttribute("value") Then
            lBindingTypeParam.RemoveAttribute("value")
          End If
        End If

        ' Nothing means GetValueHelps already reported an error for a non-zero return code.
        If aResDTV Is Nothing Then
          Return Nothing
        End If

        ' The cache entry is rebuilt from lTAtrF4, the attribute table filled by the server. The
        ' caller receives aResDTV, which ResultToDTV filled from the result string.
        DeleteF4KeyEntries(lF4Key)
        AddF4ServerValues(lF4Key, lTAtrF4, WADStatics.BWSystem)
        AddNodeValueIfNecessary(aResDTV, lF4Key, "F4", True, iNode, iPS.MANDATORY)
        aResDTV.F4Key = lF4Key
        Log.Push("$ Returning F4 for " + iPS.DEBUGSTRING + aResDTV.Count.ToString)
        Return aResDTV
      End If
    End If
  End Function

  Public Shared Function GetValueHelps(ByVal iTParams As RSWEBPUB_T_PARAMETER,
    ByVal lItemParam As RSZWMD_X_ITEMPARAM, ByVal lxdocAUX As BExXMLDoc, ByVal lxdocOBJ As BExXMLDoc, ByVal lAtrXPATH As String,
    ByVal eTChavt As RSWEBPUB_T_ATR_F4, ByVal aResDTV As WADKeyValueSet) As WADKeyValueSet
    ' Serializes both documents and calls RRXWS_WEBPUBGETVH between State.ServerCall and
    ' State.Free. It then decodes the outputs and turns them into rows, the shared not-connected
    ' set, Nothing, or the unchanged set.
    Dim lAUXString As String = lxdocAUX.ToIndentString
    Dim lOBJString As String = lxdocOBJ.ToIndentString
    'Kuerzungszauber !!
    If lOBJString.StartsWith("<bi:cmd_item_parameters") Then lOBJString = lOBJString.Replace("cmd_item_parameters", "item")
    If lOBJString.StartsWith("<bi:cmd_data_provider_parameters") Then lOBJString = lOBJString.Replace("cmd_data_provider_parameters", "data_provider")

    Log.Trace.Assert(lAUXString.StartsWith("<bi:bisp"), "No information provided")
    Log.Trace.Assert(lOBJString.StartsWith("<bi:item") OrElse lOBJString.StartsWith("<bi:command") OrElse lOBJString.StartsWith("<bi:data_provider"), "No information provided")

    ' WAD Temp Adjust 
    lAUXString = WADHTMLEntities.StringUCEntityEncodeIfNecessary(lAUXString)
    lOBJString = WADHTMLEntities.StringUCEntityEncodeIfNecessary(lOBJString)

    Dim loSUBRC As Integer   'result of RFC Call
    Dim loVHMode As String = "UNKNOWN"
    Dim loResultString As String
    Dim lVAlueHelpOutput As New RRXW3THTML
    Dim loMESSAGES As String
    Dim loBAPIRET2 As New BICS_PROV_T_MESSAGE

    State.ServerCall("RRXWS.RRXWS_WEBPUBGETVH", Nothing)
    Dim lMessageStatus As String   'Small explanation # will not be looked at here.

    Try
      CommunicationFactory.RRXWS.RRXWS_WEBPUBGETVH(lAUXString, lOBJString, lItemParam, lAtrXPATH, _
          loVHMode, loMESSAGES, loResultString, loSUBRC, iTParams, eTChavt, lVAlueHelpOutput, loBAPIRET2, _
          lMessageStatus)

      Dim lR As RZX2.BICS_PROV_T_MESSAGE = WADRFCMessageDisplay.ConvertRRXWSMessagesToRZX2Messages(loBAPIRET2)
      WADRFCMessageDisplay.processRFCResult(lR, loSUBRC, lMessageStatus, "RRXWS_WEBPUBGETVH")
    Catch ex As Exception
      ' Exceptions are processed and the flow continues with whatever return code and outputs are
      ' set.
      WADRFCMessageDisplay.ProcessRFCException(ex, loSUBRC, "RRXWS_WEBPUBGETVH")
    End Try
    State.Free()

    ' WAD Temp Unadjust 
    loMESSAGES = WADHTMLEntities.decodeXMLBase64IfRequired(loMESSAGES)
    loResultString = WADHTMLEntities.decodeXMLBase64IfRequired(loResultString)

    If BExTrace.TrcApp.TraceVerbose Then
      Log.Push(Log.Level.Verbose, "GETVH Subrc=" + loSUBRC.ToString, Nothing)
      Log.Push(Log.Level.Verbose, "GETVH Messages=" + loMESSAGES, Nothing)
    End If
    Dim lErrorLines As String = ""
    ' The output table lines are joined without separators and used as error or information text.
    For lLine As Integer = 0 To lVAlueHelpOutput.Count - 1
      lErrorLines += lVAlueHelpOutput(lLine).LINE
    Next
    If loMESSAGES <> String.Empty Then
      loMESSAGES = WADHTMLEntities.StringUCEntityDecodeIfNecessary(loMESSAGES)
    End If
    ' A non-empty result string takes precedence over the return code. Rows are built even when
    ' the code is non-zero, and ResultToDTV records the code on the set. With =, a Nothing string
    ' counts as empty.
    If loResultString <> String.Empty Then
      loResultString = WADHTMLEntities.StringUCEntityDecodeIfNecessary(loResultString)
      Return ResultToDTV(loResultString, aResDTV, loSUBRC, loMESSAGES)
    End If
    ' Any code containing the 128 bit yields the shared not-connected set, carrying this call's
    ' code and messages.
    If (loSUBRC And RSWAD_VH_ERRORCODES.NeverValueHelp) <> 0 Then
      cDTVNotConnected.SetReturn(loSUBRC, loMESSAGES)
      Return cDTVNotConnected
    End If
    ' Any other non-zero code is shown as an error and gives Nothing, which
    ' ConstructF4SetServerNew passes on.
    If loSUBRC <> 0 Then
      lErrorLines = "GetF4: RFC Error" + vbCrLf + lErrorLines
      Log.Push("RFC Error" + loSUBRC.ToString + " " + lErrorLines)

      BExSBMgr.SetSBMessage(New BExSBMsg(BExSBMsg.EnumBEXSBState.ERROR, lErrorLines))
      'failed here means perm failed
      Log.Debug.Fail("FIXTHIS", "")
      Return Nothing
    End If
    ' A zero code with no result string but with output lines shows them in an information box.
    ' The caller's set is returned unchanged.
    If lErrorLines <> "" Then
      Message.MsgBox(lErrorLines, MsgBoxStyle.Information, GlobalConst.AppTitle)
    End If
    Return aResDTV
  End Function


  ''' <summary>Value help server call for planning functions</summary>
  Friend Shared Function VHPF(iNode As WADcParameterInstance, iPS As WADcMDParam, _
       aResDTV As WADKeyValueSet) As WADKeyValueSet

    ' Value help for planning-function parameters via RSWAD_PF_WEBPUBGETVH. The whole owning
    ' document and the context element are sent as XML, together with the node's current value so
    ' dependent helps can use it.
    Dim loSUBRC As Integer     'result of the BAPI
    Dim loResultString As String  'fills the dtv
    Dim loMESSAGES As String 'any incoming messages

    Dim loITEM As New RSWAD.RSZWMD_X_ITEMPARAM

    'may be adjusted in next line
    loITEM.PARAMNAME = iNode.ParamName      'adjusting vh_data
    loITEM.PARAMTYPE = iNode.PARAMTYPE.ToString
    loITEM.VALUE = iNode.Value   'provide for dependent VHs!

    loITEM.MDITEMNAME = "EXECUTE_PLANNING_FUNCTION"
    Dim loWADWIN As String = iNode.ContextNode.OuterXml 'wad
    Dim lPLANNING_WAD_PACKAGE As String = "H"
    Dim loXPATH As String = iNode.getCompactParamXPathBelowContext
    Dim loAUX As String = ""
    Dim loBWSYS As String = iNode.ContextNode.OwnerDocument.OuterXml 'bisp
    Dim laTPARAMETERTable As New RSWAD.RSWEBPUB_T_PARAMETER
    Dim laTATPF4Table As New RSWAD.RSWEBPUB_T_ATR_F4
    Dim laTVALUEHELPT As New RSWAD.RRXW3THTML
    Dim laTMESSAGESTable As New RSWAD.BICS_PROV_T_MESSAGE
    State.ServerCall("RSWAD.RSWAD_PF_WEBPUBGETVH", Nothing)
    Dim lMessageStatus As String
    Try
      CommunicationFactory.RSWAD.RSWAD_PF_WEBPUBGETVH(loBWSYS, loWADWIN, loITEM, loXPATH, _
      lPLANNING_WAD_PACKAGE, loAUX, lMessageStatus, loMESSAGES, loResultString, loSUBRC, laTPARAMETERTable, _
          laTATPF4Table, laTVALUEHELPT, laTMESSAGESTable)
      WADRFCMessageDisplay.processRFCResult(laTMESSAGESTable, loSUBRC, lMessageStatus, "RSWAD_PF_WEBPUBGETVH")
    Catch ex As Exception
      ' The code returned by the exception handling replaces loSUBRC and decides the branch below.
      loSUBRC = WADRFCMessageDisplay.ProcessRFCException(ex, loSUBRC, "RSWAD_PF_WEBPUBGETVH")
      Log.Trace.Fail("RFC FAiled: " + ex.Message, "")
    End Try
    State.Free()
    'continue with the results !!!!
    loMESSAGES = ForceUTF8EncodingDeclarationinXML(loMESSAGES)
    loResultString = ForceUTF8EncodingDeclarationinXML(loResultString)
    ' A non-zero code is recorded on the set without adding rows, and a zero code fills it from
    ' the result string. The same reference is returned either way, including Nothing.
    If loSUBRC <> 0 Then
      If aResDTV Is Nothing Then
        'OK
      Else
        aResDTV.SetReturn(loSUBRC, loMESSAGES)
      End If
    Else
      Log.Push(Log.Level.Verbose, "VHPF Result=" + loResultString, Nothing)
      ResultToDTV(loResultString, aResDTV, loSUBRC, loMESSAGES)
    End If
    ' Messages are published after both branches, so they are set whether or not the call
    ' succeeded.
    WADsMessages.SetCurrentMessages(loMESSAGES)
    Return aResDTV
  End Function

  ''' <summary>simulates a server call</summary>
  Private Shared Function ConstructF4SetServerDummy(iNode As WADcParameterInstance, iPS As WADcMDParam, _
       aResDTV As WADKeyValueSet) As WADKeyValueSet


    ' Ignores its inputs and always hands back the shared not-connected set.
    aResDTV = cDTVNotConnected

    Return aResDTV

  End Function

  Public Shared Function ResultToDTV(iResultString As String, _
         iResDTV As WADKeyValueSet, iSubrc As Integer, iMessages As String) As WADKeyValueSet

    ' Parses the result with forced namespaces. It adds one row per unqualified valuehelp element,
    ' then one per m:value element, reading the key, text and keyindex attributes.
    Dim lResultDoc As New BExXMLDoc
    WADsBIXDoc.LoadXMLForcingNamespaces(lResultDoc, iResultString)
    'construct the DTV from the resultstring

    Dim ln As System.Xml.XmlNodeList = lResultDoc.SelectNodes("//valuehelp")
    ' i counts elements across both passes, so fallback indexes in the second pass continue from
    ' the first.
    Dim i As Long = 0
    Dim lnE As System.Xml.XmlElement

    For Each lnE In ln
      i = i + 1
      Dim lKey As String = lnE.GetAttribute("key")
      Dim lText As String = lnE.GetAttribute("text")
      Dim li As Long
      Try
        ' A missing or non-numeric keyindex makes Int64.Parse throw. The fallback is i + 1 after
        ' the increment, so the first such element gets 2 and the second gets 3.
        li = Int64.Parse(lnE.GetAttribute("keyindex"))
      Catch ex As Exception
        li = i + 1
      End Try
      iResDTV.Add(li, li, iResDTV.F4Key, lKey, lText, lText, True, DateTime.Now, "F1", False)
    Next

    ln = lResultDoc.SelectNodes("//m:value", BINamespaceManager.xmlnsmgr)

    For Each lnE In ln
      i = i + 1
      Dim lKey As String = lnE.GetAttribute("key")
      Dim lText As String = lnE.GetAttribute("text")
      Dim li As Long

      Try
        li = Int64.Parse(lnE.GetAttribute("keyindex"))
      Catch ex As Exception
        li = i + 1
      End Try
      iResDTV.Add(li, li, iResDTV.F4Key, lKey, lText, lText, True, DateTime.Now, "F1", False)
    Next

    ' iSubrc is ByVal, so only the value stored by SetReturn changes. A successful call with zero
    ' rows is recorded as 256.
    If i = 0 AndAlso iSubrc = 0 Then
      iSubrc = RSWAD_VH_ERRORCODES.NOVALUESRETURNED
    End If
    iResDTV.SetReturn(iSubrc, iMessages)
    Return iResDTV
  End Function

#End Region

  Private Shared Function CollectContextNodeDocument(ByVal iNode As WADcParameterInstance) As BExXMLDoc
    Dim lNode As Xml.XmlElement

    ' The object document sent to the server is rooted at the parameter's context element.
    lNode = iNode.ContextNode
    Dim lxdocA As New BExXMLDoc

    lxdocA.FromElement(lNode)

    Return lxdocA
  End Function


#Region " Collecting Data for F4 Accesses to server "

  Private Shared Sub AddParamToItParams(ByVal cTParams As RSWEBPUB_T_PARAMETER, ByVal iParam As String, ByVal iValue As String, ByRef cKey As String)
    ' Adds a name/value row and appends ";name=value" to cKey. Key "F4:FOO" with ATR_NAME and FOO
    ' becomes "F4:FOO;ATR_NAME=FOO". A caller that passes a literal as cKey changes only a
    ' temporary.
    Dim lRow As RSWEBPUB_S_PARAMETER = CType(cTParams.CreateNewRow(), RSWEBPUB_S_PARAMETER)
    lRow.PARAMETER = iParam
    lRow.VALUE = iValue
    cKey = cKey + ";" + iParam + "=" + iValue
    cTParams.Add(lRow)
  End Sub

  Private Shared Sub AddDPToCTParams(ByVal iNode As Xml.XmlElement, ByVal ctParams As RSWEBPUB_T_PARAMETER, ByRef cKey As String)
    Dim lDPElement As Xml.XmlElement = Nothing
    Dim lDPName As String = String.Empty
    ' Starts from the parameter element's parent and walks up to the nearest item or command in
    ' the bisp namespace. It reads that element's DATA_PROVIDER_REF and resolves the data provider
    ' of that name anywhere in the document. The hook receives Nothing when there is no reference
    ' or no such provider.
    Dim lParentNode As Xml.XmlNode = iNode.ParentNode

    If lParentNode IsNot Nothing Then
      lParentNode = iNode.ParentNode
      ' When no item or command ancestor exists, lParentNode ends as Nothing and no reference is
      ' looked up.
      While lParentNode IsNot Nothing AndAlso Not (lParentNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp" And (lParentNode.LocalName = "item" Or lParentNode.LocalName = "command"))
        lParentNode = lParentNode.ParentNode
      End While
      If lParentNode IsNot Nothing Then
        lDPElement = CType(lParentNode.SelectSingleNode("./bi:param[@name='DATA_PROVIDER_REF']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
      End If
      If lDPElement IsNot Nothing Then
        lDPName = lDPElement.GetAttribute("value")
      End If
      If lDPName = String.Empty Then
        lDPElement = Nothing
      Else
        lDPElement = CType(iNode.OwnerDocument.SelectSingleNode("//bi:data_provider[@name='" + lDPName + "']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
      End If
      ' The host assigns the shared delegate. Without one, no data provider parameters are added.
      If AddDPToItParams IsNot Nothing Then
        AddDPToItParams.Invoke(lDPElement, ctParams, cKey)
      End If
    End If
  End Sub

  Private Shared Sub CollectAllDPs(ByVal lxdocAUX As Xml.XmlDocument, ByVal iNode As WADcParameterInstance)
    Dim le As System.Collections.IEnumerator
    Dim ln As System.Xml.XmlNodeList
    Dim lNode As System.Xml.XmlNode

    ' An empty document first gets a bi:bisp root with the standard namespace declarations.
    If lxdocAUX.OuterXml = "" Then
      lxdocAUX.LoadXml("<bi:bisp " + BINamespaceManager.standardnmsdeclaration + "/>")
    End If

    If Not iNode Is Nothing Then
      ' Deep copies of all data providers are imported, because nodes from another document cannot
      ' be appended directly. Calling this twice on the same document appends them twice.
      ln = iNode.ContextNode.OwnerDocument.SelectNodes("//bi:data_provider", BINamespaceManager.xmlnsmgr)
      le = ln.GetEnumerator
      While le.MoveNext
        lNode = CType(le.Current, Xml.XmlNode)
        Dim lNode2 As Xml.XmlNode = lxdocAUX.ImportNode(lNode, True)
        lxdocAUX.DocumentElement.AppendChild(lNode2)
      End While
    End If
  End Sub

  Private Shared Sub CollectDP(ByVal lxdocAUX As Xml.XmlDocument, ByVal iNode As Xml.XmlElement)
    If Not iNode Is Nothing Then
      Dim lNode As Xml.XmlElement
      lNode = WADsBIXDoc.GetBIContextElement(iNode, False)
      If Not lNode Is Nothing Then
        Dim lDP_Name As String = WADsBIXDoc.getPrimaryTargetDataProviderName(lNode)
        If lDP_Name <> String.Empty Then
          Dim lDP_element As Xml.XmlElement = CType(iNode.OwnerDocument.SelectSingleNode("//bi:data_provider[@name='" + lDP_Name + "']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
          If Not lDP_element Is Nothing Then
            If lxdocAUX.OuterXml = String.Empty Then
              lxdocAUX.LoadXml(lDP_element.OuterXml)
            Else
              lxdocAUX.DocumentElement.AppendChild(lxdocAUX.ImportNode(lDP_element, True))
            End If
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Adds only the primary target data provider of the context element. In an empty document it
  ''' becomes the root itself; otherwise a copy is appended.
  ''' </summary>
  Private Shared Sub CollectDP(ByVal lxdocAUX As Xml.XmlDocument, ByVal iNode As WADcParameterInstance)
    If Not iNode Is Nothing Then
      Dim lNode As Xml.XmlElement
      lNode = iNode.ContextNode
      If Not lNode Is Nothing Then
        Dim lDP_Name As String = WADsBIXDoc.getPrimaryTargetDataProviderName(lNode)
        If lDP_Name <> String.Empty Then
          Dim lDP_element As Xml.XmlElement = CType(iNode.ContextNode.OwnerDocument.SelectSingleNode("//bi:data_provider[@name='" + lDP_Name + "']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
          If Not lDP_element Is Nothing Then
            If lxdocAUX.OuterXml = String.Empty Then
              lxdocAUX.LoadXml(lDP_element.OuterXml)
            Else
              lxdocAUX.DocumentElement.AppendChild(lxdocAUX.ImportNode(lDP_element, True))
            End If
          End If
        End If
      End If
    End If
  End Sub
#End Region

#Region " Maintain F4 Sets "

  Private Shared Sub DeleteF4KeyEntries(ByVal iF4Key As String)
    ' Removing the key makes the next lookup rebuild or refetch the list.
    If smSets.ContainsKey(iF4Key) Then
      smSets.Remove(iF4Key)
    End If
  End Sub

#End Region

#End Region

#Region " Dealing with mandatory and not mandatory"


  Private Shared Sub AddDefaultNodeValue(ByVal iDTA As WADKeyValueSet, ByVal iF4Key As String, ByVal iF4Type As String, ByVal ivolatile As Boolean)
    Dim ln As String = "F4KEY = '" + iF4Key + "'"
    With iDTA
      ' The "no value" row uses sort id 0 and DateTime.MinValue. It is inserted at index 0, so it
      ' leads the list.
      Dim lV As New WADKeyValue(0, 0, "%NV%", GlobalConst.cNOVALUEFixText, ivolatile, DateTime.MinValue, iF4Type, False, iDTA.isKeyValue)
      .Insert(0, lV)
    End With
  End Sub

  Private Shared Sub AddMandatoryNodeValue(ByVal iDTA As WADKeyValueSet, ByVal iF4Key As String, ByVal iF4Type As String, ByVal ivolatile As Boolean)
    Dim ln As String = "F4KEY = '" + iF4Key + "'"
    With iDTA
      ' The mandatory variant inserts "%NM%" with the mandatory fixed text at the top.
      Dim lV As New WADKeyValue(0, 0, "%NM%", GlobalConst.cMANDATORYFixText, ivolatile, DateTime.MinValue, iF4Type, False, iDTA.isKeyValue)
      .Insert(0, lV)
    End With
  End Sub

  Private Shared Sub AddDefaultNodeValueIfNecessary(ByVal iresdtv As WADKeyValueSet, ByVal iF4Key As String, ByVal iF4Type As String, _
                 ByVal ivolatile As Boolean)
    ' Both IfNecessary helpers skip when either marker exists. A set therefore gets at most one
    ' marker from them, and whichever marker came first stays.
    If Not iresdtv.hasKeyValue("%NV%") AndAlso Not iresdtv.hasKeyValue("%NM%") Then
      AddDefaultNodeValue(iresdtv, iF4Key, iF4Type, ivolatile)
    End If
  End Sub

  Private Shared Sub AddMandatoryNodeValueIfNecessary(ByVal iresdtv As WADKeyValueSet, ByVal iF4Key As String, ByVal iF4Type As String, _
                 ByVal ivolatile As Boolean)
    If Not iresdtv.hasKeyValue("%NM%") AndAlso Not iresdtv.hasKeyValue("%NV%") Then
      AddMandatoryNodeValue(iresdtv, iF4Key, iF4Type, ivolatile)
    End If
  End Sub

  Private Shared Sub AddNodeValueIfNecessary(ByVal iresdtv As WADKeyValueSet, ByVal iF4Key As String, ByVal iF4Type As String, _
           ByVal ivol As Boolean, ByVal iNode As Xml.XmlElement, ByVal iMand As Boolean)
    With iresdtv
      If Not iMand Then
        AddDefaultNodeValueIfNecessary(iresdtv, iF4Key, iF4Type, ivol)
      Else
        AddMandatoryNodeValueIfNecessary(iresdtv, iF4Key, iF4Type, ivol)
      End If
    End With
    If Not iNode Is Nothing Then
      Dim lValue As String = iNode.GetAttribute("value")
      If lValue = "??" Then
        lValue = "%NV%"
        iNode.SetAttribute("value", "%NV%")
      Else
        If Not iresdtv.hasKeyValue(lValue) AndAlso Not iMand Then
          Dim lKeyValue As New WADKeyValue
          lKeyValue.mSortid = 1
          lKeyValue.mF4Type = iF4Type
          lKeyValue.KeyValue = lValue
          lKeyValue.Text = iNode.GetAttribute("text")
          If lKeyValue.Text = String.Empty Then lKeyValue.Text = lValue
          lKeyValue.mTMSTMP = DateTime.Now
          lKeyValue.mArtificial = True
          iresdtv.Insert(0, lKeyValue)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Marker handling for parameter instances: the mandatory flag picks %NM% or %NV%, and a "??"
  ''' node value is rewritten to "%NV%". Unlike instanceLocalizeAndCopy, it adds no row for a value
  ''' missing from the list.
  ''' </summary>
  Private Shared Sub AddNodeValueIfNecessary(ByVal iresdtv As WADKeyValueSet, ByVal iF4Key As String, ByVal iF4Type As String, _
            ByVal ivol As Boolean, ByVal iNode As WADcParameterInstance, ByVal iMand As Boolean)

    'Improve the meaning of the resultsets
    If Not iMand Then
      AddDefaultNodeValueIfNecessary(iresdtv, iF4Key, iF4Type, ivol)
    Else
      AddMandatoryNodeValueIfNecessary(iresdtv, iF4Key, iF4Type, ivol)

    End If
    Dim ln As String = "F4KEY = '" + iF4Key + "'"
    If iNode.Value = "??" Then
      iNode.Value = "%NV%"
    End If
  End Sub


  ''' <summary>
  ''' This is important, as all values in the XML may have a different text!!
  ''' </summary>
  Private Shared Function instanceLocalizeAndCopy(ByVal iresdtv As WADKeyValueSet, _
       ByVal iF4Key As String, ByVal iF4Type As String, ByVal ivol As Boolean, ByVal iNode As WADcParameterInstance, ByVal iMand As Boolean) _
                                                   As WADKeyValueSet
    'Improve the meaning of the resultsets

    If Not iMand Then
      ' Markers go into the incoming set before the new set is built from it. When the incoming
      ' set is a cached or shared one, such as the not-connected set, that set receives the marker
      ' as well.
      AddDefaultNodeValueIfNecessary(iresdtv, iF4Key, iF4Type, ivol)
    Else
      AddMandatoryNodeValueIfNecessary(iresdtv, iF4Key, iF4Type, ivol)
    End If

    Dim ln As String = "F4KEY = '" + iF4Key + "'"

    'come to think of it - the values are copied locally, they have to get
    'the text replaced with the previous one if such is available
    iresdtv = New WADKeyValueSet(iresdtv, True)
    ' When the previous value is not %NV%, the row found under cNOVALUEFixText gets a text built
    ' by cNoValueText. It uses the previous value text, or the text of the row for that value if
    ' one exists.
    If Not iNode.PrevValue = "%NV%" Then
      Dim lNV As WADKeyValue = iresdtv.GetValueKey(GlobalConst.cNOVALUEFixText)
      If Not lNV Is Nothing Then
        lNV.Text = GlobalConst.cNoValueText(iNode.PrevValueText)
        Dim lPV As WADKeyValue = iresdtv.GetValueKey(iNode.PrevValueText)
        If Not lPV Is Nothing Then
          lNV.Text = GlobalConst.cNoValueText(lPV.Text)
        End If
      End If
    End If

    ' The node keeps the new set, the same one returned below.
    iNode.ValueKeySet = iresdtv

    Dim lValue As String = iNode.Value
    ' "??" is treated as no value. The node is rewritten and the set is returned without extra
    ' rows.
    If lValue = "??" Then
      lValue = "%NV%"
      'Removing it causes some pain ???!
      iNode.Value = "%NV%"
    ElseIf iresdtv.hasKeyValue(lValue) Then
      Return iresdtv
    ElseIf iMand Then
      'no safe way to provide "undefined" values ...
      Return iresdtv
    Else
      'add a Key Value as the node references it and is not defined in F4...
      Dim lNew As New WADKeyValue
      ' A non-mandatory value missing from the list is appended as an artificial row whose key and
      ' text both equal the value, so it stays selectable. A value "Q_OLD" that is not offered
      ' becomes a last row "Q_OLD".
      lNew = New WADKeyValue(1, 1, lValue, iNode.Value, ivol, DateTime.Now, iF4Type, True, iIsKeyValue:=iNode.MDParam.isKeyValue)
      iresdtv.Add(lNew)
      Return iresdtv
    End If

    Return iresdtv
  End Function


#End Region


#Region " F4 Key Handling "

  ''' <summary>Uses the Paramspec to find appropriate F4 key do determine the values to be offered
  ''' The key system is important as it allows generic handlers#(AddF4Values) to
  ''' provide data into the repository and specific or generic building mechanisms to
  ''' collect the data it versaF4Set returned</summary>
  Private Shared Function ConstructF4Key(ByVal iXEl As WADcMDParam, _
               ByRef eVolatile As Boolean, ByRef eF4Type As String) As String
    ' Derives the cache key and sets the type and volatility outputs. F4TYPE "LI" for parameter
    ' FOO gives "F4Param:FOO" and leaves both outputs untouched. "DS" gives the shared data
    ' provider key with volatile True. An unlisted type "XY" gives cSAPF4URN plus "XXXX",
    ' non-volatile, with eF4Type "F4Domain:XY".
    Dim lParamName As String = iXEl.ParamName

    If iXEl.F4TYPE = "LI" Then
      Return WADF4HelpProvider.ConstructF4KeyParamname(iXEl.ParamName)
    ElseIf iXEl.F4TYPE = "F4" Then
      ' Returns a fixed key and leaves eF4Type unchanged, so getDtv sees no type unless an F4D
      ' override supplies one.
      Return "---NEVER---"
    Else
      Dim lF4Type As String = "XXXX"
      eF4Type = iXEl.F4TYPE

      If eF4Type = "DP" Or eF4Type = "DQ" Or eF4Type = "DS" Then
        eVolatile = True
        Return "urn:SAP:BI:WADF4:DP:XXXX:"
      ElseIf eF4Type = "IN" Then
        eVolatile = True
        Return "urn:SAP:BI:WADF4:IN:XXXX:"
      ElseIf (lF4Type.Length > 0) Then
        eVolatile = False
        eF4Type = "F4Domain:" + eF4Type
        Return WADF4HelpProvider.cSAPF4URN + lF4Type
      Else
        Log.Debug.Fail("Unknown F4 Type" + iXEl.DEBUGSTRING, "")
      End If
    End If
  End Function

  ''' <summary>
  ''' The key builders use distinct prefixes that keep the key families apart in the one shared
  ''' table. Domain "D1" gives "F4Domain:D1" and attribute "A1" gives "F4Attrib:A1".
  ''' </summary>
  Protected Shared Function ConstructF4KeyDomain(ByVal iDomain As String) As String
    Return "F4Domain:" + iDomain
  End Function

  Protected Shared Function ConstructF4KeyParamname(ByVal iParamname As String) As String
    'Never change doesn't occur to a fixedvalue-list
    Return "F4Param:" + iParamname
  End Function

  Protected Shared Function ConstructF4KeyAttribute(ByVal iAttrib As String) As String
    Return "F4Attrib:" + iAttrib
  End Function

  ''' <summary>
  ''' The item and parameter are joined with "|", so both parts stay in the key.
  ''' </summary>
  Protected Shared Function ConstructF4KeyItemPar(ByVal iItemname As String, ByVal iParameter As String) As String
    Return "F4ItemPar|" + iItemname + "|" + iParameter
  End Function

  Private Shared Function GetTemplateID(ByVal iXEL As Xml.XmlElement) As String
    Dim lParNode As Xml.XmlNode = iXEL
    While (lParNode.ParentNode IsNot Nothing)
      lParNode = lParNode.ParentNode

      Try
        Dim loTmpltID As String = CType(lParNode, Xml.XmlElement).GetAttribute("templateid")
        If loTmpltID <> String.Empty Then
          Return loTmpltID
        Else
        End If
      Catch ex As Exception
      End Try
    End While
    Return ""
  End Function

  Public Shared Function CheckValue(ByVal iNode As Xml.XmlElement) As EnumF4ValueCheck
  End Function

  ''' <summary>
  ''' Prefix for the keys that ConstructF4Key builds for unlisted types.
  ''' </summary>
  Private Const cSAPF4URN As String = "urn:SAP:BI:WADF4:"

  ''' <summary>
  ''' Result categories for a value check: zero is OK, negative is an error, and positive values
  ''' mark unknown or warning.
  ''' </summary>
  Public Enum EnumF4ValueCheck As Integer
    OK = 0
    [ISERROR] = -1
    [ISUNKNOWN] = 1
    [ISWARNING] = 2
  End Enum

#End Region

End Class
