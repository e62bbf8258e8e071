' Holds RFC destination parameters in memory, keyed by destination name, and serves them to the
' connector's destination manager through IDestinationConfiguration. AddOrEditDestination and
' RemoveDestination change the dictionary and raise ConfigurationChanged so that the manager can
' react.
Imports SAP.Middleware.Connector

Public Class CDestinationConfig
    Implements IDestinationConfiguration
    ''' <summary>
    ''' Keys are compared with the invariant culture, so destination names are case-sensitive.
    ''' </summary>
    Private ReadOnly m_Destinations As New Dictionary(Of String, RfcConfigParameters)(StringComparer.InvariantCulture)

    Public Event ConfigurationChanged As RfcDestinationManager.ConfigurationChangeHandler Implements IDestinationConfiguration.ConfigurationChanged

    Public Function GetParameters(ByVal aDestinationName As String) As RfcConfigParameters Implements IDestinationConfiguration.GetParameters
        Dim rc As RfcConfigParameters = Nothing
        ' For an unknown name rc stays Nothing, and that is what gets returned.
        m_Destinations.TryGetValue(aDestinationName, rc)
        Return rc
    End Function

    Public Function ChangeEventsSupported() As Boolean Implements IDestinationConfiguration.ChangeEventsSupported
        Return True
    End Function

    Public Sub AddOrEditDestination(ByVal aParameters As RfcConfigParameters)
        Dim name As String = aParameters(RfcConfigParameters.Name)
        ' Only replacing an existing name raises Changed; adding a name for the first time raises
        ' no event.
        If m_Destinations.ContainsKey(name) Then
            m_Destinations(name) = aParameters
            Dim e As New RfcConfigurationEventArgs(RfcConfigParameters.EventType.Changed, aParameters)
            RaiseEvent ConfigurationChanged(name, e)
        Else
            m_Destinations(name) = aParameters
        End If
    End Sub
    Public Sub RemoveDestination(ByVal aName As String)
        ' The Deleted event is raised only when a name was actually removed.
        If m_Destinations.Remove(aName) Then
            Console.WriteLine("Successfully removed destination {0}", aName)
            Console.WriteLine("Firing deletion event for destination {0}", aName)
            RaiseEvent ConfigurationChanged(aName, New RfcConfigurationEventArgs(RfcConfigParameters.EventType.Deleted))
        Else
            Console.WriteLine("The destination could not be removed since it does not exist")
        End If
    End Sub
End Class
