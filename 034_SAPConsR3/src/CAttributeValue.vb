Imports SAP.Middleware.Connector

Imports SAPConsBase
Imports SAPConsBase.Logging
''' <summary>
'''   Implements logic to read a attribute value of an attribute bound to a characteristic.
''' </summary>
Friend Class CAttributeValue
	Inherits CCharDataBase
	Private m_Value As String = String.Empty
	Private Shared ReadOnly m_Log As ILog = CLogManager.GetLogger(GetType(CAttributeValue))

	''' <summary>
	'''   Indicates that the debug level is enabled. If not then
	'''   strings for logging do not need to be loaded from the
	'''   resource file and the logging code will never be entered.
	''' </summary>
	Private Shared ReadOnly m_IsDebugEnabled As Boolean = m_Log.IsDebugEnabled

	Public Sub New()
		MyBase.New(ComponentAction.AttributeValue, String.Empty)
		' This call returns a single VALUE parameter, not a table, so no value table is used.
		m_ValueTable = Nothing
	End Sub

	Public Overloads Sub GetLogonObject(ByVal aLogonObj As CLogonAXL, ByVal aAspectId As String, ByVal aCharID As String, ByVal aAttribID As String, ByVal aCharValue As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId))
		m_Params("ASPECT_ID") = aAspectId
		m_Params("CHAR_ID") = aCharID
		m_Params("ATTRIB_ID") = aAttribID
		m_Params("CHAR_VALUE") = aCharValue
		MyBase.GetLogonObject(aLogonObj, aBindingArray)
	End Sub

	''' <summary>
	'''   Implements evaluation of RFC-Result.
	''' </summary>
	Protected Overrides Sub ProvideRFCResults()
		' Reset before the call so a new call never returns the previous value.
		m_Value = String.Empty
		MyBase.ProvideRFCResults()
		' If VALUE is inactive, the result stays an empty string.
		If m_rfcFunction.IsParameterActive("VALUE") Then
			' Trimmed so padding from the backend does not count as a value.
			m_Value = m_rfcFunction.GetString("VALUE").Trim()
		End If
		If m_IsDebugEnabled Then
			If Not String.IsNullOrWhiteSpace(m_Value) Then
				m_Log.Debug("Attribute value: " & m_Value)
			Else
				m_Log.Debug("Attribute value is initial.")
			End If
		End If
	End Sub

	''' <summary>
	'''   Returns the attribute value read from the backend.
	''' </summary>
	Public Function Result() As String
		' An empty string means the backend returned no value.
		Return m_Value
	End Function
End Class
