' Gathers SAP Logon connection entries and a map of systems to message-server hosts once per
' process, keeping them in shared dictionaries. Initialize finds the landscape file through the
' SAPLOGON_LSXML_FILE variable or the SAPLogon registry options, and reads every connection via
' SapLogonIniConfiguration. It then reads message servers from sapmsg.ini in the Windows folder
' or, when that file is absent, from SAPUILandscape.xml. Each public method calls Initialize on
' first use, so callers need no setup step. ReadOldLogonData turns legacy LRU logon settings into
' configuration elements and fills gaps from the matching connection. FillR3Parameters copies a
' named connection's fields into ByRef outputs.
Imports System.IO
Imports SAPConsBase
Imports SAPConsBase.Logging
Imports SAPConsBase.Content
Imports SAPConsBase.Configuration
Imports System.Xml
Imports SAP.Middleware.Connector
Imports Microsoft.Win32

Public Class CSapLogonIni
    Private Shared ReadOnly m_Log As ILog = CLogManager.GetLogger(GetType(CSapLogonIni))
    ''' <summary>
    ''' Maps a connection name to its NCo parameters, with case-sensitive invariant-culture keys.
    ''' Filled once by Initialize, then replaced by a key-sorted copy.
    ''' </summary>
    Private Shared mConnectionParameters As New Dictionary(Of String, RfcConfigParameters)(StringComparer.InvariantCulture)
    ''' <summary>
    ''' Maps a system ID or message-server name to its message-server host, filled from sapmsg.ini
    ''' or from SAPUILandscape.xml.
    ''' </summary>
    Private Shared mSystemMsgServers As New Dictionary(Of String, String)(StringComparer.InvariantCulture)
    Private Shared mInit As Boolean = False

    Private Shared Sub Initialize()
        If mInit Then
            Exit Sub
        End If
        ' Set before any reading, so a failed or partial initialization is never retried; later
        ' calls get whatever the dictionaries hold.
        mInit = True
        m_Log.Debug("Starting initialization of SAPLogon options")
        Dim lConnections() As String
        Dim lConnection As RfcConfigParameters
        Dim lLogonIni As SapLogonIniConfiguration = Nothing
        Dim lPathLandscape As String = String.Empty
        Dim lPathSapMsg As String
        Dim lLandscapeFile As String
        Dim lKey As RegistryKey
        Dim lNodeOptions As RegistryKey
        Dim lSubKeyNames() As String
        Dim lDestination As String
        'Trick to read the connections from {SAPLOGON_LSXML}
        Try
            m_Log.Info("NCo version: " & SAPConnectorInfo.Version)
            ' An explicitly set variable takes precedence; the registry is consulted only when it
            ' is unset or empty.
            lLandscapeFile = Environment.GetEnvironmentVariable("SAPLOGON_LSXML_FILE")
            If String.IsNullOrEmpty(lLandscapeFile) Then
                'Key needs to be set 

                m_Log.Debug("System variable '" & "SAPLOGON_LSXML_FILE" & _
                            "' is empty => try to read registry 'HKEY_CURRENT_USER\Software\SAP\SAPLogon\Options'")
                lKey = Registry.CurrentUser.OpenSubKey("Software\\SAP\\SAPLogon")
                If Not lKey Is Nothing Then
                    m_Log.Debug(" - Registry node '\\SAP\\SAPLogon' was read.")
                    lSubKeyNames = lKey.GetSubKeyNames()
                    Try
                        ' Array.Find returns Nothing when no subkey is named exactly "Options".
                        ' OpenSubKey then throws ArgumentNullException, which the Catch turns into
                        ' the 'does not exist' case.
                        lNodeOptions = lKey.OpenSubKey(Array.Find(Of String)(lSubKeyNames, _
                                                                   Function(p As String) (String.Compare(p, "Options", StringComparison.InvariantCulture) = 0)))
                        m_Log.Debug(" - Registry node 'Options' was read.")
                    Catch
                        lNodeOptions = Nothing
                        m_Log.Debug(" - Registry node 'Options' does not exist.")
                    End Try

                    If Not lNodeOptions Is Nothing Then
                        'Normally we have a centra landscape file => LandscapeFileOnServer contains the path
                        'for a multi user nt workstation there would be not centra landscape file => PathConfigFilesLocal contains the path
                        Try
                            ' GetValue returns Nothing for a missing value, so ToString throws and
                            ' the Catch falls back to an empty path. The local workstation path is
                            ' tried only when the server path is missing or empty.
                            lPathLandscape = lNodeOptions.GetValue("LandscapeFileOnServer").ToString
                            m_Log.Debug("Property 'LandscapeFileOnServer' was read.")
                        Catch
                            lPathLandscape = String.Empty
                            m_Log.Debug("Property 'LandscapeFileOnServer' does not exist.")
                        End Try
                        If String.IsNullOrEmpty(lPathLandscape) Then
                            'Try to read Workstation settings
                            Try
                                lPathLandscape = lNodeOptions.GetValue("PathConfigFilesLocal").ToString
                                m_Log.Debug("Property 'PathConfigFilesLocal' was read.")
                            Catch
                                lPathLandscape = String.Empty
                                m_Log.Debug("Property 'PathConfigFilesLocal' does not exist.")
                            End Try
                        End If

                        lNodeOptions.Close()
                    End If

                    lKey.Close()
                Else
                    m_Log.Debug(" - Registry node '\\SAP\\SAPLogon' does not exist in registry.")
                End If

                If Not String.IsNullOrEmpty(lPathLandscape) Then
                    ' Sets the variable for this process only, before
                    ' SapLogonIniConfiguration.Create runs below.
                    Environment.SetEnvironmentVariable("SAPLOGON_LSXML_FILE", lPathLandscape)


                    m_Log.Debug("System variable '" & "SAPLOGON_LSXML_FILE" & "' was now set to: " & lPathLandscape)
                Else
                    m_Log.Debug("System variable '" & "SAPLOGON_LSXML_FILE" & " is kept initial.")
                End If
            Else
                m_Log.Debug("System variable '" & "SAPLOGON_LSXML_FILE" & "' is set to: " & lLandscapeFile)
            End If
            m_Log.Debug("Reading SAPLogon connections now...")
            lLogonIni = SapLogonIniConfiguration.Create()
            lConnections = lLogonIni.GetEntries()
            m_Log.Debug("Reading done: " & lConnections.Count & " connections read.")
            For Each lDestination In lConnections
                lConnection = lLogonIni.GetParameters(lDestination)
                ' Add throws on a duplicate name. That aborts the whole loop into the warning
                ' below, leaving only the entries read so far.
                mConnectionParameters.Add(lDestination, lConnection)
            Next

            ' Rebuilds the dictionary with entries inserted in key order. The copy uses
            ' ToDictionary's default comparer, not the invariant-culture comparer given at
            ' declaration.
            mConnectionParameters = mConnectionParameters.OrderBy(Function(x) x.Key).ToDictionary(Function(x) x.Key, Function(y) y.Value)
        Catch ex As Exception
            m_Log.Warn("Exception during accessing SAPLogon options. Connections will not be available.", ex)
        End Try

        'Trick to read the sapmsg.ini hardcoded from windows folder
        lPathSapMsg = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "sapmsg.ini")
        ' When sapmsg.ini exists it is the only source of message servers; the landscape XML is
        ' read only when it is absent.
        If File.Exists(lPathSapMsg) Then
            m_Log.Debug("List of message servers from spamsg.ini")
            Dim lNReader As StreamReader = Nothing
            Dim lLine As String = String.Empty

            Try
                lNReader = File.OpenText(lPathSapMsg)
                ' Skips ahead to the line containing "[Message Server]"; if there is none, the
                ' stream ends here and the next loop does not run.
                Do While Not lNReader.EndOfStream
                    lLine = lNReader.ReadLine
                    If Not String.IsNullOrEmpty(lLine) AndAlso lLine.Contains("[Message Server]") Then
                        Exit Do
                    End If
                Loop
                Do While Not lNReader.EndOfStream
                    lLine = lNReader.ReadLine
                    ' Each entry must have a three-character system ID followed by '='. The first
                    ' line that does not fit, including an empty one, ends the section. For
                    ' example "ABC=msg.host" gives system "ABC" and server "msg.host".
                    If lLine.Length <= 3 OrElse lLine(3) <> "="c Then
                        Exit Do
                    End If
                    Dim lSystem As String = lLine.Substring(0, 3)
                    Dim lServer As String = lLine.Substring(4)

                    If Not String.IsNullOrEmpty(lSystem) AndAlso Not String.IsNullOrEmpty(lServer) Then
                        Try
                            ' A duplicate system keeps its first server; the later one is only
                            ' reported.
                            mSystemMsgServers.Add(lSystem, lServer)
                        Catch e As ArgumentException
                            m_Log.Warn("System '" & lSystem & "' is contained twice in sapmsg.ini with following servers: '" & mSystemMsgServers(lSystem) & "', '" & lServer & "'.")
                        End Try
                    End If

                Loop
            Catch e As Exception
                m_Log.Warn("Exception during reading sapmsg.ini. System IDs and message servers will not be available.", e)
            Finally
                Try
                    If Not lNReader Is Nothing Then
                        lNReader.Close()
                    End If
                Catch e As Exception
                    m_Log.Error("Exception when closing sapmsg.ini stream", e)
                End Try
            End Try
        Else
            Dim lDoc As New XmlDocument
            ' SAPLOGON_LSXML_FILE names the landscape file itself. Otherwise, when lPathLandscape
            ' is empty, this is just the file name, resolved against the current directory.
            lPathSapMsg = Environment.GetEnvironmentVariable("SAPLOGON_LSXML_FILE")
            If String.IsNullOrEmpty(lPathSapMsg) OrElse Not File.Exists(lPathSapMsg) Then
                ' lPathLandscape is filled only on the registry route, so it stays empty when the
                ' variable was already set at start.
                lPathSapMsg = Path.Combine(lPathLandscape, "SAPUILandscape.xml")
            End If
            If File.Exists(lPathSapMsg) Then
                m_Log.Debug("List of message servers from landscape.")
                Dim lServerName As String, lHostName As String

                Try
                    lDoc.Load(lPathSapMsg)
                    ' Only Messageserver elements under the root Landscape/Messageservers path are
                    ' read. Attribute names are matched case-sensitively, and nodes without a
                    ' non-empty name and host are skipped.
                    For Each lNode As XmlNode In lDoc.SelectNodes("Landscape/Messageservers/Messageserver")
                        lServerName = String.Empty
                        lHostName = String.Empty
                        For Each lAttribute As XmlAttribute In lNode.Attributes
                            If String.Compare(lAttribute.Name, "name", StringComparison.InvariantCulture) = 0 Then
                                lServerName = lAttribute.Value
                            ElseIf String.Compare(lAttribute.Name, "host", StringComparison.InvariantCulture) = 0 Then
                                lHostName = lAttribute.Value
                            End If
                        Next

                        If Not String.IsNullOrEmpty(lServerName) AndAlso Not String.IsNullOrEmpty(lHostName) Then
                            Try
                                mSystemMsgServers.Add(lServerName, lHostName)
                            Catch e As ArgumentException
                                m_Log.Warn("System '" & lServerName & "' is contained twice in SAPUILandscape.xml with following servers: '" & mSystemMsgServers(lServerName) & "', '" & lHostName & "'.")
                            End Try
                        End If
                    Next

                    ' Only this branch re-sorts the map; entries from sapmsg.ini are not
                    ' re-sorted.
                    mSystemMsgServers = mSystemMsgServers.OrderBy(Function(x) x.Key).ToDictionary(Function(x) x.Key, Function(y) y.Value)

                Catch e As Exception
                    m_Log.Error("Exception when processing SAPUILandscape.xml stream", e)
                End Try
            End If
        End If

        m_Log.Debug("Initialization of SAPLogon options DONE.")

    End Sub

    '-------------------------------------------------------------------------
    ' Read and check old logon information
    '-------------------------------------------------------------------------
    Public Shared Sub ReadOldLogonData(ByVal aLogonSection As CLogonConfigSection)
        Dim lId As String
        Dim lTitle As String
        Dim lLogonElement As CLogonConfigElement

        If Not mInit Then
            Initialize()
        End If
        Dim lConnection As New RfcConfigParameters
        Dim lParam As String
        ' The loop runs from 0 to Count inclusive, so "3" visits indices 0 to 3, while the default
        ' "-1" skips the loop entirely.
        Dim lCount As Integer = CInt(CSettings.GetLogonSetting("Count", "-1"))
        Dim lType As LogonType
        For i As Integer = 0 To lCount
            ' Each entry has its own Try, so a non-numeric type in one entry (CInt failing) is
            ' logged and the remaining entries are still processed.
            Try
                Dim lIndex As String = i.ToString(System.Globalization.CultureInfo.InvariantCulture)
                lId = CSettings.GetLogonSetting("LRUID" & lIndex, String.Empty)
                If String.IsNullOrEmpty(lId) Then
                    Continue For
                End If
                lType = CType(CInt(CSettings.GetLogonSetting("LRUTYPE" & lIndex, "0")), LogonType)
                ' Only LDA and BW logon types are carried over; any other type is dropped.
                If lType <> LogonType.ConnLDA AndAlso lType <> LogonType.ConnBW Then
                    Continue For
                End If

                lLogonElement = New CLogonConfigElement
                lLogonElement.Id = lId
                lLogonElement.User = CSettings.GetLogonSetting("LRUUSER" & lIndex, String.Empty)
                lLogonElement.LogonType = lType
                lTitle = CSettings.GetLogonSetting("LRUTITLE" & lIndex, String.Empty)
                ' Without a stored title, one is built as "user @ id", for example "USER1 @ PRD".
                If String.IsNullOrEmpty(lTitle) Then
                    lTitle = lLogonElement.User & " @ " & lLogonElement.Id
                End If
                lLogonElement.Title = lTitle

                If lType = LogonType.ConnLDA Then
                    lLogonElement.LogonSubtype = CType(CInt(CSettings.GetLogonSetting("LRUSUBTYPE" & lIndex, "0")), LogonSubtype)
                    lLogonElement.Client = CSettings.GetLogonSetting("LRUCLIENT" & lIndex, String.Empty)
                    lLogonElement.Language = CSettings.GetLogonSetting("LRULANGU" & lIndex, String.Empty)
                    lLogonElement.Codepage = CSettings.GetLogonSetting("LRUCODEPAGE" & lIndex, String.Empty)
                    lLogonElement.Group = CSettings.GetLogonSetting("LRUGROUP" & lIndex, String.Empty)
                    lLogonElement.Server = CSettings.GetLogonSetting("LRUSERVER" & lIndex, String.Empty)
                    lLogonElement.Number = CSettings.GetLogonSetting("LRUNUMBER" & lIndex, String.Empty)
                    lLogonElement.GWHost = CSettings.GetLogonSetting("LRUGWHOST" & lIndex, String.Empty)
                    lLogonElement.GWService = CSettings.GetLogonSetting("LRUGWSERVICE" & lIndex, String.Empty)
                    lLogonElement.SNCName = CSettings.GetLogonSetting("LRUSNCNAME" & lIndex, String.Empty)
                    ' When the stored Id names a SAP Logon connection, its SYSID replaces the Id
                    ' and the title is rebuilt from it, overriding any stored title. The other
                    ' fields are filled only where the stored value is empty.
                    If mConnectionParameters.TryGetValue(lLogonElement.Id, lConnection) Then
                        If lConnection.TryGetValue("SYSID", lParam) Then
                            lLogonElement.Id = lParam
                            lLogonElement.Title = lLogonElement.User & " @ " & lParam
                        End If
                        If String.IsNullOrEmpty(lLogonElement.Codepage) AndAlso lConnection.TryGetValue("CODEPAGE", lParam) Then
                            lLogonElement.Codepage = lParam
                        End If
                        If String.IsNullOrEmpty(lLogonElement.Number) AndAlso lConnection.TryGetValue("SYSNR", lParam) Then
                            lLogonElement.Number = lParam
                        End If
                        If String.IsNullOrEmpty(lLogonElement.SNCName) AndAlso lConnection.TryGetValue("SNC_PARTNERNAME", lParam) Then
                            lLogonElement.SNCName = lParam
                        End If
                        ' ASHOST is preferred over MSHOST here, and the subtype is overwritten to
                        ' match whichever host was taken. A group is taken only together with a
                        ' message server.
                        If String.IsNullOrEmpty(lLogonElement.Server) Then
                            If lConnection.TryGetValue("ASHOST", lParam) Then
                                lLogonElement.Server = lParam
                                lLogonElement.LogonSubtype = LogonSubtype.ApplicationServer
                            ElseIf lConnection.TryGetValue("MSHOST", lParam) Then
                                lLogonElement.Server = lParam
                                lLogonElement.LogonSubtype = LogonSubtype.MessageServer
                                If String.IsNullOrEmpty(lLogonElement.Group) AndAlso lConnection.TryGetValue("GROUP", lParam) Then
                                    lLogonElement.Group = lParam
                                End If
                            End If
                        End If

                    End If
                    ' An LDA entry is added only if its subtype, stored or derived above, is
                    ' application server or message server; otherwise it is skipped.
                    If lLogonElement.LogonSubtype <> LogonSubtype.ApplicationServer AndAlso _
                        lLogonElement.LogonSubtype <> LogonSubtype.MessageServer Then
                        Continue For
                    End If

                Else
                    ' BW entries carry no connection details and get the Unknown subtype.
                    lLogonElement.LogonSubtype = LogonSubtype.Unknown
                End If
                aLogonSection.LogonSettings.Add(lLogonElement)
            Catch ee As Exception
                m_Log.Error("Exception during completing logon information", ee)
            End Try
        Next

        ' Saved once after the loop, even when no entry was added; a failure here is outside the
        ' per-entry handler.
        aLogonSection.CurrentConfiguration.Save(System.Configuration.ConfigurationSaveMode.Minimal)
    End Sub

    Public Shared Function GetR3SystemServers() As Dictionary(Of String, String)
        If Not mInit Then
            Initialize()
        End If
        ' Returns the shared dictionary itself, so changes made by a caller are seen by later
        ' callers.
        Return mSystemMsgServers
    End Function

    Public Shared Function GetSAPLogonConnections() As List(Of String)
        If Not mInit Then
            Initialize()
        End If
        ' Returns a new list of names, so callers cannot change the stored keys through it.
        Return mConnectionParameters.Keys.ToList()
    End Function

    Public Shared Function FillR3Parameters( _
                ByVal aLogonName As String, _
                ByRef aSystemID As String, _
                ByRef aSAProuter As String, _
                ByRef aInstanceNumber As String, _
                ByRef aServer As String, _
                ByRef aConnectionType As LogonSubtype, _
                ByRef aGroup As String, _
                ByRef aSNCName As String, _
                ByRef aIsSNC As Boolean, _
                ByRef aCodePage As String) As Boolean
        If Not mInit Then
            Initialize()
        End If
        Dim resultParams As New RfcConfigParameters
        Dim lParam As String = String.Empty

        ' Returns False without touching any ByRef argument when the name is empty or unknown. On
        ' success, each output is set only if its key exists, so the caller's prior values act as
        ' defaults.
        If Not String.IsNullOrEmpty(aLogonName) AndAlso _
            mConnectionParameters.TryGetValue(aLogonName, resultParams) Then
            If resultParams.TryGetValue("SYSID", lParam) Then
                aSystemID = lParam
            End If
            If resultParams.TryGetValue("SAPROUTER", lParam) Then
                aSAProuter = lParam
            End If
            If resultParams.TryGetValue("SYSNR", lParam) Then
                aInstanceNumber = lParam
            End If
            If resultParams.TryGetValue("MSHOST", lParam) Then
                aServer = lParam
                aConnectionType = LogonSubtype.MessageServer
            End If
            ' ASHOST is checked after MSHOST, so when both exist the application server and its
            ' subtype win.
            If resultParams.TryGetValue("ASHOST", lParam) Then
                aServer = lParam
                aConnectionType = LogonSubtype.ApplicationServer
            End If
            If resultParams.TryGetValue("GROUP", lParam) Then
                aGroup = lParam
            End If
            ' SNC is enabled only for mode "1"; both the flag and the partner name are left
            ' unchanged when SNC_MODE is absent.
            If resultParams.TryGetValue("SNC_MODE", lParam) Then
                If lParam = "1" Then
                    aIsSNC = True
                Else
                    aIsSNC = False
                End If
                If resultParams.TryGetValue("SNC_PARTNERNAME", lParam) Then
                    aSNCName = lParam
                End If
            End If

            If resultParams.TryGetValue("CODEPAGE", lParam) Then
                aCodePage = lParam
            End If

            Return True
        Else
            Return False
        End If
    End Function
End Class
