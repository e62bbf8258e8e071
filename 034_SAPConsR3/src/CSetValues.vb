' Reads the values of one characteristic set. The constructor binds the base to the set-values
' action, the E_SET_VALUES table and its VALUE_ID column, and the overload fills four request
' parameters before the buffered lookup.
Imports System.Globalization
Imports SAPConsBase
Imports SAPConsBase.Backend
Imports SAPConsBase.Configuration
Imports SAPConsBase.Content

Friend Class CSetValues
    Inherits CCharValBase

    Public Sub New()
        MyBase.New(ComponentAction.GetSetValues, "E_SET_VALUES", "VALUE_ID")
    End Sub

    Public Overloads Sub GetLogonObject(ByVal aLogonObj As CLogonAXL, _
                              ByVal aAspectId As String, _
                              ByVal aCharId As String, _
                              ByVal aSetId As String, _
                              ByVal aBindingArray As IEnumerable(Of CCharIdValueId), _
                              ByVal aTextType As TextType)
        m_Params.Item("ASPECT_ID") = aAspectId
        m_Params.Item("CHAR_ID") = aCharId
        m_Params.Item("SET_ID") = aSetId
        ' The text type is sent as its integer code in invariant digits, so a member with value 2
        ' becomes "2".
        m_Params.Item("TEXT_TYPE") = CInt(aTextType).ToString(CultureInfo.InvariantCulture)

        Me.GetLogonObject(aLogonObj, aBindingArray)
    End Sub

End Class
