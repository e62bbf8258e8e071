''' <summary>
''' Holds build and release identifiers as string constants on a class registered for COM under a
''' fixed GUID and ProgId.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.Guid("F04F8499-0720-40E5-BC7E-247462A22DFF"), System.Runtime.InteropServices.ProgId("VCTVisCarr.VersionInfo")> Public Class VersionInfo

    Public Const Comments As String = ""
    Public Const CompanyName As String = "Example Software"
    Public Const InternalName As String = "-"
    Public Const LegalCopyright As String = "Copyright (C) Example Software 1993-2025"
    Public Const OriginalFilename As String = "-"
    Public Const SAP_Hint As String = "-"
    Public Const Build_No As String = "2285874"


    ''' <summary>
    ''' The release appears twice: 8000 leads FileVersion and 800 leads ProductVersion.
    ''' </summary>
    Public Const SAPPC_RELEASE_NO As String = "8000"
    Public Const SAPPC_RELEASE As String = "800"
    Public Const SAPPC_VERSION_SEP As String = "."
    Public Const SAPPC_VERSION_SEPTEXT As String = " "

    Public Const SAPPC_RELEASE_TEXT As String = "Final Release - 64bit"
    Public Const SAPPC_PATCH_LEVEL_STR As String = "1"
    Public Const SAPPC_PATCH_NO_STR As String = "15"

    ''' <summary>
    ''' Both values are literal strings, so editing the constants above does not update them.
    ''' FileVersion joins the release number, patch level and patch number with the dot separator
    ''' (8000.1.15). ProductVersion joins the release and the release text with a space.
    ''' </summary>
    Public Structure product
        Public Const FileVersion As String = "8000.1.15"
        Public Const ProductVersion As String = "800 Final Release - 64bit"
    End Structure

End Class
