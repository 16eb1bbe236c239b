' Turns a device program file, or an OPC DA or OPC UA server browse, into tag definitions and
' hands them to the tag database. The first path runs SecureImportABTags, which checks three
' permissions and then calls LocalImportABTags. LocalImportABTags resets the shared TagInfo and
' TypeInfo fields, fills them through a reader chosen by RsLogixType, and sends CSV rows to
' OASTags.SecureCSVImport. The second path, localOneClickAutomation, reads its settings from a
' message object or a positional object array, browses the server, and builds parallel per-tag
' column arrays. It queues them on OASTags.m_AddTagsAndParametersQueue and polls
' OASTags.m_AddTagsAndParametersResultsHashtable for the reply under its own GUID. Replies are
' usually a status of "Success" or "Error" followed by a message.
Option Explicit On
Option Strict On

Imports System.Xml.Serialization
Imports System.IO
Imports System.Threading

''' <summary>
''' Every member is Shared, so the only state the class keeps is the two Shared fields that
''' LocalImportABTags resets on each call.
''' </summary>
Friend Class OASOneClick

    ''' <summary>
    ''' The values take the default numbering, Logix500 = 0 and Logix5000 = 1, and are compared
    ''' against the plain Integer RsLogixType that callers pass in.
    ''' </summary>
    Private Enum LogixType
        Logix500
        Logix5000
    End Enum

    ''' <summary>
    ''' Holds the tags collected from one file read. LocalImportABTags replaces it with a new list
    ''' before each read and then turns its items, in list order, into the CSV rows that are sent
    ''' for import.
    ''' </summary>
    Private Shared TagInfo As SortableBindingList(Of ClassAbClassicTag)
    ''' <summary>
    ''' Holds the data-type definitions that must be loaded through Deserialize before a Logix5000
    ''' file is read; LocalImportABTags replaces it on each call.
    ''' </summary>
    Private Shared TypeInfo As ClassLogixTagDataTypes
    ''' <summary>
    ''' Walks the whole of TagInfo and compares only Address, so two tags with different names but
    ''' the same address count as the same tag. It returns True at the first match and False when
    ''' the list is empty; each call costs time in proportion to the list length.
    ''' </summary>
    Private Shared Function TagExists(ByVal ABTag As ClassAbClassicTag) As Boolean
        For Each Tg As ClassAbClassicTag In TagInfo
            If ABTag.Address = Tg.Address Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Runs the AddTagGroup, AddTag and SetTagParameter checks in that order, and the first one
    ''' that fails returns an "Error" array that names that permission and adds statusStr. The tag
    ''' work starts only after all three checks pass, so a caller who lacks any one of them changes
    ''' nothing.
    ''' </summary>
    Friend Shared Function SecureImportABTags(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal FilePath As String, ByVal TagGroup As String, ByVal PollRate As Double, ByVal RsLogixType As Integer, ByVal Driverinterface As String) As String()
        ' Declaring the upper bound as 1 gives two elements: index 0 holds the status and index 1
        ' holds the message.
        Dim ReturnArray(1) As String
        Try

            Dim statusStr As String

            'Need to make sure the calling user has machine config security to add tags and tag groups.
            statusStr = ""

            ' statusStr is cleared once before the first check and then passed to all three calls,
            ' so each error message shows whatever the failing check left in it.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTagGroup", statusStr, False) Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Invalid Security Access for Adding Tag Groups" & vbCrLf & vbCrLf & statusStr
                Return ReturnArray
            End If


            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTag", statusStr, False) Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Invalid Security Access for Adding Tags" & vbCrLf & vbCrLf & statusStr
                Return ReturnArray
            End If


            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetTagParameter", statusStr, False) Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Invalid Security Access for Setting Tag Parameters" & vbCrLf & vbCrLf & statusStr
                Return ReturnArray
            End If

            Dim RetVal As String()
            ' The result of LocalImportABTags is passed through unchanged; the code here only adds
            ' logging on success.
            RetVal = LocalImportABTags(SecUserName, SecPasswordEncrypted, FilePath, TagGroup, PollRate, RsLogixType, Driverinterface)

            ' The transaction log and the OPCUATracking log are each written only when their own
            ' flag is on and the import reported "Success". Both Nothing checks use AndAlso, so a
            ' Nothing result never has its index read.
            If OASLogs.m_LogTransactionsConfig AndAlso RetVal IsNot Nothing AndAlso RetVal(0) = "Success" Then
                OASLogs.LogTransaction("Tags added by User " & SecUserName & " with One Click AB: " & RetVal(1))
            End If
            If OASLogs.OPCUATracking AndAlso RetVal IsNot Nothing AndAlso RetVal(0) = "Success" Then
                OASLogs.LogCustomString("OPCUATracking", "Tags added by User " & SecUserName & " with One Click AB: " & RetVal(1))
            End If
            Return RetVal

        Catch ex As Exception
            ' An exception from the checks or from the import becomes a generic "Error" result,
            ' and the exception text goes only to the error log, and only when error logging is
            ' on.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureImportABTags: Main Exception: " & ex.Message)
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error performing AB Tags Import"
            Return ReturnArray
        End Try

    End Function
    'LocalImportABTags will import one AB data file into the OAS Tag database.
    Private Shared Function LocalImportABTags(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal FilePath As String, ByVal TagGroup As String, ByVal PollRate As Double, ByVal RsLogixType As Integer, ByVal Driverinterface As String) As String()
        Dim RetVal As String = ""
        Dim ReturnArray(1) As String

        ' Both Shared fields are replaced here, so any tags left over from an earlier call are
        ' dropped before the reader runs.
        TagInfo = New SortableBindingList(Of ClassAbClassicTag)
        TypeInfo = New ClassLogixTagDataTypes
        ' Only the value 1 takes the Logix5000 path, which needs TypeInfo loaded first; 0 and
        ' every other integer use the classic reader.
        If RsLogixType = LogixType.Logix5000 Then
            If Not TypeInfo.Deserialize Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "File abdt1.xml not found in OAS Program Group"
                Return ReturnArray
            End If
            ' The reader's return text is treated as "Success" or as an error message and is
            ' checked right after the If block.
            RetVal = ReadLogixFile(FilePath, Driverinterface, PollRate)
        Else
            RetVal = ReadCalssicFile(FilePath, Driverinterface, PollRate)
        End If

        ' Any text other than exactly "Success" becomes the error message as it stands.
        If RetVal <> "Success" Then
            ReturnArray(0) = "Error"
            ReturnArray(1) = RetVal
        Else

            ' The driver interface is checked only after a successful read, so a read error is
            ' reported ahead of a missing interface.
            If Driverinterface = "" Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Missing Interface Driver"
                Return ReturnArray
            End If

            Dim rv1 As String = ""
            'The only thing logged by the following function is the secure access parameters if it
            'fails the security check.
            Dim s1(TagInfo.Count) As String
            ' The trailing "Last Column" field appears in both the header and every data row, so
            ' each row has the same nine fields.
            s1(0) = "Tag,Value - Data Type,Value - Source,Value - Driver Interface,Value - Driver Interface Polling Rate,Value - AB Address,Value - Desc,Value - AB Logix Data Type,Last Column"
            Dim AbSrc As String
            ' The Source column is "ABClassic" only for RsLogixType 0; every other value writes
            ' "ABLogix".
            If RsLogixType = LogixType.Logix500 Then
                AbSrc = "ABClassic"
            Else
                AbSrc = "ABLogix"
            End If
            ' TC runs from 1 so that row 0 stays the header, and TC - 1 turns it back into the
            ' zero-based TagInfo index.
            For TC As Integer = 1 To TagInfo.Count
                Dim TagTmp As New ClassAbClassicTag
                TagTmp = TagInfo.Item(TC - 1)

                ' Every tag receives the same driver interface and poll rate from the parameters,
                ' whatever the reader set on it.
                TagTmp.DriverInterface = Driverinterface
                TagTmp.PollRate = PollRate
                ' The fields must stay in the same order as the header columns in row 0. The
                ' description is quoted, inner quotes doubled, so a comma in it stays in its cell.
                s1(TC) = TagGroup + "." + TagTmp.TagName + "," + TagTmp.OPCDataType + "," + AbSrc + "," + TagTmp.DriverInterface + "," + CStr(TagTmp.PollRate) + "," + TagTmp.Address + ",""" + Replace(TagTmp.Description, """", """""") + """," + TagTmp.AbLogixDataType + ",Last Column"
            Next
            ' The whole block, header included, goes in a single call, and only the status and
            ' message of its two-element result are read.
            Dim r1() As String = OASTags.SecureCSVImport(SecUserName, SecPasswordEncrypted, s1)
            If r1(0) <> "Success" Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = r1(1)
            Else
                ReturnArray(0) = "Success"
                ReturnArray(1) = ""
            End If
        End If
        Return ReturnArray
    End Function
    ''' <summary>
    ''' LocalImportABTags calls this for every RsLogixType other than 1 and treats any return other
    ''' than "Success" as the error text.
    ''' </summary>
    Private Shared Function ReadCalssicFile(FilePath As String, DriverInterface As String, PollRate As Double) As String
    End Function
    ''' <summary>
    ''' LocalImportABTags calls this only for RsLogixType 1, after TypeInfo.Deserialize has
    ''' succeeded.
    ''' </summary>
    Private Shared Function ReadLogixFile(FilePath As String, DriverInterface As String, PollRate As Double) As String
    End Function
    ''' <summary>
    ''' Maps a Logix atomic type name to a type-name string by exact match. Several names share a
    ''' target: DWORD and INT both give "Integer", and DINT also gives "Integer". Any name not
    ''' listed, including an empty string, gives "UnKnown".
    ''' </summary>
    Private Shared Function GetOPCSystemsDataType(ByVal LogixDataType As String) As String
        Select Case LogixDataType
            Case "BOOL"
                Return "Boolean"
            Case "SINT"
                Return "Short"
            Case "DINT"
                Return "Integer"
            Case "REAL"
                Return "Single"
            Case "STRING"
                Return "String"
            Case "LINT"
                Return "Long"
            Case "USINT"
                Return "UShort"
            Case "UDINT"
                Return "UInteger"
            Case "ULINT"
                Return "ULong"
            Case "LREAL"
                Return "Double"
            Case "DWORD"
                Return "Integer"
            Case "INT"
                Return "Integer"
            Case "UINT"
                Return "UInteger"
            Case Else
                Return "UnKnown"
        End Select

    End Function

    ''' <summary>
    ''' Adds a batch of tags in one step, for an OPC DA or an OPC UA server. It reads the settings,
    ''' browses the server for items, builds one array per column with one entry per tag, and sends
    ''' everything to the tag-adding queue. It then waits for the reply. The reply is returned with
    ''' any property-read warning added, and an empty array is returned if an exception occurred.
    ''' </summary>
    Friend Shared Function localOneClickAutomation(ByVal localArrayOfValues() As Object, ByVal locOne_Click_Automation As BrilaRel.One_Click_Automation, ByVal UseProtobuf As Boolean, ByVal UseAB As Boolean, ByVal A As String, ByVal B As String) As String()
        Try

            'Setup of the AB Log In.
            Dim ABDStr As String, ABBStr As String, AutomationType As String, GroupToAddTo As String
            ' With UseProtobuf set, every setting comes from the message object; otherwise the
            ' settings come by position from localArrayOfValues.
            If UseProtobuf Then
                Dim VersionNumber As Integer = locOne_Click_Automation.Version
                ABDStr = ""
                ABBStr = ""
                ' UseAB passes A and B on as the credential pair exactly as given, with no further
                ' processing.
                If UseAB Then
                    ABDStr = A
                    ABBStr = B
                Else
                    ABDStr = locOne_Click_Automation.UserName
                    ABBStr = locOne_Click_Automation.EncryptedPassword
                    ' An empty user name with a non-empty encrypted password resolves the whole
                    ' pair from the password through GetAB. Any other combination derives the
                    ' second value from both fields through ComputeABAsString.
                    If ABDStr = "" AndAlso ABBStr <> "" Then
                        Dim SHolder As ABHashed = OASSecurity.Securities.GetAB(ABBStr)
                        ABDStr = SHolder.A
                        ABBStr = SHolder.B
                    Else
                        ABBStr = BrilaRel.ABFunctions.ComputeABAsString(ABDStr, ABBStr)
                    End If
                End If

                AutomationType = locOne_Click_Automation.AutomationType
                GroupToAddTo = locOne_Click_Automation.GroupToAddTo
            Else
                ' Array layout: 0 is the version, 1 the user, 2 the password, 3 the automation
                ' type and 4 the target group. The OPC settings are at 5 to 21, and OPC UA reuses
                ' 8 to 21 and adds 22 to 31. A value of the wrong type makes CType throw, and the
                ' outer Catch turns that into an empty result.
                Dim VersionNumber As Integer = CType(localArrayOfValues(0), Integer)
                ABDStr = CType(localArrayOfValues(1), String)
                ABBStr = CType(localArrayOfValues(2), String)
                ' The array path always runs ComputeABAsString; the GetAB branch used by the
                ' message path does not exist here.
                ABBStr = BrilaRel.ABFunctions.ComputeABAsString(ABDStr, ABBStr)
                AutomationType = CType(localArrayOfValues(3), String)
                GroupToAddTo = CType(localArrayOfValues(4), String)
            End If

            'Make the lists of the needed parameters.
            Dim NameList As New List(Of String), OPCItemList As New List(Of String), DataTypeList As New List(Of Integer), SourceList As New List(Of String), UpdateRateList As New List(Of Double), DescriptionList As New List(Of String), UnitsList As New List(Of String)
            Dim TrendPointList As New List(Of Boolean), HighRangeList As New List(Of Double), LowRangeList As New List(Of Double), ReadOnlyList As New List(Of Boolean), GainList As New List(Of Double), OffsetList As New List(Of Double)
            Dim DriverInterface As String = ""

            Dim OPCUSecNameList As New List(Of String), ConfigureList As New List(Of String), OPCUADataTypeList As New List(Of String), ArrayLengthList As New List(Of String)
            ' One GUID per call identifies this request to the browse call, and with the suffix
            ' "Properties" it also identifies the property request.
            Dim G As Guid = Guid.NewGuid
            Dim GuidStr As String = G.ToString
            ' Holds one property-read warning. It does not stop the tags from being added; it is
            ' appended to the final reply instead.
            Dim ErrorMessage As String = ""

            ' Only "OPC" and "OPC UA" are handled. Any other type leaves every list empty and the
            ' header at three columns, so the request that is queued carries zero tags.
            Select Case AutomationType
                Case "OPC"
                    Dim TrendPoint As Boolean, Units As String, ReadOnlyvalue As Boolean, Gain As Double, Offset As Double, HighRange As Double, LowRange As Double
                    Dim ServerName As String, NodeName As String, HighLevelPath As String, dtype As String, GetDatatype As Boolean, UpdateRate As Double
                    Dim GetUpdateRate As Boolean, Desc As String, GetDesc As Boolean, GetUnits As Boolean

                    ' These fields are the configured defaults; each one is used for every tag
                    ' unless the matching Get flag asks the server for a value per tag.
                    If UseProtobuf Then
                        NodeName = locOne_Click_Automation.NodeName
                        ServerName = locOne_Click_Automation.ServeName
                        HighLevelPath = locOne_Click_Automation.ReferencePath
                        dtype = locOne_Click_Automation.DataType
                        GetDatatype = locOne_Click_Automation.GetDataType
                        UpdateRate = locOne_Click_Automation.UpdateRate
                        GetUpdateRate = locOne_Click_Automation.GetUpdateRate
                        Desc = locOne_Click_Automation.Description
                        GetDesc = locOne_Click_Automation.GetDescription
                        Units = locOne_Click_Automation.Units
                        GetUnits = locOne_Click_Automation.GetUnits
                        TrendPoint = locOne_Click_Automation.TrendPoint
                        HighRange = locOne_Click_Automation.HighRange
                        LowRange = locOne_Click_Automation.LowRange
                        ReadOnlyvalue = locOne_Click_Automation.IsReadOnly
                        Gain = locOne_Click_Automation.Gain
                        Offset = locOne_Click_Automation.Offset
                    Else
                        NodeName = CType(localArrayOfValues(5), String)
                        ServerName = CType(localArrayOfValues(6), String)
                        HighLevelPath = CType(localArrayOfValues(7), String)
                        dtype = CType(localArrayOfValues(8), String)
                        GetDatatype = CType(localArrayOfValues(9), Boolean)
                        UpdateRate = CType(localArrayOfValues(10), Double)
                        GetUpdateRate = CType(localArrayOfValues(11), Boolean)
                        Desc = CType(localArrayOfValues(12), String)
                        GetDesc = CType(localArrayOfValues(13), Boolean)
                        Units = CType(localArrayOfValues(14), String)
                        GetUnits = CType(localArrayOfValues(15), Boolean)
                        TrendPoint = CType(localArrayOfValues(16), Boolean)
                        HighRange = CType(localArrayOfValues(17), Double)
                        LowRange = CType(localArrayOfValues(18), Double)
                        ReadOnlyvalue = CType(localArrayOfValues(19), Boolean)
                        Gain = CType(localArrayOfValues(20), Double)
                        Offset = CType(localArrayOfValues(21), Double)
                    End If


                    ' The server is asked for properties only if at least one of the four Get
                    ' flags is set.
                    Dim GetAnything As Boolean = GetDatatype Or GetUpdateRate Or GetDesc Or GetUnits
                    ' Element 0 of the result is the status and the entries follow it. A Nothing
                    ' result adds no tags, and the code below still queues an add request with
                    ' zero tags.
                    Dim ItemInfo() As String = OASOPCDA.localGetBrowseOPCItems3(NodeName, GuidStr, ServerName, HighLevelPath, True)
                    If ItemInfo Is Nothing Then
                        'do nothing
                    Else
                        If ItemInfo(0) = "Success" Then
                            Dim UseTheHost As Boolean = False


                            ' The entry is read as the server name plus one separator character.
                            ' For example, ServerName "Srv" gives HostLength 4, so
                            ' "Srv.Tank.Level" becomes the tag name "Tank.Level".
                            Dim HostLength As Integer = ServerName.Length + 1
                            'First put all the items into the array that user wants added
                            For I As Integer = 1 To ItemInfo.GetLength(0) - 1
                                ' UseTheHost starts False and flips after each entry, so only
                                ' every second entry is used, starting with ItemInfo(2). For
                                ' example, {"Success", a, b, c, d} yields b and d. An entry
                                ' shorter than HostLength makes Remove throw, which ends in an
                                ' empty result.
                                If UseTheHost Then
                                    'tag name
                                    NameList.Add(ItemInfo(I).Remove(0, HostLength))
                                    'OPCItem
                                    OPCItemList.Add(ItemInfo(I))
                                End If
                                UseTheHost = Not UseTheHost
                            Next

                            'Now get the data types for that server
                            'Depending on which items are selected, the properties may get called in a batch off more than one item.

                            'DA Data Types
                            '0	'DOUBLE FLOAT
                            '11	'SINGLE FLOATING
                            '13	'SIGNED BYTE
                            '14	'UNSIGNED BYTE
                            '15	'SHORT INTEGER
                            '16	'UNSIGNED SHORT INTEGER
                            '1	'INTEGER
                            '12	'UNSIGNED INTEGER
                            '17	'LONG INTEGER
                            '18	'UNSIGNED LONG INTEGER
                            '2	'BOOLEAN
                            '3	'String
                            '4	'Array of Double
                            '5	'Array of Integer
                            '6	'Array of String
                            '7	'Array of Single
                            '8	'Array of Byte
                            '9	'Array of Bool
                            '10	'Object Type


                            Dim Dtypeint As Integer

                            ' Converts the configured type name into the numeric code from the
                            ' table above; the match is on the exact text.
                            Select Case dtype
                                Case "Double Float"
                                    Dtypeint = 0
                                Case "Single Float"
                                    Dtypeint = 11
                                Case "Signed Byte"
                                    Dtypeint = 13
                                Case "Unsigned Byte"
                                    Dtypeint = 14
                                Case "Short Integer"
                                    Dtypeint = 15
                                Case "Unsigned Short Integer"
                                    Dtypeint = 16
                                Case "Integer"
                                    Dtypeint = 1
                                Case "Unsigned Integer"
                                    Dtypeint = 12
                                Case "Long Integer"
                                    Dtypeint = 17
                                Case "Unsigned Long Integer"
                                    Dtypeint = 18
                                Case "Boolean"
                                    Dtypeint = 2
                                Case "String"
                                    Dtypeint = 3
                                Case "Array Double"
                                    Dtypeint = 4
                                Case "Array Integer"
                                    Dtypeint = 5
                                Case "Array String"
                                    Dtypeint = 6
                                Case "Array Single"
                                    Dtypeint = 7
                                Case "Array Byte"
                                    Dtypeint = 8
                                Case "Array Bool"
                                    Dtypeint = 9
                                Case "Object Type"
                                    Dtypeint = 10
                            End Select


                            ' With any Get flag set, the values come from the server item by item.
                            ' Otherwise the else branch gives every tag the configured values.
                            If GetAnything Then

                                ' Index order: 0 is data type, 1 update rate, 2 description, 3
                                ' units, and 4 and 5 are the ranges. Each If/Else below simply
                                ' copies the matching Get flag.
                                Dim PropID(5) As Boolean
                                If GetDatatype Then
                                    PropID(0) = True
                                Else
                                    PropID(0) = False
                                End If
                                If GetUpdateRate Then
                                    PropID(1) = True
                                Else
                                    PropID(1) = False
                                End If
                                If GetDesc Then
                                    PropID(2) = True
                                Else
                                    PropID(2) = False
                                End If
                                If GetUnits Then
                                    PropID(3) = True
                                Else
                                    PropID(3) = False
                                End If
                                'High and Low range data types need to be from the config spreadsheet
                                PropID(4) = False
                                PropID(5) = False

                                ' The reply is read as: (0) a status string, (1) an overall
                                ' success flag, and (2) an array with one entry per name, in
                                ' NameList order.
                                Dim RetVals() As Object = OASOPCDA.SecureGetPropertiesForOPCItems(ABDStr, ABBStr, NodeName, GuidStr + "Properties", ServerName, NameList.ToArray, PropID)
                                If RetVals Is Nothing Then
                                    Return New String() {"Error", "No tags have been added, Error Obtaining Properties for items"}
                                Else
                                    If CStr(RetVals(0)) = "Success" Then
                                        ' If the overall flag is False, nothing is added and the
                                        ' reply is returned at once.
                                        If CBool(RetVals(1)) Then
                                            Dim PropSet() As Object = CType(RetVals(2), Object())
                                            If PropSet Is Nothing Then
                                                Return New String() {"Error", "No tags have been added, Error Obtaining Properties for items"}
                                            Else
                                                ' A count that differs from NameList would push the
                                                ' per-item lists out of step with the names, so the
                                                ' whole batch is refused.
                                                If PropSet.GetLength(0) <> NameList.Count Then
                                                    Return New String() {"Error", "Invalid array length returned.  No tags have been added, Error Obtaining Properties for items"}
                                                Else
                                                    For PC As Integer = 0 To NameList.Count - 1
                                                        ' Each item's array holds (0) a flag for the whole
                                                        ' item, then a flag and value pair for each
                                                        ' property: (1, 2) data type, (3, 4) update rate,
                                                        ' (5, 6) description and (7, 8) units.
                                                        Dim PropVals() As Object = CType(PropSet(PC), Object())
                                                        If PropVals Is Nothing Then
                                                            Return New String() {"Error", "Individual Properties Array was null, Error Obtaining Properties for items"}
                                                        Else
                                                            ' When a property comes back with its flag set, the
                                                            ' server value is used even if that property was not
                                                            ' requested. When it fails, the configured value
                                                            ' takes its place below, so each list still gains
                                                            ' exactly one entry.
                                                            Dim HaveErrorDataType As Boolean = False, HaveErrorUpdateRate As Boolean = False, HaveErrorDesc As Boolean = False, HaveErrorUnits As Boolean = False
                                                            If CBool(PropVals(0)) Then
                                                                If CBool(PropVals(1)) Then
                                                                    DataTypeList.Add(CInt(PropVals(2)))
                                                                Else
                                                                    ' The data type message is written whenever
                                                                    ' GetDatatype is set, even over an earlier message.
                                                                    ' The other three are written only while
                                                                    ' ErrorMessage is empty. So if item 1 fails its
                                                                    ' update rate and item 2 fails its data type, the
                                                                    ' data type message is the one kept.
                                                                    If GetDatatype Then
                                                                        ErrorMessage = "Error obtaining Data Type property for one or more of the tags."
                                                                    End If
                                                                    HaveErrorDataType = True
                                                                End If
                                                                If CBool(PropVals(3)) Then
                                                                    UpdateRateList.Add(CDbl(PropVals(4)))
                                                                Else
                                                                    'We keep the update rates no matter what, so there is always a value in it.

                                                                    If GetUpdateRate AndAlso ErrorMessage = "" Then
                                                                        ErrorMessage = "Error obtaining Update Rate property for one or more of the tags."
                                                                    End If
                                                                    HaveErrorUpdateRate = True
                                                                End If
                                                                If CBool(PropVals(5)) Then
                                                                    DescriptionList.Add(CStr(PropVals(6)))
                                                                Else
                                                                    If GetDesc AndAlso ErrorMessage = "" Then
                                                                        ErrorMessage = "Error obtaining Description property for one or more of the tags."
                                                                    End If
                                                                    HaveErrorDesc = True
                                                                End If
                                                                If CBool(PropVals(7)) Then
                                                                    UnitsList.Add(CStr(PropVals(8)))
                                                                Else
                                                                    If GetUnits AndAlso ErrorMessage = "" Then
                                                                        ErrorMessage = "Error obtaining Units property for one or more of the tags."
                                                                    End If
                                                                    HaveErrorUnits = True
                                                                End If
                                                            Else
                                                                ' A failed item flag falls back to the configured
                                                                ' value for all four properties of that item.
                                                                If ErrorMessage = "" Then
                                                                    ErrorMessage = "Error obtaining one or more of the properties property for one or more of the tags."
                                                                End If
                                                                HaveErrorDataType = True
                                                                HaveErrorUpdateRate = True
                                                                HaveErrorDesc = True
                                                                HaveErrorUnits = True
                                                            End If

                                                            ' These fallbacks are what keep the four server-read
                                                            ' lists the same length as NameList.
                                                            If HaveErrorDataType Then
                                                                DataTypeList.Add(Dtypeint)
                                                            End If
                                                            If HaveErrorUpdateRate Then
                                                                UpdateRateList.Add(UpdateRate)
                                                            End If
                                                            If HaveErrorDesc Then
                                                                DescriptionList.Add(Desc)
                                                            End If
                                                            If HaveErrorUnits Then
                                                                UnitsList.Add(Units)
                                                            End If
                                                            ' Trend point, ranges, read-only, gain, offset and
                                                            ' source are never read from the server, so every
                                                            ' tag receives the same configured value.
                                                            TrendPointList.Add(TrendPoint)
                                                            HighRangeList.Add(HighRange)
                                                            LowRangeList.Add(LowRange)
                                                            ReadOnlyList.Add(ReadOnlyvalue)
                                                            GainList.Add(Gain)
                                                            OffsetList.Add(Offset)
                                                            SourceList.Add("OPCItem")

                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Else
                                            Return New String() {"Error", "Error obtaining one or more of the properties, no tags have been added."}
                                        End If
                                    Else
                                        Return New String() {"Error", "Error obtaining one or more of the properties, no tags have been added."}
                                    End If
                                End If

                            Else
                                'put in all the other properties.
                                For IC As Integer = 0 To NameList.Count - 1
                                    ' Every tag receives the same configured values, including the
                                    ' data type code worked out from dtype.
                                    DataTypeList.Add(Dtypeint)
                                    UpdateRateList.Add(UpdateRate)
                                    DescriptionList.Add(Desc)
                                    UnitsList.Add(Units)
                                    TrendPointList.Add(TrendPoint)
                                    HighRangeList.Add(HighRange)
                                    LowRangeList.Add(LowRange)
                                    ReadOnlyList.Add(ReadOnlyvalue)
                                    GainList.Add(Gain)
                                    OffsetList.Add(Offset)
                                    SourceList.Add("OPCItem")
                                Next
                            End If
                        Else
                            ' The browse status text is not "Success", so its message is returned
                            ' and nothing is queued.
                            Return New String() {"Error", ItemInfo(1)}
                        End If
                    End If
                ' Browses an OPC UA server and takes the node list as it comes, with no property
                ' requests per tag.
                Case "OPC UA"

                    Dim GetDatatype As Boolean, UpdateRate As Double
                    Dim Desc As String, GetDesc As Boolean
                    Dim dtype As String, Units As String, Gain As Double, Offset As Double, HighRange As Double, LowRange As Double, ReadOnlyvalue As Boolean, TrendPoint As Boolean
                    Dim OPCUAServerName As String, UseOPCUASecurity As Boolean, DomainNameOverride As String, BaseNodeID As String,
                        UseUsername As Boolean, Username As String, Password As String, EndPoint As String = "", AllowInvalidCertificate As Boolean = False


                    If UseProtobuf Then
                        dtype = locOne_Click_Automation.DataType
                        GetDatatype = locOne_Click_Automation.GetDataType
                        UpdateRate = locOne_Click_Automation.UpdateRate
                        Desc = locOne_Click_Automation.Description
                        GetDesc = locOne_Click_Automation.GetDescription
                        Units = locOne_Click_Automation.Units
                        TrendPoint = locOne_Click_Automation.TrendPoint
                        HighRange = locOne_Click_Automation.HighRange
                        LowRange = locOne_Click_Automation.LowRange
                        ReadOnlyvalue = locOne_Click_Automation.IsReadOnly
                        Gain = locOne_Click_Automation.Gain
                        Offset = locOne_Click_Automation.Offset

                        OPCUAServerName = locOne_Click_Automation.OPCUAServerName
                        UseOPCUASecurity = locOne_Click_Automation.UseOPCUASecurity
                        DomainNameOverride = locOne_Click_Automation.DomainNameSecurityOverride
                        BaseNodeID = locOne_Click_Automation.BaseNodeID
                        UseUsername = locOne_Click_Automation.UseUsername
                        Username = locOne_Click_Automation.OPCUAUsername
                        Password = locOne_Click_Automation.OPCUAPassword
                        DriverInterface = locOne_Click_Automation.DriverInterface
                        EndPoint = locOne_Click_Automation.EndPoint
                        AllowInvalidCertificate = locOne_Click_Automation.AllowInvalidCertificate
                    Else
                        ' Indexes 5 to 7, 11 and 15 are not read on this path. Indexes 30 and 31
                        ' are optional and are read only when the array is long enough; otherwise
                        ' EndPoint stays "" and AllowInvalidCertificate stays False.
                        dtype = CType(localArrayOfValues(8), String)
                        GetDatatype = CType(localArrayOfValues(9), Boolean)
                        UpdateRate = CType(localArrayOfValues(10), Double)
                        Desc = CType(localArrayOfValues(12), String)
                        GetDesc = CType(localArrayOfValues(13), Boolean)
                        Units = CType(localArrayOfValues(14), String)
                        TrendPoint = CType(localArrayOfValues(16), Boolean)
                        HighRange = CType(localArrayOfValues(17), Double)
                        LowRange = CType(localArrayOfValues(18), Double)
                        ReadOnlyvalue = CType(localArrayOfValues(19), Boolean)
                        Gain = CType(localArrayOfValues(20), Double)
                        Offset = CType(localArrayOfValues(21), Double)

                        OPCUAServerName = CType(localArrayOfValues(22), String)
                        UseOPCUASecurity = CType(localArrayOfValues(23), Boolean)
                        DomainNameOverride = CType(localArrayOfValues(24), String)
                        BaseNodeID = CType(localArrayOfValues(25), String)
                        UseUsername = CType(localArrayOfValues(26), Boolean)
                        Username = CType(localArrayOfValues(27), String)
                        Password = CType(localArrayOfValues(28), String)
                        DriverInterface = CType(localArrayOfValues(29), String)
                        If localArrayOfValues.GetLength(0) > 30 Then EndPoint = CType(localArrayOfValues(30), String)
                        If localArrayOfValues.GetLength(0) > 31 Then AllowInvalidCertificate = CType(localArrayOfValues(31), Boolean)
                    End If

                    ' The reply is read as: (0) status, (1) version, and (4) to (8) arrays that
                    ' are indexed alongside each other. Element (9) is read only when the version
                    ' is 2 or higher.
                    Dim NodeInfo() As Object = CType(OASOPCUA.localOPCUABrowse(New Object() {4, OPCUAServerName, UseOPCUASecurity,
                                                                DomainNameOverride, BaseNodeID, True,
                                                                UseUsername, Username, Password, True, EndPoint, AllowInvalidCertificate}, Nothing, False), Object())
                    If NodeInfo Is Nothing Then
                        Return New String() {"Error", "No tags have been added, Error Returning OPC UA List"}
                    Else
                        If CStr(NodeInfo(0)) = "Success" Then
                            ' This VersionNumber is local to the OPC UA branch and decides only
                            ' whether NodeInfo(9) is read.
                            Dim VersionNumber As Integer = CType(NodeInfo(1), Integer)
                            'No matter what, we get the following 5 items
                            Dim FullNames() As String = CType(NodeInfo(4), String())
                            Dim CVDataTypeNames() As String = CType(NodeInfo(5), String())
                            Dim NodeIDs() As String = CType(NodeInfo(6), String())
                            Dim DataTypeModeldNodeIDs() As String = CType(NodeInfo(7), String())
                            Dim OPCUADataTypes() As String = CType(NodeInfo(8), String())
                            Dim StringOPCUADataTypes() As String


                            If VersionNumber >= 2 Then
                                StringOPCUADataTypes = CType(NodeInfo(9), String())
                            Else
                                ' ReDim to -1 makes an empty array. Its length then differs from
                                ' any non-empty FullNames, so every tag gets "String" below.
                                ReDim StringOPCUADataTypes(-1)
                            End If

                            ' CVDataTypeNames and NodeIDs are indexed with no length check, so
                            ' each must be at least as long as FullNames. A shorter one throws,
                            ' and the outer Catch returns an empty result.
                            If FullNames.GetLength(0) > 0 Then
                                For I As Integer = 0 To FullNames.GetLength(0) - 1
                                    NameList.Add(FullNames(I))
                                    ' By the column order further down, NodeInfo(5) fills the
                                    ' "OPCUA NodeID" column and NodeInfo(6) fills the "OPCUA
                                    ' Namespace" column.
                                    OPCUSecNameList.Add(CVDataTypeNames(I))
                                    ConfigureList.Add(NodeIDs(I))
                                    ' With GetDesc set, the description comes from NodeInfo(7),
                                    ' but only when that array matches FullNames in length;
                                    ' otherwise each tag gets an empty description.
                                    If GetDesc Then
                                        If DataTypeModeldNodeIDs.GetLength(0) = FullNames.GetLength(0) Then
                                            DescriptionList.Add(DataTypeModeldNodeIDs(I))
                                        Else
                                            DescriptionList.Add("")
                                        End If
                                    Else
                                        DescriptionList.Add(Desc)
                                    End If
                                    ' If data types are requested but NodeInfo(8) has the wrong
                                    ' length, the name stays "Object Type", which is code 10.
                                    Dim tsDType As String = "Object Type"
                                    Dim tsDTypeEnum As Integer
                                    If GetDatatype Then
                                        If OPCUADataTypes.GetLength(0) = FullNames.GetLength(0) Then
                                            tsDType = OPCUADataTypes(I)
                                        End If
                                    Else
                                        tsDType = dtype
                                    End If
                                    'Need to translate this
                                    Select Case tsDType
                                        Case "Double Float"
                                            tsDTypeEnum = 0
                                        Case "Single Float"
                                            tsDTypeEnum = 11
                                        Case "Signed Byte"
                                            tsDTypeEnum = 13
                                        Case "Unsigned Byte"
                                            tsDTypeEnum = 14
                                        Case "Short Integer"
                                            tsDTypeEnum = 15
                                        Case "Unsigned Short Integer"
                                            tsDTypeEnum = 16
                                        Case "Integer"
                                            tsDTypeEnum = 1
                                        Case "Unsigned Integer"
                                            tsDTypeEnum = 12
                                        Case "Long Integer"
                                            tsDTypeEnum = 17
                                        Case "Unsigned Long Integer"
                                            tsDTypeEnum = 18
                                        Case "Boolean"
                                            tsDTypeEnum = 2
                                        Case "String"
                                            tsDTypeEnum = 3
                                        Case "Array Double"
                                            tsDTypeEnum = 4
                                        Case "Array Integer"
                                            tsDTypeEnum = 5
                                        Case "Array String"
                                            tsDTypeEnum = 6
                                        Case "Array Single"
                                            tsDTypeEnum = 7
                                        Case "Array Byte"
                                            tsDTypeEnum = 8
                                        Case "Array Bool"
                                            tsDTypeEnum = 9
                                        Case "Object Type"
                                            tsDTypeEnum = 10
                                    End Select
                                    ' The codes match the table in the OPC branch, so both
                                    ' branches send the same numbering for the same type name.
                                    DataTypeList.Add(tsDTypeEnum)
                                    ' NodeInfo(9) fills the "OPCUA IdType" column when its length
                                    ' matches; otherwise every tag gets "String".
                                    If StringOPCUADataTypes.GetLength(0) = FullNames.GetLength(0) Then
                                        OPCUADataTypeList.Add(StringOPCUADataTypes(I))
                                    Else
                                        OPCUADataTypeList.Add("String")
                                    End If
                                    ' The configured update rate fills the "Driver Interface
                                    ' Polling Rate" column for every tag.
                                    UpdateRateList.Add(UpdateRate)
                                    UnitsList.Add(Units)
                                    TrendPointList.Add(TrendPoint)
                                    HighRangeList.Add(HighRange)
                                    LowRangeList.Add(LowRange)
                                    ReadOnlyList.Add(ReadOnlyvalue)
                                    GainList.Add(Gain)
                                    OffsetList.Add(Offset)
                                    SourceList.Add("OPCUA")
                                    ' Despite its name, this list holds the driver interface name
                                    ' for every tag and fills the "Driver Interface" column.
                                    ArrayLengthList.Add(DriverInterface)
                                Next
                            End If
                        Else
                            ' A browse status other than "Success" returns at once without queuing
                            ' anything.
                            Return New String() {"Error", "No tags have been added, Error Returning OPC UA Nodes"}
                        End If
                    End If

            End Select

            ' Header position i must name the array placed at Temparray(i). Any change to one of
            ' the two lists must be made in the other as well.
            Dim HdrList As New List(Of String)
            HdrList.Add("Tag")
            HdrList.Add("Value - Data Type")
            HdrList.Add("Value - Source")
            If AutomationType = "OPC" Then
                HdrList.Add("Value - OPC Item")
                HdrList.Add("Value - Is Trend Point")
                HdrList.Add("Value - Desc")
                HdrList.Add("Value - Units")
                HdrList.Add("Value - OPC Update Rate")
                HdrList.Add("Value - Gain")
                HdrList.Add("Value - Offset")
                HdrList.Add("Value - High Range")
                HdrList.Add("Value - Low Range")
                HdrList.Add("Value - Read Only Value")
            End If
            If AutomationType = "OPC UA" Then
                HdrList.Add("Value - Driver Interface")
                HdrList.Add("Value - Driver Interface Polling Rate")
                HdrList.Add("Value - OPCUA IdType")
                HdrList.Add("Value - OPCUA NodeID")
                HdrList.Add("Value - OPCUA Namespace")
                HdrList.Add("Value - Is Trend Point")
                HdrList.Add("Value - Desc")
                HdrList.Add("Value - Units")
                HdrList.Add("Value - Gain")
                HdrList.Add("Value - Offset")
                HdrList.Add("Value - High Range")
                HdrList.Add("Value - Low Range")
                HdrList.Add("Value - Read Only Value")
            End If

            ' The array is sized from the header: 13 columns for OPC, 16 for OPC UA and 3 for any
            ' other type.
            Dim Temparray(HdrList.Count - 1) As Object

            ' The first three columns are shared by both types; the columns after them depend on
            ' AutomationType.
            Temparray(0) = NameList.ToArray
            Temparray(1) = DataTypeList.ToArray
            Temparray(2) = SourceList.ToArray
            If AutomationType = "OPC" Then
                Temparray(3) = OPCItemList.ToArray
                Temparray(4) = TrendPointList.ToArray
                Temparray(5) = DescriptionList.ToArray
                Temparray(6) = UnitsList.ToArray
                Temparray(7) = UpdateRateList.ToArray
                Temparray(8) = GainList.ToArray
                Temparray(9) = OffsetList.ToArray
                Temparray(10) = HighRangeList.ToArray
                Temparray(11) = LowRangeList.ToArray
                Temparray(12) = ReadOnlyList.ToArray
            End If
            If AutomationType = "OPC UA" Then
                Temparray(3) = ArrayLengthList.ToArray
                Temparray(4) = UpdateRateList.ToArray
                Temparray(5) = OPCUADataTypeList.ToArray
                Temparray(6) = OPCUSecNameList.ToArray
                Temparray(7) = ConfigureList.ToArray
                Temparray(8) = TrendPointList.ToArray
                Temparray(9) = DescriptionList.ToArray
                Temparray(10) = UnitsList.ToArray
                Temparray(11) = GainList.ToArray
                Temparray(12) = OffsetList.ToArray
                Temparray(13) = HighRangeList.ToArray
                Temparray(14) = LowRangeList.ToArray
                Temparray(15) = ReadOnlyList.ToArray
            End If


            'Now add tags'using AddTagsAndParameters (Versionnumber, UserID, UserPassword, AddToGroup, Overwrite, HdrArray, numtags, Array of Values)
            Dim MessageArray(7) As Object
            ' Layout: version 1, user, password, target group, overwrite set to False, header
            ' array, tag count and column arrays. The tag count is NameList.Count, which every
            ' column array must match.
            MessageArray(0) = 1
            MessageArray(1) = ABDStr
            MessageArray(2) = ABBStr
            MessageArray(3) = GroupToAddTo
            MessageArray(4) = False
            MessageArray(5) = HdrList.ToArray
            MessageArray(6) = NameList.Count
            MessageArray(7) = Temparray


            Dim MeoCV As ClassObjectArrayWithGUID, CV2GUID As String
            ' The queue is locked during the enqueue so that other threads cannot touch it at the
            ' same moment; the item is taken off the queue elsewhere.
            SyncLock OASTags.m_AddTagsAndParametersQueue
                MeoCV = New ClassObjectArrayWithGUID(MessageArray)
                ' The GUID created with the queued item is the key under which the reply will
                ' appear in the results table.
                CV2GUID = MeoCV.UniqueGUID
                OASTags.m_AddTagsAndParametersQueue.Enqueue(MeoCV)

            End SyncLock
            ' Polls until a reply with this key appears. The lock is held only while checking, and
            ' the sleep happens outside it, so the thread that posts replies is not blocked.
            Do
                SyncLock OASTags.m_AddTagsAndParametersResultsHashtable
                    If OASTags.m_AddTagsAndParametersResultsHashtable.ContainsKey(CV2GUID) Then
                        Dim ReturnedMessage() As String = CType(OASTags.m_AddTagsAndParametersResultsHashtable(CV2GUID), String())
                        ' The reply is removed as soon as it is read, so each result is collected
                        ' once and does not stay in the table.
                        OASTags.m_AddTagsAndParametersResultsHashtable.Remove(CV2GUID)
                        ' The warning is appended only to a two-element reply, as a new line under
                        ' the returned message.
                        If ErrorMessage <> "" AndAlso ReturnedMessage.GetLength(0) = 2 Then
                            ReturnedMessage(1) += vbCrLf & ErrorMessage
                        End If
                        Return ReturnedMessage
                    End If
                End SyncLock
                ' Waits 100 ms between checks; no other condition ends the loop.
                Thread.Sleep(100)
            Loop

        Catch ex As Exception
            ' Any exception, whether from a bad cast, a short array or a browse call, is logged
            ' when error logging is on, and the method then falls through to the empty result.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localOneClickAutomation: Main Exception: " & ex.Message)
        End Try

        ' An empty array is the failure signal for this method, so callers must check its length
        ' before reading element 0.
        Return New String() {}
    End Function

End Class
