Imports SAPConsBase

''' <summary>
''' Value lists already read from the back-end, keyed by action, parameters and bindings.
''' </summary>
Friend NotInheritable Class CCharValBuffer

    Private ReadOnly m_Entries As New List(Of CSimpleFunctionCall(Of List(Of CValue)))

    ''' <summary>
    ''' The buffered list, or Nothing when this call was not buffered.
    ''' </summary>
    Public Function GetData(ByVal aBackendAction As ComponentAction, ByVal aParameters As IDictionary(Of String, String), ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As List(Of CValue)
        SyncLock m_Entries
            For Each entry As CSimpleFunctionCall(Of List(Of CValue)) In m_Entries
                If entry.Equals(aBackendAction, aParameters, aBindingArray) Then
                    Return entry.Result
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Sub AddData(ByVal aBackendAction As ComponentAction, ByVal aParameters As IDictionary(Of String, String), ByVal aBindingArray As IEnumerable(Of CCharIdValueId), ByVal aValues As List(Of CValue))
        SyncLock m_Entries
            m_Entries.Add(New CSimpleFunctionCall(Of List(Of CValue))(aBackendAction, aParameters, aBindingArray, aValues))
        End SyncLock
    End Sub

End Class
