Imports SAPConsBase
Imports SAPConsBase.Logging

''' <summary>
'''   Type for reading dependent characteristics
''' </summary>
Friend Class CDependentChar
	Inherits CCharDataBase

	''' <summary>
	''' Filled by ProvideRFCResults; holds one entry per row of the E_DEPENDENT_BINDINGS table.
	''' </summary>
	Private ReadOnly m_DepChar As New List(Of CDepCharDefinition)

	Private Shared ReadOnly m_Log As ILog = CLogManager.GetLogger(GetType(CDependentChar))

	''' <summary>
	'''   Indicates that the error level is enabled. If not then
	'''   strings for logging do not need to be loaded from the
	'''   resource file and the logging code will never be entered.
	''' </summary>
	Private Shared ReadOnly m_IsErrorEnabled As Boolean = m_Log.IsErrorEnabled

	''' <summary>
	'''   Constructor
	''' </summary>
	Public Sub New()
		MyBase.New(ComponentAction.AspectDefinition, "E_DEPENDENT_BINDINGS")
	End Sub

	''' <summary>
	'''   Returns the list set of charcteristics which are used compoundingly
	''' </summary>
	''' <param name="aCharId">primary characteristicId</param>
	''' <param name="aUsage">Usage of secondary characteristic, e.g. Set, Attribut</param>
	''' <value>List od charcteristic names</value>
	Default Public ReadOnly Property CharList(ByVal aCharId As String, ByVal aUsage As UsageType) As IEnumerable(Of String)
		Get
			' The query is deferred, so it reads m_DepChar when enumerated, not when the
			' property is read. Ids must match exactly, case included, and the usage flag must
			' be set.
			Return From p As CDepCharDefinition In m_DepChar
			       Where String.Compare(p.CharId, aCharId, StringComparison.InvariantCulture) = 0 AndAlso p.Usage(aUsage)
			       Select p.DepCharId
		End Get
	End Property
	''' <summary>
	'''   Identifier used when adding the compounding variable to the logon object for BAPI calls.
	''' </summary>
	Public Overloads Sub GetLogonObject(ByVal aLogonObj As CLogonAXL, ByVal aAspectId As String)
		' ASPECT_ID must be set before the base call, which gets no binding array.
		m_Params("ASPECT_ID") = aAspectId
		MyBase.GetLogonObject(aLogonObj, Nothing)
	End Sub

	''' <summary>
	'''   Returns result
	''' </summary>
	Protected Overrides Sub ProvideRFCResults()
		' Cleared first so a failed or empty call never leaves records from an earlier aspect.
		m_DepChar.Clear()
		MyBase.ProvideRFCResults()
		Try
			If m_ValueTable IsNot Nothing Then
				For Each CharStruct In m_ValueTable
					Dim depRecord As New CDepCharDefinition()
					depRecord.CharId = CharStruct.GetString("CHAR_ID")
					depRecord.DepCharId = CharStruct.GetString("DEPCHAR_ID")
					' A row with only CHAR_ID and DEPCHAR_ID carries no usage flags, so the
					' dependency applies to every usage.
					If CharStruct.Count > 2 Then
						' A blank flag means the usage is off. Any other character turns it
						' on.
						depRecord.Usage(UsageType.SimpleSelection) = Not Char.IsWhiteSpace(CharStruct.GetChar("SINGLE_VALUE"))
						depRecord.Usage(UsageType.HierarchySelection) = Not Char.IsWhiteSpace(CharStruct.GetChar("HIERARCHY"))
						depRecord.Usage(UsageType.SetSelection) = Not Char.IsWhiteSpace(CharStruct.GetChar("SETS"))
						depRecord.Usage(UsageType.AttributeSelection) = Not Char.IsWhiteSpace(CharStruct.GetChar("ATTRIBUTE"))
					Else
						depRecord.Usage(UsageType.SimpleSelection) = True
						depRecord.Usage(UsageType.HierarchySelection) = True
						depRecord.Usage(UsageType.SetSelection) = True
						depRecord.Usage(UsageType.AttributeSelection) = True
					End If
					m_DepChar.Add(depRecord)
				Next
			End If
		Catch exp As Exception
			' Cleared so callers never see a partly filled list.
			m_DepChar.Clear()

			If m_IsErrorEnabled Then m_Log.Error("Exception when reading compounding characteristics: ", exp)

			Throw New ApplicationException("Exception when reading compounding characteristics from backend system." & Environment.NewLine &
			                               "Contact SAP support.")
		End Try
	End Sub

End Class
