Imports System.Xml

Imports BNSNSM = dramevel.bi.et.wad.wadconst.BINamespaceManager
Imports BXT = dramevel.bi.et.common.BExTextServices
Imports BXS = dramevel.bi.et.common.BExXMLServices.BExXMLShared
Imports RULES = dramevel.bi.et.wad.wadconst.rules
Imports BEXC = dramevel.bi.et.common
Imports VP = dramevel.bi.et.wad.WADServices.PSParameterSet

Imports dramevel.bi.et.common.appl

Public Class WADcBIxDocMetadataAwareServices

	''' <summary>
	''' Choice children are pruned while the values are still as stored, then values are
	''' normalized, then the container rule runs. The pruning step accepts a document with no
	''' root element; the later two steps only run when a root exists.
	''' </summary>
	Public Shared Sub StandardAlignments(ByVal iDoc As BEXC.BExXMLServices.BExXMLDoc)
		ReAlignRemovingBadChoiceChildren(iDoc)
		If iDoc.DocumentElement IsNot Nothing Then
			ReAlignBadParamValues(iDoc)
			iDoc.TransformInplaceByRule(RULES.TemplateAlignContainers.rule, Nothing)
		End If
	End Sub

	'Make sure that the Choice children are valid.
	Private Shared Sub ReAlignRemovingBadChoiceChildren(ByVal iDoc As XmlDocument)
		If iDoc IsNot Nothing Then
			RemoveChoiceChildrenRecursive(iDoc.DocumentElement)
		End If
	End Sub

	Private Shared Sub RemoveChoiceChildrenRecursive(ByVal iNode As XmlElement)
		If iNode IsNot Nothing Then
			' This node's choice children are pruned before its child list is enumerated, so
			' the loop below never visits nodes removed here. Inside the loop only the
			' children of c change, not the list being enumerated.
			If WADsBIXDoc.isParamNode(iNode) Then
				RemoveBadChoiceChildren(iNode)
			End If
			If iNode.NodeType = XmlNodeType.Element Then
				For Each c As XmlNode In iNode.ChildNodes
					If c.NodeType = XmlNodeType.Element Then
						'Check both the child and the grand-child. 
						If WADsBIXDoc.isParamNode(c) Then
							RemoveBadChoiceChildren(TryCast(c, XmlElement))
						End If
						RemoveChoiceChildrenRecursive(TryCast(c, XmlElement))
					End If
				Next
			End If
		End If
	End Sub

	'Remove children if they include no valid value for choice.
	Private Shared Sub RemoveBadChoiceChildren(ByVal iNode As XmlElement)
		' Only choice parameters are changed. A missing value attribute falls back to the
		' metadata default value; with no metadata entry the value stays empty.
		Log.Debug.Assert(WADsBIXDoc.isParamNode(iNode), "No information provided", "")
		Dim lMDParam As WADcMDParam = WADcMDParam.getMDParam(iNode)
		If lMDParam IsNot Nothing AndAlso lMDParam.isChoice() Then
			Dim lValue As String = ""
			Dim lValFromMD As Boolean = False
			If iNode.HasAttribute("value") Then
				lValue = iNode.GetAttribute("value")
			Else 'If not existing, use default value from MD
				lValFromMD = True
				If lMDParam.fParamEntry IsNot Nothing Then
					lValue = lMDParam.fParamEntry.Value
					If lValue Is Nothing Then
						Log.Debug.Fail("Nothing?", "")
						lValue = ""
					End If
				Else
					Log.Debug.Fail("Nothing?", "")
				End If
			End If

			'In case of a boolean choice, either the param node or its value must be removed.
			If lMDParam.isChoiceBoolean() Then
				'If true - preserve it, otherwise remove
				If Not BXT.ParseBoolSafe(lValue, False) Then
					' Only a value that ParseBoolSafe reads as true keeps the children; any
					' other value removes every bi param child.
					WADsBIXDoc.RemoveBIParamChildNodes(iNode)
				End If

			Else 'else, we want to preserve only the value of node[name] = Value from the children. Remove all other children.
				' An empty or unknown value removes nothing, so all options stay. Example:
				' value "B" with children named A, B and C leaves only B.
				If lMDParam.GetParamValueEntry(lValue) IsNot Nothing Then
					BXS.RemoveXPathNodes(iNode, BNSNSM.xmlnsmgr, "./bi:param[@name != '" & lValue & "']")
				End If
			End If
		End If
	End Sub

	'ReAlign Bad Param values
	Private Shared Sub ReAlignBadParamValues(ByVal iDoc As XmlDocument)
		If iDoc IsNot Nothing Then
			ReAlignBadParamValuesRecursive(iDoc.DocumentElement)
		End If
	End Sub

	Private Shared Sub ReAlignBadParamValuesRecursive(ByVal iNode As XmlElement)
		If iNode IsNot Nothing Then
			' This runs on every element, not only on param nodes. Only attributes change
			' during the walk, so enumerating ChildNodes below stays valid.
			ReAlignMItemNode(iNode)

			If WADsBIXDoc.isParamNode(iNode) Then
				ReAlignBadParamValuesofNode(iNode)
			End If

			If iNode.NodeType = XmlNodeType.Element Then
				For Each lChildNode As XmlNode In iNode.ChildNodes
					If lChildNode.NodeType = XmlNodeType.Element Then
						ReAlignBadParamValuesRecursive(CType(lChildNode, XmlElement))
					End If
				Next
			End If
		End If
	End Sub

	Private Shared Sub ReAlignBadParamValuesofNode(ByVal iNode As XmlElement)
		Dim lMDParam As WADcMDParam = WADcMDParam.getMDParam(iNode)
		If lMDParam IsNot Nothing Then
			If lMDParam.isAtomic() OrElse lMDParam.isChoice() Then
				If iNode.HasAttribute("value") Then
					Dim lValue As String = iNode.GetAttribute("value")
					' Empty values and the cNOVALUE marker are left as they are.
					If lValue <> String.Empty AndAlso lValue <> VP.cNOVALUE Then
						Dim lValue_new As String = lValue
						' The Is tests compare references. They hold because each PARAMTYPE
						' exists as one shared instance, and aliases such as "TSBO" resolve to
						' that same instance.
						Select Case True
							Case lMDParam.ParamType Is VP.PARAMTYPE.BOOLEAN
								' Stored flags use "X" for true and a single space for false.
								' For example, "true" becomes "X", and a value that does not
								' parse as true becomes " ".
								lValue_new = BEXC.HelperFunctions.IIfString(BXT.ParseBoolSafe(lValue, False), "X", " ")
							Case lMDParam.ParamType Is VP.PARAMTYPE.INTEGER
								' cNOVALUE is passed as the fallback for text that does not
								' parse.
								lValue_new = BXT.ParseIntSafe(lValue, VP.cNOVALUE).ToString
							Case lMDParam.ParamType Is VP.PARAMTYPE.NUMBER
								lValue_new = BXT.ParseNumberSafeToString(lValue, VP.cNOVALUE)
							Case lMDParam.ParamType Is VP.PARAMTYPE.TECHTEXT
								lValue_new = lValue.ToUpper
							Case lMDParam.ParamType Is VP.PARAMTYPE.MCTECHTEXT
								'In case of MCTECHTEXT just skip the validation - User can enter all values.
							Case lMDParam.ParamType Is VP.PARAMTYPE.TECHMASK
								lValue_new = lValue.ToUpper
							Case lMDParam.ParamType Is VP.PARAMTYPE.TECHNAME
								' Example: "  my_ field_ " becomes "MY_FIELD". Interior
								' underscores stay, and a value made only of underscores
								' becomes empty.
								lValue_new = lValue.ToUpper.Trim.Replace(" ", "")
								While lValue_new.StartsWith("_") : lValue_new = lValue_new.Substring(1) : End While
								While lValue_new.EndsWith("_") : lValue_new = lValue_new.Substring(0, lValue_new.Length - 1) : End While
							Case lMDParam.ParamType Is VP.PARAMTYPE.ANY
								'Pass-through, but don't change it !
							Case Else
								'Pass-through, but don't change it !
						End Select

						' The attribute is written only on change, so nodes that need no
						' change keep their attributes as stored.
						If lValue_new <> lValue Then
							iNode.SetAttribute("value", lValue_new)
						End If
					End If
				End If
			End If
		End If
	End Sub

#Region "Node and value Handling"

	Private Shared Sub ReAlignMItemNode(ByVal iNode As XmlElement)
		If WADsBIXDoc.isMItemNode(iNode, True) Then
			RectifyTechname(iNode, "name")

			RectifyTechname(iNode, "type")

			RectifyTechname(iNode, "webitem")
		End If
	End Sub

	Private Shared Sub RectifyTechname(ByVal iNode As XmlElement, ByVal iAttrName As String)

		If iNode.HasAttribute(iAttrName) Then
			Dim lValue As String = ""
			Dim lValue_new As String = ""

			lValue = iNode.GetAttribute(iAttrName)
			If lValue <> String.Empty AndAlso lValue <> VP.cNOVALUE Then

				' Values containing "?" are left exactly as stored.
				If lValue.IndexOf("?") > -1 Then
					' Dynamic expressions are used.
					' The complete functionality needs to be checked. 
					' This would be a very big work.
					' As known beahviour or technically caused beahviour it will be described in release notes.
				Else
					' How do validate the input here?
					'we may corrected to toupper, remove blanks and underscores here. However destroying values the user had entered in GTE but not intendingly. 
					lValue_new = lValue.ToUpper.Trim.Replace(" ", "")
					While lValue_new.StartsWith("_") : lValue_new = lValue_new.Substring(1) : End While
					While lValue_new.EndsWith("_") : lValue_new = lValue_new.Substring(0, lValue_new.Length - 1) : End While
					lValue_new = ValidateTechname(lValue)
					' The attribute is rewritten only when ValidateTechname stripped
					' characters; letter case is kept.
					If lValue_new <> lValue Then
						iNode.SetAttribute(iAttrName, lValue_new)
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Removes every character that is not a letter, a digit, "_" or "/". Char.IsLetterOrDigit
	''' accepts Unicode letters, so "Ä" stays. Example: "MY.ITEM 1" becomes "MYITEM1", and "-"
	''' becomes empty.
	''' </summary>
	Private Shared Function ValidateTechname(ByVal lvalstr As String) As String
		Dim lLen As Integer = lvalstr.Length
		Dim lPos As Integer = 1
		While lLen >= lPos
			' The scan runs from the end; lPos counts positions from the right.
			Dim lcchar As Char = lvalstr.Chars(lLen - lPos)
			If Not Char.IsLetterOrDigit(lcchar) AndAlso lcchar <> "_" AndAlso lcchar <> "/" Then
				' Replace drops every occurrence of the character, so the length can shrink by
				' more than one.
				lvalstr = lvalstr.Replace(lcchar, "")
			End If
			lPos = lPos + 1
			'If this char will be removed string lingth has to be adapted, otherwise one char will be ignored.
			If Not lLen = lvalstr.Length Then
				lLen = lvalstr.Length
				' Undoing the increment re-reads the same offset from the end, which now holds
				' the character left of the removed one.
				lPos = lPos - 1
			End If
		End While
		Return lvalstr
	End Function

#End Region

End Class
