<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.Guid("F04F8499-0720-40E5-BC7E-247462A22DFF")> _
<System.Runtime.InteropServices.ProgId("VCTVisCarr.VersionInfo")> _
Public Class VersionInfo

    Public Const CompanyName = "SAP" ' must be set by developer!
    Public Const LegalCopyright = "Copyright (C) SAP SE 1993-2021"
    Public Const SAP_Hint = "-"
    Public Const InternalName = "-"
    Public Const OriginalFilename = "-"
    Public Const Comments = ""

    Public Const Build_No = "2044469" ' P4 changelist no. 
    Public Const SAPPC_RELEASE_NO = "7700" ' eg "6290"
    Public Const SAPPC_RELEASE = "770" ' minor version (first 3 digits of release no)
    Public Const SAPPC_VERSION_SEP = "." ' separates minor version, patch level and patch no
    Public Const SAPPC_VERSION_SEPTEXT = " " ' separates version from release text
    Public Const SAPPC_RELEASE_TEXT = "Final Release" ' short release description
    Public Const SAPPC_PATCH_LEVEL_STR = "1"
    Public Const SAPPC_PATCH_NO_STR = "0"

    Structure product
        ''' <summary>
        ''' A Visual Basic structure needs at least one instance field; constants alone do not
        ''' compile.
        ''' </summary>
        Private reserved As Byte
        ''' <summary>
        ''' Yields "7700.1.0". It uses the literal "7700" rather than SAPPC_RELEASE_NO, so editing
        ''' that constant does not change this.
        ''' </summary>
        Public Const FileVersion = "7700" + SAPPC_VERSION_SEP + SAPPC_PATCH_LEVEL_STR + SAPPC_VERSION_SEP + SAPPC_PATCH_NO_STR
        ''' <summary>
        ''' Yields "770 Final Release".
        ''' </summary>
        Public Const ProductVersion = SAPPC_RELEASE + SAPPC_VERSION_SEPTEXT + SAPPC_RELEASE_TEXT
    End Structure
End Class
