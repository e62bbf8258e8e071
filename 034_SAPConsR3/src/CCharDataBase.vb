Imports SAP.Middleware.Connector
Imports SAPConsBase

''' <summary>
''' The RFC call core of the readers: the function module for the action of the aspect is created
''' from the logon object's destination, gets m_Params as import values and the bindings in table
''' I_BINDINGS (CHAR_ID, VALUE_ID), and is invoked; the table named by m_ValueTableName is the result.
''' </summary>
Friend MustInherit Class CCharDataBase

    Protected ReadOnly m_Params As New Dictionary(Of String, String)(StringComparer.InvariantCulture)
    Protected ReadOnly m_BackendAction As ComponentAction
    Protected ReadOnly m_ValueTableName As String
    Protected m_ValueTable As IRfcTable
    Protected m_rfcFunction As IRfcFunction
    Protected m_BindingArray As IEnumerable(Of CCharIdValueId)
    Private m_Destination As RfcDestination

    Protected Sub New(ByVal aBackendAction As ComponentAction, ByVal aValueTableName As String)
        m_BackendAction = aBackendAction
        m_ValueTableName = aValueTableName
    End Sub

    ''' <summary>
    ''' The aspect of the call, from parameter ASPECT_ID; it picks the back-end component.
    ''' </summary>
    Public ReadOnly Property AspectId() As String
        Get
            Dim result As String = Nothing
            m_Params.TryGetValue("ASPECT_ID", result)
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Prepares the function module for the logon object and reads its results.
    ''' </summary>
    Public Sub GetLogonObject(ByVal aLogonObj As CLogonAXL, ByVal aBindingArray As IEnumerable(Of CCharIdValueId))
        m_BindingArray = aBindingArray
        m_rfcFunction = aLogonObj.Destination.Repository.CreateFunction(aLogonObj.GetFunctionName(AspectId, m_BackendAction))
        For Each param As KeyValuePair(Of String, String) In m_Params
            m_rfcFunction.SetValue(param.Key, param.Value)
        Next
        If aBindingArray IsNot Nothing Then
            Dim bindings As IRfcTable = m_rfcFunction.GetTable("I_BINDINGS")
            For Each binding As CCharIdValueId In aBindingArray
                bindings.Append()
                bindings.SetValue("CHAR_ID", binding.CharId)
                bindings.SetValue("VALUE_ID", binding.ValueId)
            Next
        End If
        m_Destination = aLogonObj.Destination
        ProvideRFCResults()
    End Sub

    ''' <summary>
    ''' Invokes the function module; the readers override it to read the results after this call.
    ''' </summary>
    Protected Overridable Sub ProvideRFCResults()
        m_rfcFunction.Invoke(m_Destination)
        If Not String.IsNullOrEmpty(m_ValueTableName) Then
            m_ValueTable = m_rfcFunction.GetTable(m_ValueTableName)
        End If
    End Sub

End Class
