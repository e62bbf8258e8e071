' Reads the characteristic definitions of one BW aspect from the backend and keeps them as a list
' of CCharDefinition records. A caller names the aspect through GetLogonObject, which then hands
' the logon object to the base GetLogonObject. The ProvideRFCResults override turns each returned
' table row into a record and fills in defaults when the row has fewer columns. Result hands out
' cloned copies, so the stored list changes only on the next ProvideRFCResults run.
Imports System.Collections.Generic
Imports System.Linq
Imports SAP.Middleware.Connector

Imports SAPConsBase
Imports SAPConsBase.Logging
Friend Class CAspectDefinition
	Inherits CCharDataBase
	Private ReadOnly m_CharList As New List(Of CCharDefinition)
	Private Shared ReadOnly m_Log As ILog = CLogManager.GetLogger(GetType(CAspectDefinition))

	''' <summary>
	'''   Indicates that the error level is enabled. If not then
	'''   strings for logging do not need to be loaded from the
	'''   resource file and the logging code will never be entered.
	''' </summary>
	Private Shared ReadOnly m_IsErrorEnabled As Boolean = m_Log.IsErrorEnabled

	Public Sub New()
		MyBase.New(ComponentAction.AspectDefinition, "E_ASPECT_DEFINITION")
	End Sub

	Public Overloads Sub GetLogonObject(ByVal aLogonObj As CLogonAXL, ByVal aAspectId As String)
		If aLogonObj Is Nothing Then Throw New ArgumentNullException("aLogonObj", "Parameter aLogonObj is nothing")
		If String.IsNullOrEmpty(aAspectId) Then Throw New ArgumentException("Parameter aAspectId is empty string or nothing", "aAspectId")

		' Both arguments are checked above; ASPECT_ID is the only parameter set here, and no
		' binding array is passed on.
		m_Params("ASPECT_ID") = aAspectId
		MyBase.GetLogonObject(aLogonObj, Nothing)
	End Sub

	''' <summary>
	'''   Returns result
	''' </summary>
	Protected Overrides Sub ProvideRFCResults()
		' Cleared before the base call, so an empty result or an exception leaves no records from
		' an earlier run.
		m_CharList.Clear()
		MyBase.ProvideRFCResults()
		If m_ValueTable Is Nothing Then Return

		Try
			' The first row decides the layout for all rows. Fewer than 5 fields gives the short
			' layout. 5 to 8 fields reads the HAS_ flags but defaults text types and compounding.
			' 9 or more fields reads every column.
			Dim isFirstRow As Boolean = True, isShortLayout As Boolean = False, ol70Columns As Boolean = False
			Dim charStruct As IRfcStructure
			For Each charStruct In m_ValueTable
				Dim charRecord As New CCharDefinition()
				charRecord.CharId = charStruct.GetString("CHAR_ID")
				charRecord.Description = charStruct.GetString("DESCR")
				' A flag counts as set only for the character X; a blank or any other character
				' gives False.
				charRecord.IsSummable = (charStruct.GetChar("SUMMABLE") = "X")
				charRecord.IsKeyfig = (charStruct.GetChar("KEYFIG") = "X")
				If isFirstRow Then
					isFirstRow = False
					If charStruct.Count < 5 Then
						isShortLayout = True
					ElseIf charStruct.Count < 9 Then
						ol70Columns = True
					End If
				End If
				If isShortLayout Then
					charRecord.HasSingle = True
					charRecord.HasSet = True
					charRecord.HasHierarchy = True
					charRecord.HasAttribute = True
					charRecord.TextTypes = TextTypes.MasterData
					charRecord.LazyCompound = LazyCompoundType.NoCompounding
				Else
					charRecord.HasSingle = (charStruct.GetChar("HAS_SINGLE_VALUES") = "X")
					charRecord.HasSet = (charStruct.GetChar("HAS_SETS") = "X")
					charRecord.HasHierarchy = (charStruct.GetChar("HAS_HIERARCHIES") = "X")
					charRecord.HasAttribute = (charStruct.GetChar("HAS_ATTRIBUTES") = "X")
					If ol70Columns Then
						charRecord.TextTypes = TextTypes.MasterData
						charRecord.LazyCompound = LazyCompoundType.NoCompounding
					Else
						Try
							Dim textTypesChar As Char = charStruct.GetChar("TEXT_TYPES")
							' A non-digit raises FormatException, which the catch below logs
							' before falling back to MasterData; LAZY_COMPOUND is handled the same
							' way with NoCompounding.
							If textTypesChar < "0"c OrElse textTypesChar > "9"c Then Throw New FormatException("TEXT_TYPES is not a digit.")
							' Convert.ToInt32 on a Char gives its code point, so subtracting the
							' code of 0 yields the digit, e.g. '3' gives 51 - 48 = 3 before the
							' cast.
							charRecord.TextTypes = CType(Convert.ToInt32(textTypesChar) - Convert.ToInt32("0"c), TextTypes)
						Catch exp As Exception
							If m_IsErrorEnabled Then m_Log.Error("Could not convert value of attribute TEXT_TYPES passed from backend.", exp)
							charRecord.TextTypes = TextTypes.MasterData
						End Try
						charRecord.IsNewGroup = (charStruct.GetChar("START_GROUP") = "X")
						Try
							Dim lazyCompoundChar As Char = charStruct.GetChar("LAZY_COMPOUND")
							If lazyCompoundChar < "0"c OrElse lazyCompoundChar > "9"c Then Throw New FormatException("LAZY_COMPOUND is not a digit.")
							charRecord.LazyCompound = CType(Convert.ToInt32(lazyCompoundChar) - Convert.ToInt32("0"c), LazyCompoundType)
						Catch exp As Exception
							If m_IsErrorEnabled Then m_Log.Error("Could not convert value of attribute LAZY_COMPOUND passed from backend.", exp)
							charRecord.LazyCompound = LazyCompoundType.NoCompounding
						End Try
					End If
				End If
				charRecord.IsVisible = True
				m_CharList.Add(charRecord)
			Next charStruct
		Catch exp As Exception
			' A failure drops any records already added, so the list is never left half filled.
			' The original exception is only logged, and callers get an ApplicationException
			' naming the aspect.
			m_CharList.Clear()
			If m_IsErrorEnabled Then m_Log.Error("Exception when reading definition of an aspect " & AspectId & ": ", exp)
			Throw New ApplicationException("Exception when reading definition of an aspect " & AspectId & "." & Environment.NewLine & "Contact SAP support.")
		End Try
	End Sub

	''' <summary>
	'''   Result is a deep copy of the Defintion of a BW aspect.
	''' </summary>
	Public ReadOnly Property Result() As IEnumerable(Of CCharDefinition)
		Get
			' Each call builds a new list of clones, so changes made by callers never reach
			' m_CharList.
			Dim clonedResult As New List(Of CCharDefinition)(m_CharList.Count)
			Dim charDef As CCharDefinition
			For Each charDef In m_CharList
				clonedResult.Add(CType(charDef.Clone(), CCharDefinition))
			Next charDef
			Return clonedResult
		End Get
	End Property
End Class
