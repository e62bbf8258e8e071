' Compares the version stamp stored in an object with the version reached by the running server
' and client, and steps an XML document forward through update rules. Version splits the object
' stamp into release, backend patch, frontend patch and master parts. It reads the matching master
' parts from the server version string, the entry assembly's file version and a connection
' property, so building one needs a live connection. CompareVersions reports each part where the
' two sides differ. PerformUpdateTransformationIfNecessary uses only the two master parts to
' choose which rules to run, one version step at a time.
Imports System.Reflection
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.wad.wadconst
Imports dramevel.bi.et.Communication
Public Class WADVersionServices

  ''' <summary>
  ''' Keys returned by CompareVersions. "Higher" means the object's part is greater than the
  ''' master's part, and "Lower" means it is smaller.
  ''' </summary>
  Public Const cBackendVersionHigher As String = "TEMPLATE_BACKEND_VERSION_HIGHER"
  Public Const cBackendVersionLower As String = "TEMPLATE_BACKEND_VERSION_LOWER"
  Public Const cReleaseVersionHigher As String = "TEMPLATE_RELEASE_VERSION_HIGHER"
  Public Const cReleaseVersionLower As String = "TEMPLATE_RELEASE_VERSION_LOWER"

  Public Const cFrontendVersionHigher As String = "TEMPLATE_FRONTEND_VERSION_HIGHER"
  Public Const cFrontendVersionLower As String = "TEMPLATE_FRONTEND_VERSION_LOWER"

  Public Const cMasterVersionHigher As String = "TEMPLATE_MASTER_VERSION_HIGHER"
  Public Const cMasterVersionLower As String = "TEMPLATE_MASTER_VERSION_LOWER"

  Public Const cTypeMaster As Integer = -999
  Public Const cTypeCurrentObject As Integer = -998

  Public Class Version
    ''' <summary>
    ''' Each Master field holds what the running server and client reach. Each CurrentObject field
    ''' holds the matching part parsed from the object's stamp. CompareVersions compares them pair
    ''' by pair.
    ''' </summary>
    Private lKnownVersion As Integer
    Private lCurrentElementVersion As Integer
    Private lMasterVersionBackendRelease As Integer
    Private lCurrentObjectVersionBackendRelease As Integer
    Private lMasterVersionBackendPatch As Integer
    Private lCurrentObjectVersionBackendPatch As Integer
    Private lMasterVersionFrontendPatch As Integer
    Private lCurrentObjectVersionFrontendPatch As Integer
    Private lMasterVersionMaster As Integer
    Private lCurrentObjectVersionMaster As Integer

    ''' <summary>
    ''' The master side is read first, so a failing server or assembly lookup surfaces before the
    ''' stamp is parsed.
    ''' </summary>
    Public Sub New(ByVal iCurrentObjectVersion As Integer)
      DefineActualServerVersion()

      ' Zero is treated as "no stamp" and replaced by a fixed default, so that DefineObjectVersion
      ' still receives nine digits.
      If iCurrentObjectVersion = 0 Then
        iCurrentObjectVersion = 700702000
      End If

      Dim cVersion As String = CStr(iCurrentObjectVersion)
      DefineObjectVersion(cVersion)
    End Sub

    Public Function CompareVersions() As String()
      ' Four slots, one per part, filled from the front in the order master, frontend, backend
      ' patch, release. Unfilled slots stay Nothing, so equal versions yield four Nothing entries
      ' and callers must stop at the first Nothing. Example: only the frontend patch differs,
      ' giving result(0) = frontend key and result(1..3) = Nothing.
      Dim result(3) As String
      '
      'Master
      '   we assume the master (or localtemplates) to be alwas correct
      '
      Dim t As Integer = 0
      If Me.MasterVersionMaster < Me.CurrentObjectVersionMaster Then
        result(t) = WADVersionServices.cMasterVersionHigher
        t += 1
      ElseIf Me.MasterVersionMaster > Me.CurrentObjectVersionMaster Then
        result(t) = WADVersionServices.cMasterVersionLower
        t += 1
      End If

      'Frontend
      If Me.MasterVersionFrontendPatch < Me.CurrentObjectVersionFrontendPatch Then
        result(t) = WADVersionServices.cFrontendVersionHigher
        t += 1
      ElseIf Me.MasterVersionFrontendPatch > Me.CurrentObjectVersionFrontendPatch Then
        result(t) = WADVersionServices.cFrontendVersionLower
        t += 1
      End If

      'backend patch
      If Me.MasterVersionBackendPatch < Me.CurrentObjectVersionBackendPatch Then
        result(t) = WADVersionServices.cBackendVersionHigher
        t += 1
      ElseIf Me.MasterVersionBackendPatch > Me.CurrentObjectVersionBackendPatch Then
        result(t) = WADVersionServices.cBackendVersionLower
        t += 1
      End If

      'backend release
      If Me.MasterVersionBackendRelease < Me.CurrentObjectVersionBackendRelease Then
        result(t) = WADVersionServices.cReleaseVersionHigher
        t += 1
      ElseIf Me.MasterVersionBackendRelease > Me.CurrentObjectVersionBackendRelease Then
        result(t) = WADVersionServices.cReleaseVersionLower
        t += 1
      End If

      Return result
    End Function
    '
    Private Sub DefineObjectVersion(ByVal iCurrentVersion As String)

      ' Fixed-width split, e.g. "123456789" gives release 12, backend patch 34, frontend patch 56
      ' and master 789. A shorter string makes Substring throw after the assert.
      Log.Trace.Assert(iCurrentVersion.Length = 9, "Backend version not comatible!")

      Dim BERel As String = iCurrentVersion.Substring(0, 2)
      Dim BEPatch As String = iCurrentVersion.Substring(2, 2)
      Dim FEPatch As String = iCurrentVersion.Substring(4, 2)
      Dim Mas As String = iCurrentVersion.Substring(6, 3)
      Me.CurrentObjectVersionBackendRelease = Integer.Parse(BERel)
      Me.CurrentObjectVersionBackendPatch = Integer.Parse(BEPatch)
      Me.CurrentObjectVersionFrontendPatch = Integer.Parse(FEPatch)
      Me.CurrentObjectVersionMaster = Integer.Parse(Mas)

    End Sub
    '
    Private Sub DefineActualServerVersion()
      '
      Dim sysversion As String = CommunicationFactory.SAPConnection.ServerVersion
      ' Only the first part of the "xxxxx/yyyy" server version is used; the second part is checked
      ' for length only. From a first part "70012", release is parsed from "70" and backend patch
      ' from "12".
      Dim sysversions() As String = sysversion.Split(New Char() {"/"c})
      Log.Trace.Assert(sysversion.Length = 10, "No information provided")
      Log.Trace.Assert(sysversions.Length = 2, "No information provided")
      Log.Trace.Assert(sysversions(0).Length = 5, "No information provided")
      Log.Trace.Assert(sysversions(1).Length = 4, "No information provided")
      '
      '
      Dim assembly As System.Reflection.Assembly
      Dim clientversion As FileVersionInfo = Nothing
      assembly = Reflection.Assembly.GetEntryAssembly()
      If Not assembly Is Nothing Then
        clientversion = FileVersionInfo.GetVersionInfo(assembly.Location)
        Log.Trace.Assert(clientversion IsNot Nothing, "No information provided")
      Else
        Log.Trace.Fail("Assembly is Nothing", "")
      End If

      '
      Dim clientversions() As String = (clientversion.FileVersion).Split(New Char() {"."c})
      Log.Trace.Assert(clientversions.Length = 4, "No information provided")
      '
      '
      Dim masterBERel As String = sysversions(0).Substring(0, 2)
      Dim masterBEPatch As String = sysversions(0).Substring(3, 2)
      Dim masterFEPatch As String = clientversions(2)
      'the objversion of our newly created sheet is not in the server version.
      'We always have to assume that our client is more recent than its server. Eg build test as last build...
      Dim objversion As Integer = -1
      ' An empty property counts as master version 1. If reading or parsing the property throws,
      ' the value stays -1, which makes PerformUpdateTransformationIfNecessary return False.
      If Not CommunicationFactory.SAPConnection Is Nothing Then
        Try
          Dim objversions As String = CommunicationFactory.SAPConnection.CustomPropertyGet("WAD_OBJ_VERSION")
          If objversions = String.Empty Then
            objversion = 1
          Else
            objversion = Integer.Parse(objversions)
          End If
        Catch ex As Exception
          Log.Trace.Exception(ex, Nothing)
          'stay with objversion -1 - the assert will trigger subsequently
        End Try
      End If
      '
      Log.Trace.Assert(objversion <> -1, "No information provided")
      Me.MasterVersionMaster = objversion
      Me.MasterVersionFrontendPatch = Integer.Parse(masterFEPatch)
      Me.MasterVersionBackendRelease = Integer.Parse(masterBERel)
      Me.MasterVersionBackendPatch = Integer.Parse(masterBEPatch)
      '
    End Sub
    '
    Public Property CurrentObjectVersionBackendRelease() As Integer
      Get
        Return lCurrentObjectVersionBackendRelease
      End Get
      Set(ByVal value As Integer)
        lCurrentObjectVersionBackendRelease = value
      End Set
    End Property
    Public Property CurrentObjectVersionBackendPatch() As Integer
      Get
        Return lCurrentObjectVersionBackendPatch
      End Get
      Set(ByVal value As Integer)
        lCurrentObjectVersionBackendPatch = value
      End Set
    End Property
    Public Property CurrentObjectVersionFrontendPatch() As Integer
      Get
        Return lCurrentObjectVersionFrontendPatch
      End Get
      Set(ByVal value As Integer)
        lCurrentObjectVersionFrontendPatch = value
      End Set
    End Property
    Public Property CurrentObjectVersionMaster() As Integer
      Get
        Return lCurrentObjectVersionMaster
      End Get
      Set(ByVal value As Integer)
        lCurrentObjectVersionMaster = value
      End Set
    End Property
    Public Property MasterVersionBackendRelease() As Integer
      Get
        Return lMasterVersionBackendRelease
      End Get
      Set(ByVal value As Integer)
        lMasterVersionBackendRelease = value
      End Set
    End Property
    Public Property MasterVersionBackendPatch() As Integer
      Get
        Return lMasterVersionBackendPatch
      End Get
      Set(ByVal value As Integer)
        lMasterVersionBackendPatch = value
      End Set
    End Property
    Public Property MasterVersionFrontendPatch() As Integer
      Get
        Return lMasterVersionFrontendPatch
      End Get
      Set(ByVal value As Integer)
        lMasterVersionFrontendPatch = value
      End Set
    End Property
    Public Property MasterVersionMaster() As Integer
      Get
        Return lMasterVersionMaster
      End Get
      Set(ByVal value As Integer)
        lMasterVersionMaster = value
      End Set
    End Property
  End Class
  '
  Public Shared Function PerformUpdateTransformationIfNecessary(ByRef iBexXmlDocument As BExXMLDoc, ByVal iCurrentVersion As Integer) As Boolean
    'With the introduction of versioning there should be more version returned. But the backend gives only one current version
    Try
      Log.Push("Update Start")
      'if it looks like a need, but on closer inspection it is not needed.
      If Not BExFileServices.FileExistsFN(BExFileServices.ResolveBWURN(rules.TemplateUpdateTransformation.Rule(0, 1))) Then
        Return True
      End If
      'get current version of object
      Dim versionInfo As New WADVersionServices.Version(iCurrentVersion)
      Dim currentver As Integer = versionInfo.CurrentObjectVersionMaster
      Dim iCurrentVersFE As Integer = versionInfo.CurrentObjectVersionFrontendPatch
      Dim iCurrentVersBEP As Integer = versionInfo.CurrentObjectVersionBackendPatch
      Dim CurrentVerBER As Integer = versionInfo.CurrentObjectVersionBackendRelease
      '
      'get last version from template migration ruleset
      Dim masterver As Integer = versionInfo.MasterVersionMaster
      Log.Trace.Assert(masterver >= 0, "No information provided")
      If masterver < 0 Then
        Return False
      End If
      '
      'there is at least one difference! apply mapping rules!
      For i As Integer = currentver To masterver - 1
        Try
          Log.Push("Update of version " & i & " to " & (i + 1) & ". Target version: " & masterver)
          '
          iBexXmlDocument = iBexXmlDocument.TransformInplaceByRule(rules.TemplateUpdateTransformation.Rule(i, i + 1), Nothing)
        Catch ex As Exception
          Log.Trace.Exception(ex, "Update Failed")
          Return False
        End Try
      Next i
      Log.Push("Update End. OK")
      Return True
      '
    Catch ex As Exception
      Log.Trace.Exception(ex, "Web Template update Failed !: " & iCurrentVersion)
      Return False
    End Try
  End Function
End Class
