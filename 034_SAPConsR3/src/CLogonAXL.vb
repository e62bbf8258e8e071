' Wraps an RFC destination together with the backend configurations loaded from settings, and maps
' an aspect and an action to a backend function name. The constructor loads the settings and
' probes each configuration against the destination. A configuration that fails with a general RFC
' error is dropped. Communication or logon failures, or no configuration left, abort construction.
' GetFunctionName then searches only the configurations that remain.
Imports SAP.Middleware.Connector
Imports SAPConsBase.Configuration
Imports SAPConsBase.Logging

Friend NotInheritable Class CLogonAXL
	Private Shared ReadOnly m_Log As ILog = CLogManager.GetLogger(GetType(CLogonAXL))
	Private Shared ReadOnly m_IsDebugEnabled As Boolean = m_Log.IsDebugEnabled
	Private m_RfcDestination As RfcDestination
	Private ReadOnly m_AXLConfig As CR3ConfigSection
	''' <summary>
	''' The destination must be set before InitializeConfigurations, which uses it for the probe and
	''' may replace it.
	''' </summary>
	Sub New(ByVal aDestination As RfcDestination)
		m_RfcDestination = aDestination
		m_AXLConfig = CSettings.LoadR3Settings()
		InitializeConfigurations()
	End Sub

	Public ReadOnly Property ConfigurationCollection() As CR3BackendConfigCollectionElement
		Get
			Return m_AXLConfig.R3BackendCollection
		End Get
	End Property

	Public Function GetFunctionName(ByVal aAspect As String, ByVal aAction As ComponentAction) As String

		Dim myCompValue As String = aAspect
		Dim objectValue As String
		If (aAspect Is Nothing) Then
			Throw New ArgumentNullException("aAspect", "Parameter aAspect is nothing")
		End If
		' Only the first three characters choose the component: "BCSX" gives "SEM-BW" and "0501"
		' gives "SAP_APPL". A longer aspect is cut to three characters, so "CS" matches only the
		' aspect "CS" itself.
		If aAspect.Length > 3 Then
			objectValue = aAspect.Substring(0, 3)
		Else
			objectValue = aAspect
		End If
		If (m_IsDebugEnabled) Then
			m_Log.Debug(String.Concat("CBackendConfig.GetFunctionName.1: Aspect = ", objectValue))
		End If
		If (String.Compare(objectValue, "BCS", StringComparison.InvariantCulture) <> 0) Then
			If (String.Compare(objectValue, "CS", StringComparison.InvariantCulture) = 0 OrElse String.Compare(objectValue, "050", StringComparison.InvariantCulture) = 0 OrElse String.Compare(objectValue, "EIS", StringComparison.InvariantCulture) = 0) Then
				myCompValue = "SAP_APPL"
			Else
				myCompValue = String.Empty
			End If
		Else
			myCompValue = "SEM-BW"
		End If
		' An empty component matches every configuration, so an unknown aspect takes the function
		' from the first remaining one. An action with no case below, or an empty collection, ends
		' in String.Empty.
		For Each myConfig As CR3BackendConfigElement In m_AXLConfig.R3BackendCollection
			If String.IsNullOrEmpty(myCompValue) OrElse String.Compare(myConfig.Name, myCompValue, StringComparison.InvariantCulture) = 0 Then
				If (m_IsDebugEnabled) Then
					m_Log.Debug(String.Concat("Component = ", myCompValue))
				End If
				Select Case aAction
					Case ComponentAction.AspectDefinition
						Return myConfig.AspectDefinitionFunction
					Case ComponentAction.AttributeValue
						Return myConfig.AttributeValueFunction
					Case ComponentAction.CharAttribute
						Return myConfig.CharAttributeFunction
					Case ComponentAction.CharHierarchies
						Return myConfig.CharHierarchiesFunction
					Case ComponentAction.CharSets
						Return myConfig.CharSetsFunction
					Case ComponentAction.CharValues
						Return myConfig.CharValuesFunction
					Case ComponentAction.ConsolidationAspects
						Return myConfig.ConsolidationAspectsFunction
					Case ComponentAction.GetData
						Return myConfig.GetDataFunction
					Case ComponentAction.HierarchyValues
						Return myConfig.HierarchyValuesFunction
					Case ComponentAction.GetMassData
						Return myConfig.GetMassDataFunction
					Case ComponentAction.ProgramTexts
						Return myConfig.ProgramTextsFunction
					Case ComponentAction.GetSetValues
						Return myConfig.GetSetValuesFunction
					Case ComponentAction.GetUpdateable
						Return myConfig.GetUpdateableFunction
					Case ComponentAction.SetData
						Return myConfig.SetDataFunction
				End Select
			End If
		Next
		If (m_IsDebugEnabled) Then
			m_Log.Debug(String.Concat("No FunctionName for component ", myCompValue, "."))
		End If
		Return String.Empty
	End Function

	Public ReadOnly Property Destination() As RfcDestination
		Get
			Return m_RfcDestination
		End Get
	End Property

	Private Sub InitializeConfigurations()
		' A Static local is one builder shared by all instances, so it is cleared at the start of
		' each run.
		Static myExceptionMessage As New Text.StringBuilder

		Dim myBackendConfig As CR3BackendConfigElement

		myExceptionMessage.Clear()
		Dim myCount As Integer = m_AXLConfig.R3BackendCollection.Count - 1
		' Walking from the last index down means RemoveAt(i) only shifts entries already visited.
		For i As Integer = myCount To 0 Step -1

			myBackendConfig = m_AXLConfig.R3BackendCollection(i)
			Try
				Try
					m_RfcDestination.Repository.CreateFunction(myBackendConfig.ProgramTextsFunction)
				Catch ex As NullReferenceException

					' Creating the program-texts function serves as the probe. After a
					' NullReferenceException the destination is fetched again by name and the
					' probe is retried once, and Destination returns the new object.
					m_RfcDestination = RfcDestinationManager.GetDestination(m_RfcDestination.Name)
					m_RfcDestination.Repository.CreateFunction(myBackendConfig.ProgramTextsFunction)
				End Try
			Catch ex As RfcCommunicationException
				Throw

			Catch e As RfcLogonException
				Throw

			Catch exRFC As RfcBaseException
				If (m_Log.IsDebugEnabled) Then
					m_Log.Debug(String.Concat("Removed component ", myBackendConfig.Name, ", due to following exception: "), exRFC)
				End If
				' Any other RFC error drops this configuration and adds one line such as
				' "Configuration 'X': message" to the collected text.
				m_AXLConfig.R3BackendCollection.RemoveAt(i)
				If (myExceptionMessage.Length = 0) Then
					myExceptionMessage.Append(String.Concat("Configuration '", myBackendConfig.Name, "': ", exRFC.Message))
				Else
					myExceptionMessage.Append(String.Concat(Environment.NewLine, "Configuration '", myBackendConfig.Name, "': ", exRFC.Message))
				End If
			End Try
		Next
		If (m_AXLConfig.R3BackendCollection.Count <> 0) Then
			Return
		End If
		Dim myText As String = String.Empty
		If (myExceptionMessage.Length = 0) Then
			myText = "No backend configuration available."
		Else
			myText = String.Concat("No backend configuration available due to following exception: ", Environment.NewLine, myExceptionMessage.ToString())
		End If
		If (m_Log.IsErrorEnabled) Then
			m_Log.Error("No backend configuration available.")
		End If
		' Only the thrown exception carries the collected failures; the log line gets the short
		' text.
		Throw New ApplicationException(myText)
	End Sub
End Class
