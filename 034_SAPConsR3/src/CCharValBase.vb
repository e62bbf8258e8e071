' Reads characteristic values with a shared cache in front of the backend. GetLogonObject first
' asks the shared buffer for a list matching the action, parameters and bindings. It falls back to
' the base logon path only when the buffer returns Nothing. ProvideRFCResults turns each row of
' the base's value table into a CValue, stores the list in the buffer and exposes it through
' Result.
Imports System.Text
Imports SAP.Middleware.Connector
Imports SAPConsBase
Imports SAPConsBase.Backend
Imports SAPConsBase.Content
Imports SAPConsBase.Logging

Friend MustInherit Class CCharValBase
    Inherits CCharDataBase

    Private Shared ReadOnly m_Log As ILog = CLogManager.GetLogger(GetType(CCharValBase))


    '--------------------------------------------------------------------------
    ' Static and session buffers
    '--------------------------------------------------------------------------
    Protected Shared ReadOnly m_buffer As New CCharValBuffer
    ''' <summary>
    ''' Nothing until GetLogonObject or ProvideRFCResults sets it; Result hands it out as is.
    ''' </summary>
    Protected m_ValueList As List(Of CValue)
    '--------------------------------------------------------------------------
    ' Members for building the resulting object
    '--------------------------------------------------------------------------
    Private ReadOnly m_ValueFieldName As String

    Protected Sub New(ByVal aBackendAction As ComponentAction, _
                      ByVal aValueTableName As String, _
                      ByVal aValueFieldName As String)
        MyBase.New(aBackendAction, aValueTableName)
        m_ValueFieldName = aValueFieldName
    End Sub

    Public Overloads Sub GetLogonObject(ByVal aLogonObj As CLogonAXL, _
                                        ByVal aBindingArray As IEnumerable(Of CCharIdValueId))
        ' A list from the buffer is used directly and the base path is skipped; only a Nothing
        ' return falls through to the base GetLogonObject.
        m_ValueList = m_buffer.GetData(m_BackendAction, m_Params, aBindingArray)
        If m_ValueList Is Nothing Then
            MyBase.GetLogonObject(aLogonObj, aBindingArray)
        End If

    End Sub

    Protected Overrides Sub ProvideRFCResults()
        m_ValueList = New List(Of CValue)

        MyBase.ProvideRFCResults()
        Try
            For Each lEntry As IRfcStructure In m_ValueTable
                m_ValueList.Add(New CValue(lEntry.GetString(m_ValueFieldName).Trim, lEntry.GetString("DESCR")))
            Next
            m_buffer.AddData(m_BackendAction, m_Params, m_BindingArray, m_ValueList)
        Catch e As Exception
            ' After any failure, including one raised by AddData, Result yields an empty list
            ' rather than a partial one. The original exception is only logged and replaced by a
            ' generic ApplicationException.
            m_ValueList.Clear()
            If m_Log.IsErrorEnabled Then
                m_Log.Error("Exception when reading value table " & m_ValueTableName & " from backend: ", e)
            End If
            Throw New ApplicationException("Exception when reading values from backend system." + Environment.NewLine + "Contact SAP Support.")
        End Try
    End Sub

    Public ReadOnly Property Result() As IEnumerable(Of CValue)
        Get
            Return m_ValueList
        End Get
    End Property

  End Class
