#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
''' <summary>
''' Reads the sections of the program's .config file. A section the file lacks is created with its
''' defaults and saved (see CConfigSection.GetSection).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CSettings

#Region " Construction "


   Private Sub New()
   End Sub

#End Region ' Construction


#Region " Me "


   Public Const LoggerSectionName As String = "loggerConfig"
   Public Const R3SectionName As String = "r3Settings"

   ''' <summary>
   ''' The .config file of the running program.
   ''' </summary>
   Public Shared Function OpenConfiguration() As System.Configuration.Configuration
      Return ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
   End Function

   Public Shared Function LoadLoggerConfig() As CLoggerConfigSection
      Return CConfigSection(Of CLoggerConfigSection).GetSection(OpenConfiguration(), LoggerSectionName)
   End Function

   Public Shared Function LoadR3Settings() As CR3ConfigSection
      Return CConfigSection(Of CR3ConfigSection).GetSection(OpenConfiguration(), R3SectionName)
   End Function

   ''' <summary>
   ''' A logon setting of the older versions, kept in the appSettings of the .config file; aDefault
   ''' when the key is absent.
   ''' </summary>
   Public Shared Function GetLogonSetting(ByVal aKey As String, ByVal aDefault As String) As String
      Dim setting As KeyValueConfigurationElement = OpenConfiguration().AppSettings.Settings(aKey)
      If setting Is Nothing Then
         Return aDefault
      End If
      Return setting.Value
   End Function


#End Region ' Me

End Class
End Namespace
