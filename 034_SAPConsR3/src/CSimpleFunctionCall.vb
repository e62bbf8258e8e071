' Holds the result of one backend call together with the action and parameters that produced it. A
' caller can use Equals to test whether a new request matches and then reuse Result. Bindings are
' folded into the parameters both at construction and at comparison, so both sides compare as one
' flat key-value map.
Imports SAPConsBase

Public Class CSimpleFunctionCall(Of T)
	Protected ReadOnly m_FunctionID As ComponentAction
	Protected ReadOnly m_Parameters As IDictionary(Of String, String)
	Protected m_Result As T

	Public Sub New(ByVal aFunctionID As ComponentAction, ByVal aParameters As IDictionary(Of String, String), ByVal aResult As T)
		Me.New(aFunctionID, aParameters, Nothing, aResult)
	End Sub

	Public Sub New(ByVal aFunctionID As ComponentAction, ByVal aParameters As IDictionary(Of String, String), ByVal aBindingArray As IEnumerable(Of CCharIdValueId), ByVal aResult As T)

		' Because empty parameters are refused, m_Parameters always holds at least one entry.
		If aParameters Is Nothing Then
			Throw New ArgumentNullException("aParameters", "Parameter aParameters is nothing.")
		End If
		If aParameters.Count = 0 Then
			Throw New ArgumentOutOfRangeException("aParameters", "There are no parameters, the buffer line cannot be created.")
		End If
		If aResult Is Nothing Then
			Throw New ArgumentNullException("aResult", "Parameter aResult is nothing.")
		End If

		' The merge builds a new dictionary, so later changes to the caller's dictionary leave the
		' stored parameters unchanged.
		Dim myParameters As Dictionary(Of String, String) = MergeParamAndBinding(aParameters, aBindingArray)

		m_FunctionID = aFunctionID
		m_Parameters = myParameters
		m_Result = aResult
	End Sub

	Public Property Result() As T
		Get
			Return Me.m_Result
		End Get
		Set(ByVal value As T)
			m_Result = value
		End Set
	End Property

	Public Function Equals(ByVal aBackendAction As ComponentAction, ByVal aParameters As IDictionary(Of String, String), Optional ByVal aBindingArray As IEnumerable(Of CCharIdValueId) = Nothing, Optional ByVal aIgnoreTextType As Boolean = False) As Boolean

		If (aBackendAction <> m_FunctionID) Then
			Return False
		End If

		Dim myParameters As IDictionary(Of String, String)
		If (aBindingArray Is Nothing) Then
			myParameters = aParameters
		Else
			myParameters = MergeParamAndBinding(aParameters, aBindingArray)
		End If
		' Counts must match exactly; TEXT_TYPE still counts even when its value is ignored below.
		If myParameters Is Nothing OrElse myParameters.Count <> m_Parameters.Count Then
			Return False
		End If
		For Each kvp In myParameters
			If (aIgnoreTextType) AndAlso String.Compare(kvp.Key, "TEXT_TYPE", StringComparison.InvariantCulture) = 0 Then
				Continue For
			End If
			If Not (m_Parameters.ContainsKey(kvp.Key)) Then
				Return False
			End If
			If Not (BaseGlobals.EqualOrNullEmpty(kvp.Value, m_Parameters(kvp.Key))) Then
				Return False
			End If
		Next
		Return True
	End Function

	''' <summary>
	''' Bindings are written after the parameters, so a binding whose CharId equals a parameter key
	''' wins: {A=1} with binding (A, 2) gives {A=2}.
	''' </summary>
	Private Function MergeParamAndBinding(ByVal aParameters As IDictionary(Of String, String), ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As Dictionary(Of String, String)

		Dim myParameters As New Dictionary(Of String, String)(StringComparer.InvariantCulture)
		For Each myParam In aParameters
			myParameters(myParam.Key) = myParam.Value
		Next
		If aBindingArray IsNot Nothing Then
			For Each mybinding In aBindingArray
				myParameters(mybinding.CharId) = mybinding.ValueId
			Next
		End If
		Return myParameters
	End Function
End Class
