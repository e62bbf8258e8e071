' Loads a metadata file through XmlSerializer into the shared MD structure, then indexes its items
' and parameters into hashtables so callers can look them up by name. The shared constructor calls
' Init(Nothing), so the first use of the class loads the file named by Resources.MDFile; Init can
' later point it at another file and reload. LoadMDFile holds sLockObject for the whole load and
' ends with BuildHashes, which replaces every table and clears the data-provider list that
' getAllDPs fills on demand. Item data entries are not indexed: GetItemDataIndexes and getItemData
' scan sMD.Itemdata in file order, matching on item name and data type. The nested classes map
' short XML attribute and element names onto fields.
Imports System.IO
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl


Namespace wadconst

    ''' <exclude /> 
    Public Class WADcMetadata

        '-----------------------------
        '--- ITEM CLASS handling
        '-----------------------------

        Public Class cITEMCLASS
            ''' <summary>
            ''' ITEM and DATA_PROVIDER hold the same codes as ItemClass.ITE and ItemClass.DP;
            ''' getAllDPs compares against the literal "DP" rather than either constant.
            ''' </summary>
            Public Const ITEM As String = "ITE"
            Public Const DATA_PROVIDER As String = "DP"
            Public Const COMMAND As String = "CMD"
            Public Const PARAMETERGROUP As String = "PGR"
        End Class

        '------ Item data 
        Public Class ItemDataType
            Public Const XMP As String = "XMP"
            Public Const XSD As String = "XSD"
            Public Const IPT As String = "IPT"
            Public Const ISN As String = "ISN"
            Public Const DEF As String = "DEF"
        End Class

        ''' <summary>
        ''' These are the codes stored in MItemEntry.ItemClass; the "DP" code is the one getAllDPs
        ''' filters on.
        ''' </summary>
        Public Class ItemClass
            Public Const DP As String = "DP"
            Public Const ITE As String = "ITE"
            Public Const CMD As String = "CMD"
            Public Const NTA As String = "NTA"
            Public Const IPA As String = "IPA"
            Public Const PAT As String = "PAT"
        End Class

#Region "Metadata"

        'Structure for serialization
        <Xml.Serialization.XmlRoot(Namespace:="http://xml.sap.com/2005/01/bi/wad/metadata/internal1", ElementName:="biwadmd")> _
        Public Structure MD
            ''' <summary>
            ''' The serializer leaves an array as Nothing when its wrapping element is missing from
            ''' the file, which is why BuildHashes and the item-data lookups test each array for
            ''' Nothing first.
            ''' </summary>
            <Xml.Serialization.XmlArray("params")> <Xml.Serialization.XmlArrayItem("pa")> Public ParamEntries() As ParamEntry
            <Xml.Serialization.XmlArray("mitems")> <Xml.Serialization.XmlArrayItem("it")> Public MItemEntries() As MItemEntry
            <Xml.Serialization.XmlArray("nonmitems")> <Xml.Serialization.XmlArrayItem("it")> Public NonMItemEntries() As MItemEntry
            ''' <summary>
            ''' Unlike the item and parameter lists, this array is never put into a hashtable; every
            ''' lookup walks it from the start.
            ''' </summary>
            <Xml.Serialization.XmlArray("mitemdata")> <Xml.Serialization.XmlArrayItem("id")> Public Itemdata() As MItemDataEntry
        End Structure

        'structures for serializing 
        <Serializable()> Public Class MItemEntry
            ''' <summary>
            ''' MItemName is the hashtable key, so it must be unique across mitems and nonmitems
            ''' together, since both lists feed sHshAllMItems.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(Attributename:="in")> Public MItemName As String
            <Xml.Serialization.XmlAttribute(Attributename:="ic")> Public ItemClass As String
            <Xml.Serialization.XmlAttribute(Attributename:="gr")> Public Groupname As String
            <Xml.Serialization.XmlAttribute(Attributename:="ca")> Public Caption As String
            <Xml.Serialization.XmlAttribute(Attributename:="de")> Public Description As String
            <Xml.Serialization.XmlAttribute(Attributename:="al")> Public ItemAlias As String
            <Xml.Serialization.XmlArray("ips")> <Xml.Serialization.XmlArrayItem("ip")> Public ItemParam() As ParamChildEntry
            <Xml.Serialization.XmlArray("ics")> <Xml.Serialization.XmlArrayItem("ic")> Public ItemChildren() As ItemChildEntry

            ''' <summary>
            ''' Builds a debug text with no separator before the counts; for example, name X, class
            ''' DP, group G, caption C and two params give "X:DPip:2" preceded by "/G/C", that is
            ''' "X:DP/G/Cip:2".
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim lStr As String = MItemName & ":" & ItemClass & "/" & Groupname & "/" & Caption
                If ItemParam IsNot Nothing Then
                    lStr = lStr & "ip:" & ItemParam.Length
                End If
                If ItemChildren IsNot Nothing Then
                    lStr = lStr & "ic:" & ItemChildren.Length
                End If
                Return lStr
            End Function
        End Class

        <Serializable()> Public Class ParamEntry
            <Xml.Serialization.XmlAttribute(Attributename:="pn")> Public ParamName As String
            <Xml.Serialization.XmlAttribute(Attributename:="pc")> Public ParamCat As String
            <Xml.Serialization.XmlAttribute(Attributename:="pt")> Public ParamType As String
            <Xml.Serialization.XmlAttribute(Attributename:="va")> Public Value As String
            <Xml.Serialization.XmlAttribute(Attributename:="rp")> Public RWIPurge As String
            <Xml.Serialization.XmlAttribute(Attributename:="gr")> Public Groupname As String
            <Xml.Serialization.XmlAttribute(Attributename:="f4")> Public F4Type As String
            <Xml.Serialization.XmlAttribute(Attributename:="od")> Public OD_Type As String
            <Xml.Serialization.XmlAttribute(Attributename:="ca")> Public Caption As String
            ''' <summary>
            ''' An attribute missing from the file leaves this at 0.
            ''' </summary>
            <Xml.Serialization.XmlAttribute(Attributename:="le")> Public CHR_MAX_LEN As Integer
            <Xml.Serialization.XmlAttribute(Attributename:="f1")> Public F1Help As String
            <Xml.Serialization.XmlAttribute(Attributename:="de")> Public Description As String
            <Xml.Serialization.XmlArray(elementname:="pvs")> <Xml.Serialization.XmlArrayItem(elementname:="pv")> Public ParamValues() As ParamValueEntry
            <Xml.Serialization.XmlArray(elementname:="pcs")> <Xml.Serialization.XmlArrayItem(elementname:="pc")> Public Children() As ParamChildEntry

        End Class

        <Serializable()> Public Class ItemChildEntry
            <Xml.Serialization.XmlAttribute(Attributename:="in")> Public MItemName As String
        End Class

        ''' <summary>
        ''' Mandatory is kept as the raw attribute text and is not parsed here.
        ''' </summary>
        <Serializable()> Public Class ParamChildEntry
            <Xml.Serialization.XmlAttribute(Attributename:="pn")> Public ParamName As String
            <Xml.Serialization.XmlAttribute(Attributename:="ca")> Public Caption As String
            <Xml.Serialization.XmlAttribute(Attributename:="de")> Public Description As String
            <Xml.Serialization.XmlAttribute(Attributename:="mn")> Public Mandatory As String
        End Class

        <Serializable()> Public Class ParamValueEntry
            <Xml.Serialization.XmlAttribute(Attributename:="vk")> Public ValueKey As String
            <Xml.Serialization.XmlAttribute(Attributename:="ca")> Public Caption As String
            <Xml.Serialization.XmlAttribute(Attributename:="de")> Public Description As String
        End Class

        ''' <summary>
        ''' Several entries may share a name and data type; EntryNumber tells them apart and is what
        ''' GetItemDataIndexes collects and getItemData selects by.
        ''' </summary>
        <Serializable()> Public Class MItemDataEntry
            <Xml.Serialization.XmlAttribute(Attributename:="in")> Public MItemName As String
            <Xml.Serialization.XmlAttribute(Attributename:="dt")> Public DataType As String
            <Xml.Serialization.XmlAttribute(Attributename:="en")> Public EntryNumber As Integer
            <Xml.Serialization.XmlAttribute(Attributename:="da")> Public Data As String
            <Xml.Serialization.XmlAttribute(Attributename:="dx")> Public Description As String

            ''' <summary>
            ''' For name Q, data type XSD and entry 3 this gives "Q:XSD/3".
            ''' </summary>
            Public Overrides Function ToString() As String
                Return MItemName & ":" & DataType & "/" & EntryNumber
            End Function
        End Class

        '########## members 

        Private Shared mCacheFileName As String = "out.xml"
        ''' <summary>
        ''' Created once for the MD type and reused by every LoadMDFile call.
        ''' </summary>
        Private Shared mXml As New Xml.Serialization.XmlSerializer(GetType(MD))
        Private Shared mXmlData As MD
        Private Shared sDPArr As IList
        Private mDefaultTree As Xml.XmlElement
        Private mDefaultTreeUnavailable As Boolean = False

        ''' <summary>
        ''' Set by Init; when Nothing or empty, LoadMDFile falls back to the file resolved from
        ''' Resources.MDFile.
        ''' </summary>
        Friend Shared sMDFileName As String
        ''' <summary>
        ''' Replaced only by a successful deserialization; when the file is missing or fails to
        ''' parse, the previous content stays and the tables are rebuilt from it.
        ''' </summary>
        Public Shared sMD As MD
        ''' <summary>
        ''' The four tables are swapped for new instances by BuildHashes rather than cleared, so a
        ''' reference taken earlier keeps showing the old data.
        ''' </summary>
        Private Shared sHshMItems As Hashtable 'of MItemEntry/0
        Private Shared sLockObject As New Object
        Private Shared sHshNonMItems As Hashtable 'of MItemEntry/0
        ''' <summary>
        ''' Union of the mitems and nonmitems tables, keyed by item name.
        ''' </summary>
        Private Shared sHshAllMItems As Hashtable 'of MItemEntry/0
        Private Shared sHshParameters As Hashtable 'of Paramentries/0

        '########## iop "methods"

        ''' <exclude />
        Public Shared ReadOnly Property hshMItems() As Hashtable
            Get
                ' The assertion only reports a missing table; the property still returns Nothing,
                ' and the has and get methods that use it would then fail on the call.
                Log.Debug.Assert(sHshMItems IsNot Nothing, "No information provided", "")
                Return sHshMItems
            End Get
        End Property

        ''' <exclude />
        Public Shared ReadOnly Property hshNonMItems() As Hashtable
            Get
                Log.Debug.Assert(sHshNonMItems IsNot Nothing, "No information provided", "")
                Return sHshNonMItems
            End Get
        End Property

        ''' <exclude />
        Public Shared ReadOnly Property hshAllMItems() As Hashtable
            Get
                Log.Debug.Assert(sHshAllMItems IsNot Nothing, "No information provided", "")
                ' The lock only makes reading the reference wait while a reload is running; the
                ' caller then uses the returned table outside the lock.
                SyncLock sLockObject
                    Return sHshAllMItems
                End SyncLock
            End Get
        End Property


        Public Shared ReadOnly Property hshParameters() As Hashtable
            Get
                SyncLock sLockObject
                    Return sHshParameters
                End SyncLock
            End Get
        End Property

        Public Shared Function hasMItem(iMItemName As String) As Boolean
            ' Hashtable.ContainsKey throws ArgumentNullException for a Nothing name.
            Return hshMItems.ContainsKey(iMItemName)
        End Function

        Public Shared Function hasAllMItem(iMItemName As String) As Boolean
            Return hshAllMItems.ContainsKey(iMItemName)
        End Function

        Public Shared Function hasNonMItem(iMItemName As String) As Boolean
            Return hshNonMItems.ContainsKey(iMItemName)
        End Function

        Public Shared Function hasParameters(iParameter As String) As Boolean
            Return hshParameters.ContainsKey(iParameter)
        End Function

        ' Returns Nothing if not found, else requested MItemEntry
        Public Shared Function getMItem(iMItemName As String) As MItemEntry
            ' Hashtable.Item returns Nothing for an unknown key, which gives the Nothing result
            ' named above; the Object value is converted to MItemEntry implicitly.
            Return hshMItems.Item(iMItemName)
        End Function

        Public Shared Function getNonMItem(iMItemName As String) As MItemEntry
            Return hshNonMItems.Item(iMItemName)
        End Function

        Public Shared Function getAllMItem(iMItemName As String) As MItemEntry
            Return hshAllMItems.Item(iMItemName)
        End Function

        ''' <summary>
        ''' Built on the first call and kept in sDPArr; LoadMDFile and Init clear it, so the next
        ''' call builds it again from the newly loaded metadata.
        ''' </summary>
        Public Shared Function getAllDPs() As IList
            If sDPArr IsNot Nothing Then
                Return sDPArr
            End If
            Dim lDPArr As New ArrayList(3)
            ' Two passes put QUERY_VIEW_DATA_PROVIDER first and then the other DP items in
            ' hashtable order, which is not defined; for DP items QUERY_VIEW_DATA_PROVIDER, A and
            ' B the list starts with QUERY_VIEW_DATA_PROVIDER, followed by A and B in either
            ' order.
            For Each l As MItemEntry In sHshAllMItems.Values
                If l.ItemClass = "DP" AndAlso l.MItemName = "QUERY_VIEW_DATA_PROVIDER" Then
                    lDPArr.Add(l)
                End If
            Next
            If lDPArr.Count = 0 Then
                ' Only reported; the list is still built and cached without it.
                Log.Debug.Fail("STANDARD_DATA_PROVIDER not presentQUERY_VIEW_DATA_PROVIDER", "")
            End If
            For Each l As MItemEntry In sHshAllMItems.Values
                If l.ItemClass = "DP" AndAlso l.MItemName <> "QUERY_VIEW_DATA_PROVIDER" Then
                    lDPArr.Add(l)
                End If
            Next l
            ' The list is read from sHshAllMItems directly, without taking sLockObject.
            sDPArr = lDPArr
            Return sDPArr
        End Function

        Public Shared Function getParameter(iParamName As String) As ParamEntry
            Return hshParameters.Item(iParamName)
        End Function

        ' Get list of possible indexes to retrieve via getItemData, if nothing found returns nothing
        Public Shared Function GetItemDataIndexes(iTypeName As String, iDataType As String) As Integer()
            ' Collects matching EntryNumbers in file order; with entries (Q,XSD,1), (Q,XMP,2),
            ' (Q,XSD,3) and arguments Q and XSD the result is {1, 3}.
            Dim al As New ArrayList
            If sMD.Itemdata Is Nothing Then
                Return Nothing
            End If
            For Each lEntry As MItemDataEntry In sMD.Itemdata
                If (lEntry.MItemName = iTypeName AndAlso lEntry.DataType = iDataType) Then
                    al.Add(lEntry.EntryNumber)
                End If
            Next
            ' No match yields Nothing, not an empty array, so callers must test for Nothing.
            If (al.Count <= 0) Then
                Return Nothing
            End If

            'convert the arraylist to integer array
            Dim alArray() As Object = al.ToArray()
            Dim returnArray(alArray.Length - 1) As Integer
            Dim i As Integer = 0
            For Each item As Object In alArray
                returnArray.SetValue(CType(item, Integer), i)
                i = i + 1
            Next
            Return returnArray
        End Function

        'when successful, the entry found is returned immediately, else nothing at all
        Public Shared Function getItemData(iTypeNAme As String, iDataType As String, Optional iEntryNo As Integer = -1) As MItemDataEntry
            If sMD.Itemdata Is Nothing Then
                Return Nothing
            End If
            For Each lEntry As MItemDataEntry In sMD.Itemdata
                If (lEntry.MItemName = iTypeNAme AndAlso lEntry.DataType = iDataType) Then
                    If iEntryNo < 0 Then ' no specific EntryNumber wanted
                        Return lEntry
                    ElseIf iEntryNo = lEntry.EntryNumber Then
                        Return lEntry
                    End If
                End If
            Next
            ' not found 
            Return Nothing
        End Function

        ' conveniance function as items are often just strings
        Public Shared Function getItemDataString(iTypeNAme As String, iDataType As String, Optional iEntryNo As Integer = -1) As String
            Dim lEntry As MItemDataEntry = getItemData(iTypeNAme, iDataType, iEntryNo)
            ' Nothing comes back both when no entry matches and when the entry's Data is Nothing,
            ' so callers cannot tell the two apart.
            If lEntry Is Nothing Then
                Return Nothing
            End If
            Return lEntry.Data
        End Function

        '########## private iop methods
        Private Shared Sub BuildHashes()
            sHshMItems = New Hashtable
            sHshAllMItems = New Hashtable
            sHshNonMItems = New Hashtable
            sHshParameters = New Hashtable
            ' Clearing the cached list makes the next getAllDPs call rebuild it from the new
            ' tables.
            sDPArr = Nothing
            ' The tables are filled from whichever of mitems, nonmitems and params the file holds;
            ' a list that is absent leaves its tables empty but not Nothing.
            If sMD.MItemEntries IsNot Nothing Then
                For Each l As MItemEntry In sMD.MItemEntries
                    ' Hashtable.Add throws ArgumentException on a duplicate name; the exception
                    ' leaves the partly filled new tables in place and propagates out of
                    ' LoadMDFile.
                    sHshMItems.Add(l.MItemName, l)
                    sHshAllMItems.Add(l.MItemName, l)
                Next l
            End If
            If sMD.NonMItemEntries IsNot Nothing Then
                For Each l As MItemEntry In sMD.NonMItemEntries
                    sHshNonMItems.Add(l.MItemName, l)
                    sHshAllMItems.Add(l.MItemName, l)
                Next l
            End If
            If sMD.ParamEntries IsNot Nothing Then
                For Each l As ParamEntry In sMD.ParamEntries
                    sHshParameters.Add(l.ParamName, l)
                Next
            End If
        End Sub

        Friend Shared Function LoadMDFile() As MD
            SyncLock sLockObject
                ' Copied inside the lock, so a concurrent Init changing sMDFileName cannot switch
                ' files halfway through.
                Dim lFilename As String = sMDFileName
                If (lFilename Is Nothing OrElse lFilename = String.Empty) Then
                    lFilename = BExFileServices.ResolveFilename(Resources.MDFile)
                End If
                ' A missing file is not treated as an error: the tables are rebuilt from whatever
                ' sMD already holds, which at the first load is a default MD with every array
                ' Nothing, so all tables are empty.
                If File.Exists(lFilename) = False Then
                    'nothing we can do
                    Log.Push("Did not find (not an error during metadata refresh) " & lFilename)
                    BuildHashes()
                    Return sMD
                End If
                Try
                    Dim lReader As New Xml.XmlTextReader(lFilename)
                    ' Deserialization errors are logged and swallowed, so the load carries on with
                    ' the previous sMD and still reaches BuildHashes.
                    Try
                        If lReader IsNot Nothing Then
                            sMD = mXml.Deserialize(lReader)
                        End If
                    Catch ex As Exception
                        Log.Debug.Exception(" Reading WADcMetadata Failed : " & lFilename, ex)
                    End Try
                    ' Reached also after a failed deserialization, since the inner handler does
                    ' not rethrow.
                    If lReader IsNot Nothing Then
                        lReader.Close()
                    End If
                Catch ex As Exception
                    Log.Debug.Exception(" Reading WADcMetadata Failed", ex)
                    Throw ex
                End Try
                BuildHashes()
                Return sMD
            End SyncLock
        End Function

        ''' <summary>
        ''' Passing Nothing or an empty string reloads from the default resolved file.
        ''' </summary>
        Public Shared Sub Init(iFilename As String)
            sMDFileName = iFilename
            LoadMDFile()
        End Sub

        ''' <summary>
        ''' Runs before the first member access, so the tables exist before any getter is used; an
        ''' exception thrown here comes to callers wrapped in a TypeInitializationException.
        ''' </summary>
        Shared Sub New()
            Init(Nothing)
        End Sub

#End Region

    End Class

End Namespace


Namespace wadconst
    ''' <summary>
    ''' Both constants are 0, so a key code compared against either one gives the same result.
    ''' </summary>
    Public Class unresolvedMigrationConsts
        Public Const vbKeyBack As Integer = 0
        Public Const vbKeyDelete As Integer = 0
    End Class
End Namespace
