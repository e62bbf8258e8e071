''' <summary>
''' Creates one shared instance on first use, checking again inside the lock so concurrent first
''' callers get the same object.
''' </summary>
Friend NotInheritable Class CSingleton
	Private Shared ReadOnly m_Lock As New Object
	Private Shared m_Instance As CSingleton

	Private Sub New()
	End Sub

	Public Shared ReadOnly Property Instance() As CSingleton
		Get
			If (m_Instance Is Nothing) Then
				SyncLock (m_Lock)
					If (m_Instance Is Nothing) Then
						m_Instance = New CSingleton
					End If
				End SyncLock
			End If
			Return m_Instance
		End Get
	End Property

	Public Property ExceptionMessage() As String
End Class
