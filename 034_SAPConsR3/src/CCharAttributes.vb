Imports SAPConsBase

''' <summary>
'''   Type for reading the attributes
'''   This returns an array of value strings.
'''   Support of dependent characteristics
'''   Support of additional value lists
''' </summary>
Friend Class CCharAttributes
	Inherits CCharValBase

	''' <summary>
	'''   Constructor
	''' </summary>
	Public Sub New()
		' Reads the E_CHARACTERISTIC_ATTRIBUTES table, with ATTRIB_ID as the value column.
		MyBase.New(ComponentAction.CharAttribute, "E_CHARACTERISTIC_ATTRIBUTES", "ATTRIB_ID")
	End Sub

	''' <summary>
	'''   Identifier used when adding the compounding variable to the logon object for BAPI calls.
	''' </summary>
	Public Overloads Sub GetLogonObject(ByVal aLogonObj As CLogonAXL, ByVal aAspectId As String, ByVal aCharId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId))
		' Both ids must be set before the base call, which also gets the bindings of dependent
		' characteristics.
		m_Params("ASPECT_ID") = aAspectId
		m_Params("CHAR_ID") = aCharId
		MyBase.GetLogonObject(aLogonObj, aBindingArray)
	End Sub
End Class
