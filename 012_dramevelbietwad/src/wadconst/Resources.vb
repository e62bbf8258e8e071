' Builds the file locations the designer reads its metadata, configuration, validation and image
' resources from. Each location is a URN-style string rooted at a per-version, per-language
' directory behind a server-base key. WADDirectories derives that root on every access from the
' stored metadata version and the connection's language, and SetMetadataURN registers the base
' keys in BExFileServices.BExURNs so they point at a concrete directory. Resources turns the root
' into file paths and caches the XML documents it loads lazily: the dialog configurations, the
' metadata document and the tag list. WADImages maps item types to preview paths and to icons in
' the shared image list, and it remembers icon URNs that failed so they are not retried.
Imports System.IO
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.binamespace
Imports dramevel.bi.et.wad.info
Imports dramevel.bi.et.wad.dtinterface


Namespace wadconst

    ''' <summary>
    '''   This class helps to find and store various resources for WAD
    ''' </summary>
    Public Class Resources

        ''' <summary>
        ''' Defines the URN for the RSWADREPORT
        ''' </summary>
        Public Shared ReadOnly Property RSWADREPORT() As String
            Get
                Return "RSWADREPORT"
            End Get
        End Property
#Region "DownLoader Resources"

        '************************************************************************
        '************************************************************************
        '************************************************************************
        'ALL DOWNLOADER FILES
        '************************************************************************
        '************************************************************************
        '************************************************************************

        Private Const cTimeStampFile As String = "TMSTMP"
        Private Const cRevisionFile As String = "WADREV"
        Private Const cDownloadUserFile As String = "DNLUSR"
        Private Const cDownloadDummyFile As String = "DNLDUM"
        Private Const cDownloadTempFile As String = "TEMP.TMP"


        ''' <summary>
        ''' Specifies the TimeStampFile of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property TimeStampFile() As String
            Get
                Return WADDirectories.WADMDLANG & cTimeStampFile
            End Get
        End Property


        ''' <summary>
        ''' Specifies the RevisionFile of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property RevisionFile() As String
            Get
                Return WADDirectories.WADMDLANG & cRevisionFile
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DownloadUserFile of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DownloadUserFile() As String
            Get
                Return WADDirectories.WADMDLANG & cDownloadUserFile
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DownloadDumyFile of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DownloadDumyFile() As String
            Get
                Return WADDirectories.WADMDLANG & cDownloadDummyFile
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DownloadTempFile of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DownloadTempFile() As String
            Get
                Return WADDirectories.WADMDLANG & cDownloadTempFile
            End Get
        End Property
#End Region


#Region "xxxMetadata Handling"
        ''' <summary>
        ''' Specifies the DTSISHandcrafted of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DTSISHandcrafted() As String
            Get
                ' Sits in CONFIG under the language root. DTSIS points at the sibling generated
                ' file, DTSISgenerated.xml.
                Return WADDirectories.WADMDLANG & "CONFIG\DTSISHandcrafted.xml"
            End Get
        End Property


        ''' <summary>
        ''' Specifies the xxxMDMetadata of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property xxxMDMetadata() As String
            Get
                Return WADDirectories.WADMDLANG & "CONFIG\MDMetadata.xml"
            End Get
        End Property


#End Region

        ''' <summary>
        ''' Specifies the HTMLInsertions of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property HTMLInsertions() As String
            Get
                Return WADDirectories.WADMDLANG & "CONFIG\HTMLInsertions.xml"
            End Get
        End Property


        'A static instance of an empty XmlDocument
        Private Shared sDialogConfigNewXDoc As Xml.XmlDocument

        ''' <summary>
        ''' Specifies the DialogConfigNewFile of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DialogConfigNewFile() As String
            Get
                ' Generated configuration lives in CONFIG\GENERATED. The file is read through
                ' DialogConfigNewXDoc, which caches the loaded result.
                Return WADDirectories.WADMDLANG & "CONFIG\GENERATED\DialogConfigNew.xml"
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DialogConfigNewXDoc of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DialogConfigNewXDoc() As Xml.XmlDocument
            Get
                'Load XMLDoc for corresponding Item, if not available
                If sDialogConfigNewXDoc Is Nothing Then
                    ' The field is set before Load is attempted. A failed load therefore leaves an
                    ' empty document cached, and later calls return it without trying to load
                    ' again.
                    sDialogConfigNewXDoc = New BExXMLDoc
                    Try
                        ' The URN-style path is turned into a file path first. Any failure to
                        ' resolve or parse the file falls to the outer Catch, which only logs it.
                        sDialogConfigNewXDoc.Load(BExFileServices.ResolveFilename(DialogConfigNewFile))

                        ' When the backend does not meet the SP10 level, the casual-user layout
                        ' node is removed. Callers of this document then never see that node on
                        ' such backends.
                        If Backend.isMinimumSP10 = False Then
                            ' The "tw" prefix is bound by BINamespaceManager.xmlnsmgr.
                            ' SelectSingleNode returns only the first matching node, so only one
                            ' such node is removed.
                            Dim casualuseritem As Xml.XmlNode = sDialogConfigNewXDoc.SelectSingleNode("//tw:layoutnode[@typename='PT_CASUAL_USER']", BINamespaceManager.xmlnsmgr)
                            If casualuseritem Is Nothing = False Then
                                Try
                                    ' A failed removal is only logged. The loaded document stays
                                    ' cached with the node still in place.
                                    casualuseritem.ParentNode.RemoveChild(casualuseritem)
                                Catch ex As Exception
                                    Log.Debug.Exception(ex, Nothing)
                                End Try
                            End If
                        End If

                    Catch e As Exception
                        ' Means: Doc not properly initialized.  
                        Log.Debug.Exception("DialogConfig not found ", e)
                    End Try
                End If
                ' This can be an empty, unloaded document when loading failed, but it is not
                ' Nothing after the first call.
                Return sDialogConfigNewXDoc
            End Get
        End Property


        'A static instance of an empty XmlDocument
        Private Shared sDialogConfigCommandXDoc As Xml.XmlDocument

        ''' <summary>
        ''' Specifies the DialogConfigCommandFile of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DialogConfigCommandFile() As String
            Get
                Return WADDirectories.WADMDLANG & "CONFIG\GENERATED\DialogConfigCommand.xml"
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DialogConfigCommandXDoc of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DialogConfigCommandXDoc() As Xml.XmlDocument
            Get
                'Load XMLDoc for corresponding Item, if not available
                If sDialogConfigCommandXDoc Is Nothing Then
                    ' Uses the same lazy pattern as DialogConfigNewXDoc without the node filter.
                    ' The field is set before loading, so a failed load caches an empty document.
                    sDialogConfigCommandXDoc = New BExXMLDoc
                    Try
                        ' Resolves the URN-style path before loading. Failures are logged by the
                        ' Catch and never rethrown to the caller.
                        sDialogConfigCommandXDoc.Load(BExFileServices.ResolveFilename(DialogConfigCommandFile))
                    Catch e As Exception
                        ' Means: Doc not properly initialized.  
                        Log.Debug.Exception("DialogConfig not found ", e)
                    End Try
                End If
                Return sDialogConfigCommandXDoc
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DTSIS of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DTSIS() As String
            Get
                ' This is the generated counterpart of DTSISHandcrafted, with the same CONFIG
                ' folder under the current language root.
                Return WADDirectories.WADMDLANG & "CONFIG\DTSISgenerated.xml"
            End Get
        End Property


#Region "T35 Migration Resources"

        '************************************************************************
        '************************************************************************
        '************************************************************************
        'ALL T35 MIGRATION FILES
        '************************************************************************
        '************************************************************************
        '************************************************************************

        ''' <summary>
        ''' Specifies the T35ParamMap of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property T35PARAMMAP() As String
            Get
                ' The transform rules tree is addressed under the language root, in the same way
                ' as the other rule folders below.
                Return WADDirectories.WADMDLANG & "transform\rules\T35Template2BISP\T35PARAMMAP.xml"
            End Get
        End Property

#End Region

#Region "Validation Resources"

        '************************************************************************
        '************************************************************************
        '************************************************************************
        'ALL VALIDATION FILES
        '************************************************************************
        '************************************************************************
        '************************************************************************
        ''' <summary>
        ''' Specifies the PT_VALIDATION_RULES_T of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property PT_VALIDATION_RULES_T() As String
            Get
                ' Unlike the two properties below, this path spells out TRANSFORM\VALIDATION
                ' directly instead of going through WADDirectories.WADVALIDATION. Both forms
                ' produce the same folder.
                Return WADDirectories.WADMDLANG & "TRANSFORM\VALIDATION\PT_TEMPLATE_VALIDATION.xml"
            End Get
        End Property

        ''' <summary>
        ''' Specifies the VALIDATION_TEMPLATE_XML of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property VALIDATION_TEMPLATE_XML() As String
            Get
                Return WADDirectories.WADVALIDATION & "TEMPLATE_VALIDATION.xml"
            End Get
        End Property

        ''' <summary>
        ''' Specifies the VALIDATION_TEMPLATE_XMLT of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property VALIDATION_TEMPLATE_XMLT() As String
            Get
                ' This is the ".xmlt" sibling of VALIDATION_TEMPLATE_XML in the same validation
                ' folder.
                Return WADDirectories.WADVALIDATION & "TEMPLATE_VALIDATION.xmlt"
            End Get
        End Property


        ' END "Validation Resources"

#End Region

        Private Const cItemTree0xml As String = "CONFIG\ITEMTREE_TAB.xml"
        Private Const cItemTree0 As String = "CONFIG\ITEMTREE_TAB.html"
        Private Const cItemTree1 As String = "CONFIG\ITEMTREE_TREE.html"
        Private Const cItemTree2 As String = "CONFIG\ITEMTREE_SQUARE.html"


        ''' <summary>
        ''' Specifies the ItemTree0xml of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property ItemTree0xml() As String
            Get
                ' The item-tree files share the CONFIG folder. Only this one is XML; the three
                ' numbered properties below return the HTML variants.
                Return WADDirectories.WADMDLANG & cItemTree0xml
            End Get
        End Property


        ''' <summary>
        ''' Specifies the ItemTree0 of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property ItemTree0() As String
            Get
                Return WADDirectories.WADMDLANG & cItemTree0
            End Get
        End Property


        ''' <summary>
        ''' Specifies the ItemTree1 of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property ItemTree1() As String
            Get
                Return WADDirectories.WADMDLANG & cItemTree1
            End Get
        End Property


        ''' <summary>
        ''' Specifies the ItemTree2 of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property ItemTree2() As String
            Get
                Return WADDirectories.WADMDLANG & cItemTree2
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DTSTableStylesUSER of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DTSTableStylesUSER() As String
            Get
                ' WADMDUSERLANG currently returns WADMDLANG, so the USER and SYSTEM variants share
                ' one root and differ only in the CONFIG\USER versus CONFIG\SYSTEM subfolder.
                Return WADDirectories.WADMDUSERLANG & "CONFIG\USER\DTSTableStyles.xml"
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DTSTableStylesSYSTEM of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DTSTableStylesSYSTEM() As String
            Get
                ' This is the system-level table styles file, a sibling of DTSTableStylesUSER.
                Return WADDirectories.WADMDLANG & "CONFIG\SYSTEM\DTSTableStyles.xml"
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DTSMimeDirectoriesUSER of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DTSMimeDirectoriesUSER() As String
            Get
                ' It resolves to the same root as DTSMimeDirectoriesSYSTEM, because WADMDUSERLANG
                ' equals WADMDLANG.
                Return WADDirectories.WADMDUSERLANG & "CONFIG\USER\DTSMimeDirectories.xml"
            End Get
        End Property


        ''' <summary>
        ''' Specifies the DTSMimeDirectoriesSYSTEM of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DTSMimeDirectoriesSYSTEM() As String
            Get
                Return WADDirectories.WADMDLANG & "CONFIG\SYSTEM\DTSMimeDirectories.xml"
            End Get
        End Property


        '------

        Private Const cRSWADMDSchemaExplicit As String = "CONFIG\GENERATED\RSWADMDSchemaExplicit.xsd"
        ''' <summary>
        ''' The generated schema file, returned as a URN-style path under the language root.
        ''' </summary>
        Public Shared ReadOnly Property RSWADMDSchemaExplicit() As String
            Get
                Return WADDirectories.WADMDLANG & cRSWADMDSchemaExplicit
            End Get
        End Property
        Private Const cXSLT_IDENTITY As String = "transform\rules\Compact2Generic\RSWAD_XSLT_Identity.xsl"

        ''' <summary>
        ''' Specifies the XSLT_IDENTITY_STRING of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property XSLT_IDENTITY_STRING() As String
            Get
                Try
                    ' The file is read again on every access; the text is not cached. The path is
                    ' handed to FileToString without a separate ResolveFilename call.
                    Return BExFileServices.FileToString(WADDirectories.WADMDLANG & cXSLT_IDENTITY)
                Catch ex As Exception
                    Log.Debug.Exception("Fatal, file missing: " & WADDirectories.WADMDLANG & cXSLT_IDENTITY, ex)
                    ' On any read failure the exception is logged and an empty string is returned
                    ' instead of being thrown. Callers must cope with empty content.
                    Return ""
                End Try
            End Get
        End Property


        ' MetadataDoc


        ' MD File
        ' Note: Path is now relative to WADMDLANG
        Private Const cRSWADMDFile As String = "CONFIG\GENERATED\RSWADMDMetadata.xml"

        ' MD File
        ' Note: Path is now relative to WADMDLANG
        Private Const cMDFile As String = "CONFIG\GENERATED\RSWADMetadata.xml"

        ''' <summary>
        ''' Specifies the MDFile of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property MDFile() As String
            Get
                ' The metadata file loaded once by OnceClass. Because of that, its location at
                ' first load fixes which version and language the cached document holds.
                Return WADDirectories.WADMDLANG & cMDFile
            End Get
        End Property

#Region "DEPRECATED DOCS MD, RSWADMD, DTSISHANDCRAFTED, DTSISTOCUST"
        'A static instance of an empty XmlDocument
        Private Shared smMDDoc As BExXMLDoc

        Private Shared smXMLDocRSWADMDNEWFILE As BExXMLDoc


        ''' <summary>
        ''' Specifies the MDXDOC of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property MDXDOC() As BExXMLDoc
            Get

                ' On first access this pulls the document from OnceClass. Its type initializer
                ' loads MDFile exactly once, so later changes to version, language or connection
                ' do not reload it.
                If smMDDoc Is Nothing Then
                    ' Touching OnceClass runs its shared constructor before GetDocN returns. Load
                    ' failures are handled there, so this call yields a document and not Nothing.
                    smMDDoc = OnceClass.GetDocN()
                    smXMLDocInitialized = True
                End If

                Return smMDDoc
            End Get
        End Property


        ''' <summary>
        ''' Specifies the MDXDocNode of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property MDXDocNode() As Xml.XmlNode
            Get
                ' Takes the first child under the root element. If the metadata failed to load,
                ' DocumentElement is Nothing and this line throws a NullReferenceException.
                Return MDXDOC.DocumentElement.FirstChild
            End Get
        End Property

        ''' <summary>
        ''' Specifies the DialogPath of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property DialogPath(ByVal iMDPatternname As String) As String
            Get
                ' The pattern name is inserted unchecked. For "X" the result is WADMDLANGMDITEM
                ' followed by "X\DIALOGPATH.xml".
                Return WADDirectories.WADMDLANGMDITEM & iMDPatternname & "\DIALOGPATH.xml"
            End Get
        End Property


        ''' <summary>
        ''' Specifies the PatternStyle of the Resources class
        ''' </summary>
        Public Shared ReadOnly Property PatternStyle(ByVal iMDPatternname As String) As String
            Get
                ' Built in the same way as DialogPath, only for the WIZARDEXPAND.xml file of the
                ' pattern's MDITEM folder.
                Return WADDirectories.WADMDLANGMDITEM & iMDPatternname & "\WIZARDEXPAND.xml"
            End Get
        End Property
#End Region


        ''' <summary>
        ''' Class containing the tagListfilestate in xmldoc
        ''' </summary>
        Public Class TagListFile

            ' MetadataDoc
            Private Shared smTagListFileDoc As BExXMLDoc
            ''' <summary>
            ''' The path is relative to the language root; TagListFileLocation prefixes WADMDLANG to
            ''' it.
            ''' </summary>
            Private Const cTagListFileDoc As String = "CONFIG\tagfile.xml"


            ''' <summary>
            ''' Loads the tag list on first use of this nested class. If loading throws here, the
            ''' exception surfaces as a type initialization failure of TagListFile.
            ''' </summary>
            Shared Sub New()
                LoadTagListFileDoc()
            End Sub


            ''' <summary>
            ''' Specifies the FullTagListFileName of the Resources class
            ''' </summary>
            Public Shared ReadOnly Property FullTagListFileName() As String
                Get
                    ' Returns the resolved file path, not the URN-style location that
                    ' TagListFileLocation gives.
                    Return BExFileServices.ResolveFilename(TagListFileLocation)
                End Get
            End Property

            Private Shared Sub LoadTagListFileDoc()
                ' The document is replaced only when the resolved file exists. Otherwise the old
                ' document, or Nothing, is kept and a message is pushed to the log.
                If File.Exists(BExFileServices.ResolveFilename(TagListFileLocation)) Then
                    smTagListFileDoc = New BExXMLDoc

                    ' The new document is assigned before it is loaded. If LoadFileFN throws, the
                    ' field keeps the empty document and the exception propagates to the caller.
                    smTagListFileDoc.LoadFileFN(BExFileServices.ResolveFilename(TagListFileLocation))
                Else
                    Log.Push("$ Missing TagListFile : " & BExFileServices.ResolveFilename(TagListFileLocation))
                End If
            End Sub

            ''' <summary>
            ''' Specifies the ResetResources of the Resources class
            ''' </summary>
            Public Shared Sub ResetResources()

                ' Reloads from the current location, for example after a language change. If the
                ' file is missing, the previously loaded document stays in place.
                LoadTagListFileDoc()

            End Sub


            ''' <summary>
            ''' Specifies the TagListFileDoc of the Resources class
            ''' </summary>
            Public Shared ReadOnly Property TagListFileDoc() As BExXMLDoc
                Get
                    ' If the document has never been loaded successfully, loading is retried first
                    ' once directly and then once more after a short pause.
                    If smTagListFileDoc Is Nothing Then
                        LoadTagListFileDoc()
                        If smTagListFileDoc Is Nothing Then
                            ' Waits 100 milliseconds between the two attempts to give a file that
                            ' is still being written a chance to appear.
                            System.Threading.Thread.Sleep(100)
                            LoadTagListFileDoc()
                        End If
                        ' Only records an assertion through the debug log. Execution continues
                        ' even if both attempts failed.
                        Log.Debug.Assert(smTagListFileDoc IsNot Nothing, "No information provided", "")
                    End If
                    ' Can still return Nothing when the file is missing after both attempts, so
                    ' callers should check the result.
                    Return smTagListFileDoc
                End Get
            End Property

            ''' <summary>
            ''' Specifies the TagListFileLocation of the Resources class
            ''' </summary>
            Public Shared ReadOnly Property TagListFileLocation() As String
                Get
                    ' Rebuilt on every call, so a reload through ResetResources uses the current
                    ' version and language root.
                    Return WADDirectories.WADMDLANG & cTagListFileDoc
                End Get
            End Property

        End Class


        Private Shared smXMLDocInitialized As Boolean = False

        ''' <summary>
        ''' The shared constructor of this nested class performs the one-time load of the metadata
        ''' document. MDXDOC reaches it only through GetDocN.
        ''' </summary>
        Private Class OnceClass
            ''' <summary>
            ''' The field initializer runs first, and the shared constructor then replaces the value
            ''' with a fresh document before loading.
            ''' </summary>
            Private Shared sXDocN As New BExXMLDoc
            Shared Sub New()
                Try
                    sXDocN = New BExXMLDoc
                    ' MDFile is evaluated here, at first use, so the version and language in
                    ' effect at that moment decide which file is cached.
                    sXDocN.LoadFile(MDFile)
                    smXMLDocInitialized = True
                Catch e As Exception
                    Log.Debug.Exception("Metadata file missing @ " & MDFile, e)
                    ' Besides logging, the user is shown the missing path. The empty document
                    ' created just above stays in place and is returned by GetDocN.
                    Message.MsgBox("Resource #001 missing:" & vbCrLf & MDFile, MsgBoxStyle.OkOnly, Nothing)
                End Try
            End Sub

            Friend Shared Function GetDocN() As BExXMLDoc
                ' Returns the document built by the shared constructor. It is the same instance on
                ' every call and is never reloaded.
                Return sXDocN
            End Function

        End Class ' private class OnceClass

        ''' <summary>
        ''' Maps item types to preview image paths and to icons in BExSharedImageList. Icon URNs
        ''' that once failed are recorded, and later requests get the fallback icon without touching
        ''' the file system.
        ''' </summary>
        Public Class WADImages

            ''' <summary>
            ''' This is a negative cache shared by WADMDIconIndex and WADMDIconURN. A failure seen
            ''' by one of them makes the other return its fallback too, and entries are never
            ''' removed.
            ''' </summary>
            Private Shared sFailedURNs As Hashtable = Hashtable.Synchronized(New Hashtable)

            ''' <summary>
            ''' Picks the "_BG.gif" preview when the backend meets the SP8 level and "_PREV.gif"
            ''' otherwise. For type "T" with SP8 the file is MDITEM/T/T_BG.gif under the language
            ''' root, resolved to a file path.
            ''' </summary>
            Public Shared Function WADMDItemPreviewPath(ByVal iTypeName As String) As String

                If Backend.isMinimumSP8 Then
                    Return BExFileServices.ResolveFilename(WADDirectories.WADMDLANG & "MDITEM/" & iTypeName & "/" & iTypeName & "_BG.gif")
                Else
                    Return BExFileServices.ResolveFilename(WADDirectories.WADMDLANG & "MDITEM/" & iTypeName & "/" & iTypeName & "_PREV.gif")
                End If
            End Function

            ''' <summary>
            ''' It currently returns the same path as WADMDItemPreviewPath, using the same SP8
            ''' switch.
            ''' </summary>
            Public Shared Function WADMDItemInitialPreviewPath(ByVal iTypeName As String) As String
                If Backend.isMinimumSP8 Then
                    Return BExFileServices.ResolveFilename(WADDirectories.WADMDLANG & "MDITEM/" & iTypeName & "/" & iTypeName & "_BG.gif")
                Else
                    Return BExFileServices.ResolveFilename(WADDirectories.WADMDLANG & "MDITEM/" & iTypeName & "/" & iTypeName & "_PREV.gif")
                End If
            End Function
            Public Shared Function WADMDIconIndex(ByVal iItemType As String) As Integer
                Dim iconURN As String = WADDirectories.WADMDLANGToURN("MDITEM/" & iItemType & "/" & iItemType & "_icon.gif")

                ' A URN that failed before is answered from the cache, with no file check or image
                ' load.
                If sFailedURNs.ContainsKey(iconURN) Then
                    Return IconIndex_unknown
                End If

                ' A missing file is recorded so it is not checked again, and the unknown icon
                ' index is returned.
                If Not File.Exists(BExFileServices.ResolveFilename(iconURN)) Then
                    Try
                        ' Another thread may add the same key between ContainsKey and Add.
                        ' Hashtable.Add then throws on the duplicate, which is ignored here.
                        sFailedURNs.Add(iconURN, "")
                    Catch ex As Exception
                    End Try
                    Return IconIndex_unknown
                End If

                Try
                    ' Returns the index of the image in the shared list, loading it from the file
                    ' on first request.
                    Return BExSharedImageList.ImageListIndexOrLoadFromFile(iconURN)
                Catch ex As Exception
                    Try
                        ' A file that exists but cannot be loaded is cached as failed in the same
                        ' way as a missing one.
                        sFailedURNs.Add(iconURN, "")
                    Catch ex2 As Exception
                    End Try

                    Return IconIndex_unknown
                End Try

            End Function

            ''' <summary>
            ''' This URN is returned by WADMDIconURN in place of a real icon URN whenever the icon
            ''' is missing or fails to load.
            ''' </summary>
            Public Const Icon_urn_Unknown As String = "OT_DUMMY"

            ''' <summary>
            ''' Runs the same checks as WADMDIconIndex but returns the icon's URN instead of its
            ''' index, or Icon_urn_Unknown when the icon is not usable.
            ''' </summary>
            Public Shared Function WADMDIconURN(ByVal iItemType As String) As String
                Dim iconURN As String = WADDirectories.WADMDLANGToURN("MDITEM/" & iItemType & "/" & iItemType & "_icon.gif")
                If sFailedURNs.ContainsKey(iconURN) Then
                    Return Icon_urn_Unknown
                End If

                If Not File.Exists(BExFileServices.ResolveFilename(iconURN)) Then
                    Try
                        sFailedURNs.Add(iconURN, "")
                    Catch ex As Exception
                    End Try

                    Return Icon_urn_Unknown
                End If

                Try
                    ' The returned index is discarded. The call only ensures the image is loadable
                    ' and placed in the shared list before its URN is handed out.
                    BExSharedImageList.ImageListIndexOrLoadFromFile(iconURN)
                Catch ex As Exception
                    Try
                        sFailedURNs.Add(iconURN, "")
                    Catch ex2 As Exception
                    End Try

                    Return Icon_urn_Unknown
                End Try

                ' Reached only when the file exists and loaded into the shared image list.
                Return iconURN
            End Function

            Public Shared Function WADMDIcon(ByVal iItemType As String) As System.Drawing.Icon
                ' Converts the image at the type's index to an Icon. Unknown or failing types get
                ' the icon at IconIndex_unknown.
                Return BExSharedImageList.Image2Icon(BExSharedImageList.SmallImageList.Images(WADMDIconIndex(iItemType)))
            End Function

            Public Shared Function WADMDImage(ByVal iItemType As String) As System.Drawing.Image
                ' Returns the image straight from the shared small image list, with the same
                ' fallback as WADMDIcon.
                Return BExSharedImageList.SmallImageList.Images(WADMDIconIndex(iItemType))
            End Function


            Public Shared Function WADMDImage(ByVal iItemCat As String, ByVal iItemType As String) As System.Drawing.Image

                Dim ret As Drawing.Image
                ' Only "item" looks up a per-type icon. "data_provider" and "command" use fixed
                ' indices, and any other category gets the unknown icon.
                Select Case iItemCat
                    Case "item"
                        ret = WADMDImage(iItemType)
                    Case "data_provider"
                        ret = BExSharedImageList.SmallImageList.Images(IconIndex_bidata_provider)
                    Case "command"
                        ret = BExSharedImageList.SmallImageList.Images(IconIndex_bicommand)
                    Case Else
                        ret = BExSharedImageList.SmallImageList.Images(IconIndex_unknown)
                End Select
                Return ret
            End Function


            ' public icons
            ''' <summary>
            ''' Specifies the IconIndex_bidata_provider of the Resources class
            ''' </summary>
            Public Shared ReadOnly Property IconIndex_bidata_provider() As Integer
                Get
                    ' These icon index properties return fixed positions in
                    ' BExSharedImageList.SmallImageList and do not depend on the item type.
                    Return 482
                End Get
            End Property


            ''' <summary>
            ''' Specifies the IconIndex_bicommand of the Resources class
            ''' </summary>
            Public Shared ReadOnly Property IconIndex_bicommand() As Integer
                Get
                    Return 556
                End Get
            End Property


            ''' <summary>
            ''' Specifies the IconIndex_bitext of the Resources class
            ''' </summary>
            Public Shared ReadOnly Property IconIndex_bitext() As Integer
                Get
                    Return 170
                End Get
            End Property


            ''' <summary>
            ''' Specifies the IconIndex_biitem of the Resources class
            ''' </summary>
            Public Shared ReadOnly Property IconIndex_biitem() As Integer
                Get
                    Return 557
                End Get
            End Property


            ''' <summary>
            ''' Specifies the IconIndex_bikeyword of the Resources class
            ''' </summary>
            Public Shared ReadOnly Property IconIndex_bikeyword() As Integer
                Get
                    Return 496
                End Get
            End Property


            ''' <summary>
            ''' Specifies the IconIndex_unknown of the Resources class
            ''' </summary>
            Public Shared ReadOnly Property IconIndex_unknown() As Integer
                Get
                    Return 558
                End Get
            End Property

        End Class

        Private Const InitialErrorPane As String = "transform\rules\Template2ErrorItemTree\Temp\GLOBALOUTPUT.html"  ' Fix part WADMDLANG
    End Class

    ''' <summary>
    ''' Derives the root paths from the metadata version, the connection language and the registered
    ''' URN keys. Every property recomputes its value on each call.
    ''' </summary>
    Public Class WADDirectories

        Public Const WADMDLANGFNFIXURN As String = "bwwadmdlangfix://"
        Public Const cWADFIXSERVERBASEURN As String = "bwwadfixserverbase://"
        Public Const s_BWTWIZROOTDIRURN As String = "bwtwizrootdir://"

        ''' <summary>
        ''' Set only by SetMetadataURN: the connected system's identifier, or "DEFAULT" when there
        ''' is no connection. It names the per-system subfolder under the base directory.
        ''' </summary>
        Private Shared cBWSystemId As String

        ''' <summary>
        ''' This key prefix is used by WADMDLANGToURN. SetMetadataURN maps it to the resolved
        ''' language root.
        ''' </summary>
        Private Shared s_WADMDLANGURN As String = "bwwadmdlang://"
        Private Shared s_WADMDLANGMIMEURN As String = "bwwadmdlangmime://"

        Private Shared s_WADFIXTRANSFORM As String = "TRANSFORM\FIXTRANSFORM\"
        ''' <summary>
        ''' Concatenates to "TRANSFORM\VALIDATION\", the path relative to WADMDLANG that is used by
        ''' WADVALIDATION.
        ''' </summary>
        Private Shared s_WADVALIDATION As String = "TRANSFORM\" & "VALIDATION" & "\"

        ''' <summary>
        ''' Stored in application settings. Changing it moves every derived path, apart from
        ''' documents that are already cached, to the "V" folder of the new version.
        ''' </summary>
        Public Shared Property Version() As String
            Get
                Return PubSettings.AppSettings.MetaDataVersion
            End Get
            Set(ByVal Value As String)
                PubSettings.AppSettings.MetaDataVersion = Value
            End Set
        End Property

        ''' <summary>
        ''' Uses the connection's language while connected and falls back to "EN" otherwise.
        ''' </summary>
        Private Shared ReadOnly Property ISOlang() As String
            Get
                If Communication.CommunicationFactory.Connected Then
                    Return (Communication.CommunicationFactory.SAPConnection.BWLanguage)
                Else
                    Return ("EN")
                End If
            End Get
        End Property

        ' used to run customization
        Public Shared ReadOnly Property customizeLangPrefix() As String
            Get
                ' Returns exactly the language code that ISOlang gives.
                Dim s As String = ISOlang
                Return s
            End Get
        End Property


        Public Shared ReadOnly Property isDefaultSystem() As Boolean
            Get
                ' True only after SetMetadataURN ran without a connection. Before any call, the
                ' field is Nothing, which does not equal "DEFAULT".
                Return cBWSystemId = "DEFAULT"
            End Get
        End Property


        Private Shared Sub SetBExURNSafe(ByVal iKey As String, ByVal iPath As String)
            ' Locking the shared table keeps the remove-then-add pair atomic for callers that lock
            ' the same object.
            SyncLock BExFileServices.BExURNs
                ' Removing first lets a repeated registration replace the old path instead of
                ' failing on a duplicate key.
                If BExFileServices.BExURNs.ContainsKey(iKey) Then
                    BExFileServices.BExURNs.Remove(iKey)
                End If
                BExFileServices.BExURNs.Add(iKey, iPath)
                ' The recursive call ends after one level, because the replaced key no longer
                ' contains "/".
                If Not iKey.Replace("/"c, "\"c) = iKey Then
                    SetBExURNSafe(iKey.Replace("/"c, "\"c), iPath)
                End If

            End SyncLock
        End Sub

        Private Shared Sub SetBaseURNs()

            'Look for the RootDir in the Environment Paramters
            Dim ifnDir As String
            If Not Environment.GetEnvironmentVariable("BEXWAD_METADATADIR") = String.Empty Then
                ifnDir = System.Environment.GetEnvironmentVariable("BEXWAD_METADATADIR")
                If Not ifnDir.EndsWith("\") Or ifnDir.EndsWith("/") Then ifnDir = ifnDir & "\"
            End If

            If ifnDir = String.Empty OrElse Not Directory.Exists(ifnDir) Then
                If BExFileServices.ExtractFile(BExFileServices.GetEntryAssemblyFilename()).ToLower() = "bexwebapplicationdesigner.exe" Then
                    ifnDir = BExFileServices.GetEntryAssemblyDirectory() & "MD\"
                ElseIf Directory.Exists("C:\Program Files\SAP\WAD40\MD") Then
                    ifnDir = "C:\Program Files\SAP\WAD40\MD\"
                Else
                    Log.Push("Fallback to Default MD Dir?!")
                    ifnDir = "C:\temp\MD\"
                End If
            End If
            Log.Push("WAD Root Dir determined as: " & ifnDir)

            SetMetadataURN(ifnDir)

        End Sub


        ''' <summary>
        ''' Points the URN keys at the metadata directory. It takes the system identifier from the
        ''' connection, or "DEFAULT" without one.
        ''' </summary>
        Public Shared Sub SetMetadataURN(ByVal ifnDir As String)
            Log.Push("WAD Root Dir Forced Set to  " & ifnDir)

            ' Following is a hack for nw04s
            If Communication.CommunicationFactory.Connected Then
                cBWSystemId = Communication.CommunicationFactory.SAPConnection.BWSystem
            Else
                cBWSystemId = "DEFAULT"
            End If

            Log.Push("WAD Root Server dir determined as: " & ifnDir & cBWSystemId & "\")
            ' The server-base key is registered first. WADMDLANG starts with it, so the two lines
            ' below resolve through the new base.
            SetBExURNSafe(cWADFIXSERVERBASEURN, ifnDir & cBWSystemId & "\")
            SetBExURNSafe(s_WADMDLANGURN, BExFileServices.ResolveFilename(WADMDLANG))
            ' The MIME key is set the same way, taken from the resolved WADMDLANGMIME directory.
            SetBExURNSafe(s_WADMDLANGMIMEURN, BExFileServices.ResolveFilename(WADMDLANGMIME))

        End Sub


        Private Shared ReadOnly Property s_WADMDNEUTRAL() As String
            Get
                ' Produces "WADMD\V<version>\NN\", a language-neutral folder without the
                ' server-base prefix. For version "7" that is "WADMD\V7\NN\".
                Return "WADMD" & "\" & "V" & Version & "\" & "NN" & "\"
            End Get
        End Property

        Private Shared ReadOnly Property s_WADMDLANG() As String
            Get
                Dim mdlang As String = cWADFIXSERVERBASEURN & "WADMD" & "\" & "V" & Version & "\" & ISOlang & "\"
                Return mdlang
            End Get
        End Property

        Private Shared ReadOnly Property s_WADMD() As String
            Get
                Return "bwwadfixserverbase://WADMD\V" & Version & "\"
            End Get
        End Property

        Private Shared ReadOnly Property s_WADMDLANGMIME() As String
            Get
                Return (s_WADMDLANG & "MIME\")
            End Get
        End Property

        Private Shared ReadOnly Property s_WADMDUSERLANG() As String
            Get
                Return ("WADMD\V" & Version & "\" & ISOlang & "\")
            End Get
        End Property

        Private Shared ReadOnly Property s_WADMDUSER() As String
            Get
                Return ("WADMD\V" & Version & "\")
            End Get
        End Property

        Private Shared ReadOnly Property s_WADMDLANGMDITEM() As String
            Get
                Return ("bwwadfixserverbase://WADMD\V" & Version & "\" & ISOlang & "\MDITEM\")
            End Get
        End Property

        Public Shared Function WADMDLANGToURN(ByVal iString As String) As String
            ' Only prefixes the key; nothing is resolved here. The key must have been registered
            ' by SetMetadataURN for the URN to point anywhere.
            Return (s_WADMDLANGURN & iString)
        End Function

        Public Shared Function WADMDLANGMIMEToURN(ByVal iString As String) As String
            Return (s_WADMDLANGMIMEURN & iString)
        End Function

        ''' <summary>
        ''' Specifies the WADVALIDATION of the WADDirectories class
        ''' </summary>
        Public Shared ReadOnly Property WADVALIDATION() As String
            Get
                ' WADMDLANG ends with a backslash, so plain concatenation yields a well-formed
                ' folder path.
                Return WADMDLANG & s_WADVALIDATION
            End Get
        End Property


        ''' <summary>
        ''' Specifies the WADFIXTRANSFORM of the WADDirectories class
        ''' </summary>
        Public Shared ReadOnly Property WADFIXTRANSFORM() As String
            Get
                Return WADMDLANG & s_WADFIXTRANSFORM
            End Get
        End Property

        Public Shared ReadOnly Property WADMDLANGMIME_FN() As String
            Get
                ' Resolves the MIME folder to a file system path, using whatever the base key maps
                ' to at call time.
                Return BExFileServices.ResolveFilename(WADMDLANGMIME)
            End Get
        End Property


        ''' <summary>
        ''' Specifies the WADMDLANG of the WADDirectories class
        ''' </summary>
        Public Shared ReadOnly Property WADMDLANG() As String
            Get
                If Communication.CommunicationFactory.Connected Then
                    Return s_WADMD & Communication.CommunicationFactory.SAPConnection.BWLanguage.ToUpper() & "\"
                Else
                    Return s_WADMDLANG
                End If
            End Get
        End Property


        ''' <summary>
        ''' Specifies the WADMDUSERLANG of the WADDirectories class
        ''' </summary>
        Public Shared ReadOnly Property WADMDUSERLANG() As String
            Get
                ' Returns the same root as WADMDLANG, so the "USER" paths built on it differ only
                ' in their relative part.
                Return WADMDLANG
            End Get
        End Property


        ''' <summary>
        ''' Specifies the WADMDLANGMDITEM of the WADDirectories class
        ''' </summary>
        Public Shared ReadOnly Property WADMDLANGMDITEM() As String
            Get
                ' This is the MDITEM folder under the language root, used by DialogPath and
                ' PatternStyle.
                Return WADMDLANG & "MDITEM\"
            End Get
        End Property

        ''' <summary>
        ''' Specifies WADMDNEUTRAL of the WADDirectories class
        ''' </summary>
        Public Shared ReadOnly Property WADMDNEUTRAL() As String
            Get
                Return s_WADMDNEUTRAL
            End Get
        End Property

        ''' <summary>
        ''' Specifies WADMDLANGMIME of the WADDirectories class
        ''' </summary>
        Public Shared ReadOnly Property WADMDLANGMIME() As String
            Get
                ' Derived from WADMDLANG, so it follows the connection language in the same way.
                Return WADMDLANG & "MIME\"
            End Get
        End Property

    End Class

End Namespace
