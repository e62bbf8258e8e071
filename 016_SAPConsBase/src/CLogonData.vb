''' <summary>
''' Holds the settings for one logon entry: its name, type and subtype, credentials, system, client
''' and language, server and gateway details, code page, SNC name, router string, and a second pair
''' of access credentials. Apart from the constructor, the class is plain get/set storage. No
''' property validates its value or checks it against Type, so callers decide which fields a given
''' Type needs. Subtype is derived from the type only in the constructor. Changing Type later leaves
''' Subtype as it was.
''' </summary>
Public Class CLogonData
    Private _Name As String
    Private _Type As LogonType
    Private _Subtype As LogonSubtype
    Private _User As String
    ''' <summary>
    ''' Password and AccessPassword are stored and returned exactly as given, with no trimming or
    ''' encoding.
    ''' </summary>
    Private _Password As String
    Private _SystemId As String
    Private _Langu As String
    Private _Client As String
    Private _Group As String
    Private _Server As String
    ''' <summary>
    ''' Number, Client and SystemId are strings, so a value such as "00" keeps its leading zeros.
    ''' </summary>
    Private _Number As String
    Private _GwHost As String
    Private _GwService As String
    Private _CodePage As String
    Private _SNCName As String
    Private _AccessUser As String
    Private _AccessPassword As String
    Private _SAProuter As String

    ''' <summary>
    ''' Example: New CLogonData(LogonType.R3) starts with Subtype GroupSelection, and any other type
    ''' starts with Unknown. Every string property starts as Nothing, not as an empty string, until
    ''' it is set.
    ''' </summary>
    Public Sub New(ByVal atype As LogonType)
        Type = atype
        If (atype = LogonType.R3) Then
            Subtype = LogonSubtype.GroupSelection
        Else
            Subtype = LogonSubtype.Unknown
        End If
    End Sub

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property Type() As LogonType
        Get
            Return _Type
        End Get
        Set(value As LogonType)
            _Type = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any LogonSubtype whatever the Type is, so no combination of the two is
    ''' ever rejected here.
    ''' </summary>
    Public Property Subtype() As LogonSubtype
        Get
            Return _Subtype
        End Get
        Set(value As LogonSubtype)
            _Subtype = value
        End Set
    End Property

    Public Property User() As String
        Get
            Return _User
        End Get
        Set(value As String)
            _User = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    Public Property SystemId() As String
        Get
            Return _SystemId
        End Get
        Set(value As String)
            _SystemId = value
        End Set
    End Property

    Public Property Langu() As String
        Get
            Return _Langu
        End Get
        Set(value As String)
            _Langu = value
        End Set
    End Property

    Public Property Client() As String
        Get
            Return _Client
        End Get
        Set(value As String)
            _Client = value
        End Set
    End Property

    Public Property Group() As String
        Get
            Return _Group
        End Get
        Set(value As String)
            _Group = value
        End Set
    End Property

    Public Property Server() As String
        Get
            Return _Server
        End Get
        Set(value As String)
            _Server = value
        End Set
    End Property

    Public Property Number() As String
        Get
            Return _Number
        End Get
        Set(value As String)
            _Number = value
        End Set
    End Property

    Public Property GwHost() As String
        Get
            Return _GwHost
        End Get
        Set(value As String)
            _GwHost = value
        End Set
    End Property

    Public Property GwService() As String
        Get
            Return _GwService
        End Get
        Set(value As String)
            _GwService = value
        End Set
    End Property

    Public Property CodePage() As String
        Get
            Return _CodePage
        End Get
        Set(value As String)
            _CodePage = value
        End Set
    End Property

    Public Property SNCName() As String
        Get
            Return _SNCName
        End Get
        Set(value As String)
            _SNCName = value
        End Set
    End Property

    ''' <summary>
    ''' AccessUser and AccessPassword are kept apart from User and Password. The class never copies
    ''' one pair into the other or falls back between them.
    ''' </summary>
    Public Property AccessUser() As String
        Get
            Return _AccessUser
        End Get
        Set(value As String)
            _AccessUser = value
        End Set
    End Property

    Public Property AccessPassword() As String
        Get
            Return _AccessPassword
        End Get
        Set(value As String)
            _AccessPassword = value
        End Set
    End Property

    Public Property SAProuter() As String
        Get
            Return _SAProuter
        End Get
        Set(value As String)
            _SAProuter = value
        End Set
    End Property
End Class
