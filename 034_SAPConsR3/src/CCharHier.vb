Imports SAPConsBase

''' <summary>
'''   Type for reading the list of hierarchies
'''   This returns an array of value strings
'''   Support of dependent characteristics
'''   Support of addittional value lists
''' </summary>
Friend Class CCharHier
	Inherits CCharValBase

	''' <summary>
	'''   Constructor
	''' </summary>
	Public Sub New()
		' Reads the E_CHARACTERISTIC_HIERARCHIES table, with HIER_ID as the value column.
		MyBase.New(ComponentAction.CharHierarchies, "E_CHARACTERISTIC_HIERARCHIES", "HIER_ID")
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
