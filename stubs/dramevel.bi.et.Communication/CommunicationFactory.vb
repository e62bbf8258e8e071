' Stand-in for the BW connection library (dramevel.bi.et.Communication.CommunicationFactory): no BW system can be
' reached here. It is offline unless a caller gives it a connection (Connect); RFC calls are answered by the handlers a
' caller sets on the RRXWS/RSWAD proxies.
Imports dramevel.bi.et.common

Namespace dramevel.bi.et.Communication

  Public Class CommunicationFactory
    Private Shared sConnection As New BExSAPConnection
    Private Shared sConnected As Boolean = False
    Private Shared sRRXWS As New RRXWS.RRXWSProxy
    Private Shared sRSWAD As New RSWAD.RSWADProxy

    Public Shared ReadOnly Property Connected() As Boolean
      Get
        Return sConnected
      End Get
    End Property

    ''' <summary>The current connection; offline it holds the defaults of a disconnected designer.</summary>
    Public Shared ReadOnly Property SAPConnection() As BExSAPConnection
      Get
        Return sConnection
      End Get
    End Property

    Public Shared ReadOnly Property RRXWS() As RRXWS.RRXWSProxy
      Get
        Return sRRXWS
      End Get
    End Property

    Public Shared ReadOnly Property RSWAD() As RSWAD.RSWADProxy
      Get
        Return sRSWAD
      End Get
    End Property

    ''' <summary>There is no BW system to log on to: the state stays as it is.</summary>
    Public Shared Function LogOn(ByVal iLogonData As Object, ByVal iSilent As Boolean, ByVal iDebugLevel As BExSAPConnection.BExDebugLevel) As Boolean
      Return sConnected
    End Function

    ''' <summary>Takes the connection a caller gives (system, language, version) and counts as connected.</summary>
    Public Shared Sub Connect(ByVal iConnection As BExSAPConnection)
      sConnection = iConnection
      sConnected = True
    End Sub

    Public Shared Sub Disconnect()
      sConnection = New BExSAPConnection
      sConnected = False
    End Sub
  End Class

  ''' <summary>Raised by a proxy when no handler answers a call (no BW system).</summary>
  Public Class RFCNotConnectedException
    Inherits Exception
    Public Sub New(ByVal iFunction As String)
      MyBase.New("RFC " & iFunction & ": not connected to a BW system")
    End Sub
  End Class

End Namespace

Namespace dramevel.bi.et.common

  ''' <summary>Stand-in for the connection object of the BW connection library: the values a caller sets.</summary>
  Public Class BExSAPConnection
    Public Enum BExDebugLevel
      Undefined = 0
      Off = 1
      Verbose = 2
    End Enum

    Public BWSystem As String = ""
    Public BWLanguage As String = "EN"
    ''' <summary>Support package level and patch, e.g. "70015/0000".</summary>
    Public ServerVersion As String = ""
    ''' <summary>Release, e.g. "700"; empty offline.</summary>
    Public ServerRelease As String = ""
    Public isUnicodeABAPStack As Boolean = True
    Public BWisRTLLanguage As Boolean = False
    Public ReadOnly CustomProperties As New Dictionary(Of String, String)

    Public Function CustomPropertyGet(ByVal iName As String) As String
      Dim lValue As String = Nothing
      If CustomProperties.TryGetValue(iName, lValue) Then Return lValue
      Return ""
    End Function
  End Class

End Namespace
