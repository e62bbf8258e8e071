Imports System.Xml
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.wad.wadconst

''' <summary>
''' Shared across all callers for the life of the process and never cleared. Entries are keyed by
''' item type and are added only by GetSELSnippetAsXmlDocument.
''' </summary>
Public Class WADSelectorIntegration
  'CtIT CR 9736: Speed Up WT Creation Time
  'static cache for the SEL snippet XML per item type
  Private Shared phCachedSELSnippets As Hashtable = New Hashtable
  '
  Public Shared Function IsSelectorTriggerParameter(ByVal iItemType As String, ByRef iParamInstance As WADcParameterInstance, _
      Optional ByVal iAlreadyCalledFromSelectorCheck As Boolean = False) As Boolean
    'iAlreadyCalledFromSelectorCheck should be called with true only from places that have already called "IsSelectorTriggerParameter"
    If (iAlreadyCalledFromSelectorCheck = True) Then
      'no need to check for iParamInstance being a target of a value selector
      'CtIT CR 9736: Speed Up WT Creation Time
      Return False
    End If
    'The function called is not to recursive checking for the parameter. Thus the caller has to go through the object recursively.
    Dim xmlDoc As XmlDocument = WADSelectorIntegration.GetSELSnippetAsXmlDocument(iItemType)
    ' Nothing comes back for an empty type or for a type without a SEL snippet.
    If xmlDoc Is Nothing Then
      Return False
    End If
    Log.Trace.Assert(xmlDoc IsNot Nothing, "No information provided")
    ' ".//" finds trigger elements at any depth of the snippet. The "bi" prefix must be mapped in
    ' BINamespaceManager.xmlnsmgr.
    Dim xmlls As XmlNodeList = xmlDoc.SelectNodes(".//bi:trigger", BINamespaceManager.xmlnsmgr)
    If xmlls Is Nothing OrElse xmlls.Count = 0 Then
      Return False
    End If
    Dim node As XmlNode
    For Each node In xmlls
      If TypeOf (node) Is XmlElement Then
        Dim el As XmlElement = CType(node, XmlElement)
        Dim selectoriparam As String = el.GetAttribute("parameter")
        ' An empty parameter attribute ends the whole check with False, and later triggers are not
        ' examined.
        If selectoriparam Is Nothing OrElse selectoriparam.Equals(String.Empty) Then
          Log.Trace.Fail("Metadata for item/command " & iItemType & " are flawed.", "")
          Return False
        End If
        ' GetAttribute returns an empty string for a missing attribute, so only an exact "X" sets
        ' forallinstances. The comparison is case-sensitive here.
        Dim selfai As String = el.GetAttribute("forallinstances")
        Dim forallinstances As Boolean = False
        If selfai Is Nothing OrElse selfai.Equals("X") Then
          forallinstances = True
        End If
        Dim selectoriparamSplit() As String
        ' With forallinstances the whole attribute is one parameter name, found at any depth.
        ' Otherwise it is a path matched level by level from the root.
        If forallinstances Then
          'one element - the name of the param
          ReDim selectoriparamSplit(0)
          selectoriparamSplit(0) = selectoriparam
        Else
          selectoriparamSplit = WADSelectorIntegration.SplitPathIntoPartsSeparatedBySlashIgnoringBrackets(selectoriparam)
        End If
        Dim mdGroup As WADcMDParam = WADcMDParam.ConstructParameterTree(iItemType, WADsPrepareParameterSet.EnumParameterSortOrder.GroupedFull)
        ' Split always yields at least one part, so this block is always entered. A trigger that
        ' does not match leaves the decision to the later trigger elements.
        If selectoriparamSplit.Length > 0 Then
          Dim i As Integer = 0
          Dim selectoriparampart As String
          Dim tempmd As WADcMDParam = mdGroup
          Dim newtempmd As WADcMDParam
          If forallinstances Then
            selectoriparampart = CStr(selectoriparamSplit.GetValue(0))
            ' The search is depth-first, so the first context parameter with that name wins even
            ' when the tree holds the name more than once.
            newtempmd = WADSelectorIntegration.MDParamHasChildMDParamWithNameRecursive(tempmd, selectoriparampart)
            If newtempmd Is Nothing Then
              'no match, try the next trigger
            Else
              ' Identity is checked first. A different metadata object with the same ParamName
              ' also counts as a match.
              If iParamInstance.MDParam Is newtempmd Then
                Return True
              Else
                'having the same IC but being two different objects is not enough to assume it got selected from it.
                'Thus the paths are checked 
                If iParamInstance.MDParam.ParamName.Equals(newtempmd.ParamName) Then
                  Return True
                Else
                  'no match, try the next trigger
                End If
              End If
            End If
          Else
            For Each selectoriparampart In selectoriparamSplit
              ' Each part must be a child of the previous level, with groups looked through. A
              ' missing part ends the check of this trigger.
              newtempmd = WADSelectorIntegration.MDParamHasChildMDParamWithName(tempmd, selectoriparampart)
              If newtempmd Is Nothing Then
                Log.Trace.Fail("Metadata for item/command " & tempmd.ParamName & " seem to be flawed.", "")
                Exit For
              End If
              tempmd = newtempmd
              i += 1
              ' Only the last part is checked against the instance, and only by name. For "A/B"
              ' the trigger matches when iParamInstance.ParamName equals "B".
              If i = selectoriparamSplit.Length Then
                'the last actual element is now compared by string
                If iParamInstance.ParamName = CStr(selectoriparamSplit.GetValue(selectoriparamSplit.Length - 1)) Then
                  Return True
                End If
              End If
            Next selectoriparampart
          End If
        End If
      End If
    Next node
    Return False
  End Function
  '
  'this function is called from the parameter view if the parameter is a trigger parameter
  'it has to return a matching trigger node (unfortunately therer might be more than one)
  Public Shared Function GetTriggerXmlElementForParam(ByRef iParamInstance As WADcParameterInstance) As XmlElement
    ' An empty type skips the block, and the function returns Nothing.
    Dim itemtype As String = iParamInstance.ContextNode.GetAttribute("type")
    If (Not itemtype Is Nothing) AndAlso (Not itemtype.Equals(String.Empty)) Then
      Dim xmlDoc As XmlDocument = WADSelectorIntegration.GetSELSnippetAsXmlDocument(itemtype)
      If xmlDoc Is Nothing Then
        Log.Trace.Fail("SEL Metadata are flawed for type " & itemtype, "")
        Return Nothing
      End If
      Dim cParamName As String = iParamInstance.ParamName
      Dim xmlls As XmlNodeList = xmlDoc.SelectNodes(".//bi:trigger", BINamespaceManager.xmlnsmgr)
      Dim node As XmlNode
      Dim el As XmlElement
      Dim triggernodes As New ArrayList
      Dim triggernodesall As New ArrayList
      For Each node In xmlls
        If TypeOf (node) Is XmlElement Then
          el = CType(node, XmlElement)
          ' This is a plain suffix test, so a longer name with the same ending also qualifies. The
          ' path check below narrows only the individual triggers.
          If el.GetAttribute("parameter").EndsWith(cParamName) Then
            'there might be parameters with forallinstances and specific one
            If el.HasAttribute("forallinstances") AndAlso el.GetAttribute("forallinstances").ToUpper().Equals("X") Then
              'too many results are ok for the forallinstnces - there we need the easy way
              ' still we must handle the problem to detect a too short parameter name 
              triggernodesall.Add(el)
            Else
              triggernodes.Add(el)
            End If
          End If
        End If
      Next node
      ' A single individual trigger with no forallinstances candidate is returned without checking
      ' its path.
      If triggernodes.Count = 1 AndAlso triggernodesall.Count = 0 Then
        'OK - unique, most simple - we are done. (Actually this should be true in most cases)
        Return triggernodes(0)
      ElseIf triggernodes.Count > 0 Then

        '... we now have three steps which might be needed.
        '    1. No consideration of index - e.g. obligatory linked tables
        '    2. Consider the first index. Ignore subsequent indices e.g. "Favorite Report"
        '    3. For all subsequent indexes: evaluate also those
        '  => we now solely have step 2 passed.
        Dim selfullnamesplit() As String = WADSelectorIntegration.SplitPathIntoPartsSeparatedBySlashIgnoringBrackets(iParamInstance.getCompactParamXPathBelowContext())
        Dim onetrigger As XmlElement
        Dim triggerlsplit() As String
        Dim equal As Boolean = True
        For Each onetrigger In triggernodes
          equal = True
          triggerlsplit = WADSelectorIntegration.SplitPathIntoPartsSeparatedBySlashIgnoringBrackets(onetrigger.GetAttribute("parameter"))
          ' Only triggers with as many path parts as the instance path are compared part by part.
          If selfullnamesplit.Length = triggerlsplit.Length Then
            'not just endswith it gets more complex here...
            Dim selpart As String
            Dim triggerlpart As String
            Dim i As Integer = 0
            For Each selpart In selfullnamesplit
              If equal Then
                triggerlpart = CStr(triggerlsplit.GetValue(i))
                'startswith allows for parameters below collections to be selected
                If selpart.StartsWith(triggerlpart) Then
                  equal = True
                Else
                  equal = False
                End If
                i += 1
              End If
            Next selpart
            If equal Then
              'actually should be true
              Return onetrigger
            End If
          End If
        Next onetrigger
        ' Individual candidates existed but none matched the path. Without a forallinstances
        ' fallback the result is Nothing.
        If triggernodesall.Count = 0 Then
          'if there is no search_all_instances trigger, only mandatory individual triggers left
          'the case occurs for mandatory selectors. These will never be considered by automatic selection
          'only the mandatory setter will adress them. the parameter will get in by other means then. The xml part simply refers the default to be displayed
          Log.Trace.Fail("Selector mapping: No matching SEL trigger element for " & itemtype & ". The SEL snippet definition is inconsistent - value help was called for a parameter where no path definition is in SEL snippet. ", "")
          Return Nothing
        End If
      End If
      ' Reached when forallinstances candidates exist and there were no individual candidates, or
      ' none of them matched.
      If triggernodesall.Count = 1 Then
        Return triggernodesall(0)
      ElseIf triggernodesall.Count > 0 Then
        'do not know what to do on multiple matches
        Log.Debug.Fail("More than one matching SEL trigger element with forallinstances for " & itemtype & ". ", "")
        ' With several candidates the first in document order is used.
        Return triggernodesall(0)
      End If
      ' Reached only when no trigger's parameter attribute ends with the parameter name.
      Log.Trace.Fail("The metadata mapping should have found a trigger xml for SEL snippet of " & itemtype & ", was was unable to do so. ", "")
      Return Nothing
    End If
    'toplevel item
  End Function
  'the method does not add any context to the returned iParamInstance and always returns true now
  Public Shared Function IsSelectorContextProvided(ByRef iParamInstance As WADcParameterInstance) As Boolean
    Return True
  End Function
  'CtIT CR 16473: SRA and VRA selectors not sorted due to brackets in the parameter names
  Public Shared Function SplitPathIntoPartsSeparatedBySlashIgnoringBrackets(ByVal iPath As String) As String()
    ' Splits on every "/", also inside brackets. "A//B" gives "A", "", "B", and an empty path
    ' gives one empty part.
    Dim pathseparators(0) As Char
    pathseparators(0) = "/"c
    Return iPath.Split(pathseparators)
  End Function
  '
  Public Shared Function ConvertPathToXPathAddingBiParamIfNecessary _
  (ByVal iPath As String, ByRef iParameterInstance As WADcParameterInstance) As String
    ' Example: for "bi:X/Y", where the instance node or an ancestor named Y carries index="2", the
    ' result is "bi:param[@name='X']/bi:param[@name='Y' and @index='2']".
    Dim returnpath As String = ""
    Dim pathseparators(0) As Char
    pathseparators(0) = "/"c
    Dim pathparts() As String = iPath.Split(pathseparators)
    Dim pathpart As String
    For Each pathpart In pathparts
      ' A part containing "[" is taken to hold its own predicate and gets no index lookup.
      If pathpart.IndexOf("[") = -1 Then
        Dim pathparamname As String
        If pathpart.IndexOf("bi:param") = 0 Then
          pathparamname = pathpart.Substring(0)
        ElseIf pathpart.IndexOf("bi:") = 0 Then
          pathparamname = pathpart.Substring(3)
        Else
          pathparamname = pathpart
        End If
        Dim hasindex As Boolean = False
        Dim index As Integer = -1
        index = WADSelectorIntegration.FindIndexOfParameterIfAvailable(pathparamname, iParameterInstance)
        If index <> -1 Then
          hasindex = True
        End If
        If hasindex Then
          returnpath = returnpath & "bi:param[@name='" & pathparamname & "' and @index='" & index & "']"
        Else
          returnpath = returnpath & "bi:param[@name='" & pathparamname & "']"
        End If
      Else
        'is that actually allowed?
        Log.Trace.Fail("NIY", "")
        If pathpart.IndexOf("bi:param") = 0 Then
          returnpath = returnpath & pathpart
        ElseIf pathpart.IndexOf("bi:") = 0 Then
          returnpath = returnpath & "bi:param" & pathpart.Substring(3)
        Else
          returnpath = returnpath & "bi:param" & pathpart
        End If
      End If
      ' This is a reference comparison with the last array element. Split creates a separate
      ' string per non-empty part, so an earlier part with the same text still gets its "/".
      If pathparts.GetValue(pathparts.Length - 1) IsNot pathpart Then
        returnpath = returnpath & "/"
      End If
    Next pathpart
    Return returnpath
  End Function
  'CtIT CR 16473: SRA and VRA selectors not sorted due to brackets in the parameter names
  Private Shared Function FindIndexOfParameterIfAvailable(ByVal iParameterName As String, ByRef iParameterInstance As WADcParameterInstance) As Integer
    ' Walks from the instance node up through its ancestors. The nearest element with that name
    ' and a non-empty index wins, and Integer.Parse throws on a non-numeric index.
    Dim tempnode As XmlElement = iParameterInstance.Node
    While tempnode IsNot Nothing
      Dim tempname As String = tempnode.GetAttribute("name")
      If Not (tempname Is Nothing OrElse tempname.Equals(String.Empty)) Then
        If tempname.Equals(iParameterName) Then
          Dim tempindex As String = tempnode.GetAttribute("index")
          If Not (tempindex Is Nothing OrElse tempindex.Equals(String.Empty)) Then
            Return Integer.Parse(tempindex)
          End If
        End If
      End If
      ' The document element's parent is the XmlDocument, so TryCast gives Nothing there and the
      ' loop ends.
      tempnode = TryCast(tempnode.ParentNode, XmlElement)
    End While
    Return -1
  End Function
  '
  Private Shared Function MDParamHasChildMDParamWithNameRecursive(ByRef iParentParam As WADcMDParam, ByVal iName As String) As WADcMDParam
    ' Direct children, seen through groups, are tried before any deeper level. After that, each
    ' child's subtree is searched in order.
    Dim ret As WADcMDParam = WADSelectorIntegration.MDParamHasChildMDParamWithName(iParentParam, iName)
    If ret Is Nothing Then
      If iParentParam.ChildParameters Is Nothing Then
        Return Nothing
      End If
      Dim child As WADcMDParam
      For Each child In iParentParam.ChildParameters
        Dim temp As WADcMDParam = WADSelectorIntegration.MDParamHasChildMDParamWithNameRecursive(child, iName)
        If temp IsNot Nothing Then
          Return temp
        End If
      Next child
      Return Nothing
    Else
      Return ret
    End If
  End Function
  '
  Private Shared Function MDParamHasChildMDParamWithName(ByRef iParentParam As WADcMDParam, ByVal iName As String) As WADcMDParam
    If iParentParam.ChildParameters Is Nothing Then
      Return Nothing
    End If
    Dim child As WADcMDParam
    For Each child In iParentParam.ChildParameters
      ' Groups are transparent: their children are searched as if they belonged to the parent.
      ' Only WADcMDParamContext nodes match by name; other types are traced and skipped.
      If TypeOf (child) Is WADcMDParamGroup Then
        Dim temp As WADcMDParam = WADSelectorIntegration.MDParamHasChildMDParamWithName(child, iName)
        If temp Is Nothing Then
          'try next one
        Else
          Return temp
        End If
      ElseIf TypeOf (child) Is WADcMDParamContext Then
        Dim omchild As WADcMDParamContext = CType(child, WADcMDParamContext)
        If omchild.ParamName.Equals(iName) Then
          Return child
        End If
      Else
        Log.Trace.Fail("NIY", "")
      End If
    Next child
    Return Nothing
  End Function
  '
  Public Shared Function GetSELSnippetAsXmlDocument(ByVal iType As String) As XmlDocument
    ' Empty types are not cached.
    If iType Is Nothing OrElse iType.Equals(String.Empty) Then
      Return Nothing
    End If
    Dim xmlDoc As XmlDocument = New XmlDocument()
    If phCachedSELSnippets.ContainsKey(iType) Then
      Return CType(phCachedSELSnippets.Item(iType), XmlDocument)
    Else
      Dim selindexes() As Integer = WADcMetadata.GetItemDataIndexes(iType, "SEL")
      ' A type without SEL data is not cached, so the metadata lookup repeats on every call.
      If selindexes Is Nothing Then
        Return Nothing
      End If
      If selindexes.Length <= 0 Then
        Return Nothing
      End If
      If selindexes.Length > 1 Then
        Log.Debug.Fail("strange. item/command type" & iType & " has several 'SEL' snippets?!?", "")
      End If
      ' Only the first SEL snippet is used.
      Dim selindex As Integer = CInt(selindexes.GetValue(0))
      Dim de As WADcMetadata.MItemDataEntry = WADcMetadata.getItemData(iType, "SEL", selindex)
      If de Is Nothing Then
        Return Nothing
      End If
      Dim seldeclaration As String = de.Data
      Try
        xmlDoc.LoadXml(seldeclaration)
      Catch ex As XmlException
        Log.Trace.Fail("The metadata snippet type 'SEL' for item/command type " & iType & " is flawed.", "")
      End Try
      phCachedSELSnippets.Add(iType, xmlDoc)
      Return xmlDoc
    End If
  End Function
End Class
