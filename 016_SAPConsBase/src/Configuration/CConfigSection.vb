#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CConfigSection(Of TSection As {ConfigurationSection, New}) : Inherits ConfigurationSection

#Region " Me "


   ''' <summary>
   ''' Returns the named section. If the file lacks it, a default section is created, made definable
   ''' down to the local user level, saved and read back.
   ''' </summary>
   Public Overloads Shared Function GetSection(ByVal aConfiguration As System.Configuration.Configuration, ByVal aSectionName As String) As TSection
      ' DirectCast throws InvalidCastException if a section of that name exists but has another
      ' type.
      Dim result As TSection = DirectCast(aConfiguration.GetSection(aSectionName), TSection)
      If result Is Nothing Then
         Dim section As TSection = New TSection()
         ' MachineToLocalUser lets the section also be defined in the per-user config file.
         section.SectionInformation.AllowExeDefinition = ConfigurationAllowExeDefinition.MachineToLocalUser
         aConfiguration.Sections.Add(aSectionName, section)
         aConfiguration.Save(ConfigurationSaveMode.Minimal)
         ' the call to Save() hands the section over to the runtime, so we have to 
         ' re-read it again. Otherwise our values have no effect!!!
         result = DirectCast(aConfiguration.GetSection(aSectionName), TSection)
         If result Is Nothing Then
            ' Still Nothing after the save and re-read means the section could not be registered.
            Throw New ConfigurationErrorsException("The <" & aSectionName & "> section is not defined in your .config file!")
         End If
      End If
      Return result
   End Function


#End Region ' Me

End Class
End Namespace
