Imports Microsoft.Win32

Namespace dramevel.bi.et.common

  ''' <summary>
  ''' Settings of the BEx tools in the registry: per-user values under HKCU\Software\BEx\&lt;section&gt;, machine
  ''' defaults under HKLM, file associations under HKCR, and the application's own settings from its .config file.
  ''' </summary>
  Public Class BExRegistryServices
    ''' <summary>
    ''' The trailing backslash lets a section be appended directly: "Options" gives
    ''' "Software\BEx\Options".
    ''' </summary>
    Public Const cRootKey As String = "Software\BEx\"

    ''' <summary>
    ''' Reads only HKCU; there is no fallback to the HKLM defaults here, so callers wanting one use
    ''' RegistryGetHKLM.
    ''' </summary>
    Public Shared Function RegistryGet(ByVal iSection As String, ByVal iKey As String, ByVal iDefault As String) As String
      Return ReadValue(Registry.CurrentUser, cRootKey & iSection, iKey, iDefault)
    End Function

    Public Shared Function RegistryGetHKLM(ByVal iSection As String, ByVal iKey As String, ByVal iDefault As String) As String
      Return ReadValue(Registry.LocalMachine, cRootKey & iSection, iKey, iDefault)
    End Function

    ''' <summary>
    ''' iPath is taken from the HKCR root as given, without cRootKey.
    ''' </summary>
    Public Shared Function RegistryGetHKCR(ByVal iPath As String, ByVal iName As String, ByVal iDefault As String) As String
      Return ReadValue(Registry.ClassesRoot, iPath, iName, iDefault)
    End Function

    ''' <summary>Reads a value under HKCR, or under HKCU when iCurrentUser is set; empty when absent.</summary>
    Public Shared Function registryEntry(ByVal iPath As String, ByVal iName As String, ByVal iCurrentUser As Boolean) As String
      Return ReadValue(If(iCurrentUser, Registry.CurrentUser, Registry.ClassesRoot), iPath, iName, "")
    End Function

    Public Shared Function RegistryGetBool(ByVal iSection As String, ByVal iKey As String, ByVal iDefault As Boolean) As Boolean
      ' Passing Nothing as the default lets a missing value reach ParseBoolSafe as Nothing and
      ' yield iDefault, while a stored empty string reads as False.
      Return BExTextServices.ParseBoolSafe(RegistryGet(iSection, iKey, Nothing), iDefault)
    End Function

    Public Shared Function RegistryGetInt(ByVal iSection As String, ByVal iKey As String, ByVal iDefault As Integer) As Integer
      ' A missing or non-integer value gives iDefault.
      Return BExTextServices.ParseIntSafe(RegistryGet(iSection, iKey, Nothing), iDefault)
    End Function

    ''' <summary>The stored member name of iType, or iDefault when absent or not a member.</summary>
    Public Shared Function RegistryGetEnum(ByVal iSection As String, ByVal iKey As String, ByVal iType As Type, ByVal iDefault As Object) As Object
      Dim lValue As String = RegistryGet(iSection, iKey, Nothing)
      If String.IsNullOrEmpty(lValue) Then Return iDefault
      Try
        ' Case is ignored, so a stored "text" matches a member named TEXT.
        Return [Enum].Parse(iType, lValue, True)
      Catch ex As ArgumentException
        Return iDefault
      End Try
    End Function

    Public Shared Sub RegistrySet(ByVal iSection As String, ByVal iKey As String, ByVal iValue As String)
      ' CreateSubKey opens the section key, creating it when missing.
      Using lKey As RegistryKey = Registry.CurrentUser.CreateSubKey(cRootKey & iSection)
        ' Nothing is stored as an empty string, and every value is written as a string.
        lKey.SetValue(iKey, If(iValue, ""))
      End Using
    End Sub

    Public Shared Sub RegistrySetBool(ByVal iSection As String, ByVal iKey As String, ByVal iValue As Boolean)
      ' Stored as "True" or "False", which ParseBoolSafe reads back after upper-casing.
      RegistrySet(iSection, iKey, iValue.ToString())
    End Sub

    Public Shared Sub RegistrySetInt(ByVal iSection As String, ByVal iKey As String, ByVal iValue As Integer)
      ' Invariant culture matches the invariant parse in RegistryGetInt.
      RegistrySet(iSection, iKey, iValue.ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    Public Shared Sub RegistrySetEnum(ByVal iSection As String, ByVal iKey As String, ByVal iValue As Object)
      ' The member name is stored, which RegistryGetEnum parses back.
      RegistrySet(iSection, iKey, iValue.ToString())
    End Sub

    ''' <summary>An appSettings entry of the running program's .config file, else iDefault.</summary>
    Public Shared Function GetApplicationSetting(ByVal iName As String, ByVal iDefault As String) As String
      ' A missing entry returns iDefault, but an entry present with an empty value returns "".
      Dim lValue As String = Configuration.ConfigurationManager.AppSettings(iName)
      If lValue Is Nothing Then Return iDefault
      Return lValue
    End Function

    Private Shared Function ReadValue(ByVal iRoot As RegistryKey, ByVal iPath As String, ByVal iName As String, ByVal iDefault As String) As String
      Try
        ' A missing key gives Nothing here, which returns iDefault.
        Using lKey As RegistryKey = iRoot.OpenSubKey(iPath)
          If lKey Is Nothing Then Return iDefault
          Dim lValue As Object = lKey.GetValue(iName)
          If lValue Is Nothing Then Return iDefault
          ' Values that are not strings are turned to text, e.g. a DWORD of 5 gives "5".
          Return lValue.ToString()
        End Using
      Catch ex As Exception
        ' Any failure, such as denied access, gives iDefault instead of an exception.
        Return iDefault
      End Try
    End Function
  End Class

End Namespace
