' Holds the MIME sync download settings as public fields and stores them in the "WAD" registry
' section, with one key per field. LoadFromRegistry fills the fields and SaveToRegistry writes
' them back under the same keys, so a load followed by a save keeps the stored values. The
' MapMimes delegate is not stored and must be assigned by the caller.
Imports BExControls2, BExCommon
Imports dramevel.bi.et.common

Namespace wadconst


    Public Class WADMimeSyncSettings
        Sub New()

        End Sub


        ''' <summary>
        ''' When a key is missing, the defaults are: downloads active, no removal, every 40 days, an
        ''' empty system list, and the temp path as mount point.
        ''' </summary>
        Sub LoadFromRegistry()
            DownloadActive = BExRegistryServices.RegistryGetBool("WAD", "MimeSyncDownloadActive", True)
            RemoveNonExistentFilesandFolders = BExRegistryServices.RegistryGetBool("WAD", "MimeSyncRemoveNonExistentFAF", False)
            DownloadEveryNDays = BExRegistryServices.RegistryGetInt("WAD", "MimeSyncDownloadEveryNDays", 40)
            DownloadSystemList = BExRegistryServices.RegistryGet("WAD", "MimeSyncDownloadSystemLimitList", "")
            MimeMountPoint = BExRegistryServices.RegistryGet("WAD", "MimeSyncMountPoint", BExFileServices.GetTempPathFN)
        End Sub
        Sub SaveToRegistry()
            BExRegistryServices.RegistrySetBool("WAD", "MimeSyncDownloadActive", DownloadActive)
            BExRegistryServices.RegistrySetBool("WAD", "MimeSyncRemoveNonExistentFAF", RemoveNonExistentFilesandFolders)
            BExRegistryServices.RegistrySetInt("WAD", "MimeSyncDownloadEveryNDays", DownloadEveryNDays)
            BExRegistryServices.RegistrySet("WAD", "MimeSyncDownloadSystemLimitList", DownloadSystemList)
            BExRegistryServices.RegistrySet("WAD", "MimeSyncMountPoint", MimeMountPoint)
        End Sub

        Public DownloadActive As Boolean
        Public RemoveNonExistentFilesandFolders As Boolean
        Public DownloadEveryNDays As Integer
        Public DownloadSystemList As String
        Public MimeMountPoint As String


        Public MapMimes As DelegMapMimes

        Public Delegate Function DelegMapMimes(ByVal iString As String, ByVal iDirectionText2HTML As Boolean) As String
    End Class
End Namespace
