' Exports data-logging group configuration as delimited text rows for a spreadsheet, either as
' plain object arrays or as a CSV_DB_With_Fields_Export message. Each Secure function runs two
' ValidUserID checks, then asks ExplicitFeatureEnabled whether password values may be included,
' and passes that flag down. Each local function either builds the result on the calling thread
' or, while the runtime is running and CallDirectly is False, queues a request on m_DBConfigQueue
' and polls m_DBConfigResponses for the answer keyed by a new GUID. The process function combines
' the group rows from localGetCSVDBStringsProcess with a per-group block of tag or field rows.
Imports BrilaRel
Imports System.Text.Json
Imports System.Collections.Concurrent
Imports Azure.Core
Imports System.Numerics
Imports System.Security.Cryptography
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports Newtonsoft.Json.Linq
Imports System.Collections.Generic
Imports Newtonsoft.Json

Partial Class OASDataLog

    ''' <summary>
    ''' Builds the column header row for the logging group export, with every caption joined by
    ''' CSVDelimiter and no delimiter after the final "Last Column" caption; the caption order here
    ''' is the column order of the header.
    ''' </summary>
    Friend Shared Function CSVDBHeaderString() As String

        Return "Logging Group Name" & CSVDelimiter &
                "Logging Type" & CSVDelimiter &
                "Logging Rate" & CSVDelimiter &
                "Use Tag Value For Logging Rate" & CSVDelimiter &
                "Tag For Logging Rate" & CSVDelimiter &
                "Snapshot Time" & CSVDelimiter &
                "Logging Active" & CSVDelimiter &
                "Use Tag Value To Activate Logging" & CSVDelimiter &
                "Tag For Activate Logging" & CSVDelimiter &
                "Tag For Event Driven Logging" & CSVDelimiter &
                "Event Driven Digital Log Type" & CSVDelimiter &
                "Perform OPC Device Read" & CSVDelimiter &
                "Use Tag Value For Confirmation" & CSVDelimiter &
                "Tag For Confirmation" & CSVDelimiter &
                "Use Tag Value For Errors" & CSVDelimiter &
                "Tag For Errors" & CSVDelimiter &
                "Confirm With Success When Written To Buffer" & CSVDelimiter &
                "Use Date And Time Field" & CSVDelimiter &
                "DateTime Field Name" & CSVDelimiter &
                "DateTime Field High Precision" & CSVDelimiter &
                "With Time Zone" & CSVDelimiter &
                "Log With Time Zone" & CSVDelimiter &
                "Date Format" & CSVDelimiter &
                "Time Format" & CSVDelimiter &
                "Include Time Field" & CSVDelimiter &
                "Time Field Name" & CSVDelimiter &
                "Use MilliSecond Field" & CSVDelimiter &
                "MilliSecond Field Name" & CSVDelimiter &
                "Use MicroSecond Field" & CSVDelimiter &
                "MicroSecond Field Name" & CSVDelimiter &
                "Use NanoSecond Field" & CSVDelimiter &
                "NanoSecond Field Name" & CSVDelimiter &
                "Narrow Tag Field Name" & CSVDelimiter &
                "Narrow Value Field Name" & CSVDelimiter &
                "Narrow Value Data Type" & CSVDelimiter &
                "Narrow Value Text Length" & CSVDelimiter &
                "Log Boolean True As 1" & CSVDelimiter &
                "Data Change Deadband" & CSVDelimiter &
                "Increment Time When Multiple Tags Per Field" & CSVDelimiter &
                "Disable New Time Stamp Check" & CSVDelimiter &
                "Do Not Buffer When Nulls Are Not Allowed In Database" & CSVDelimiter &
                "Do Not Buffer On Error" & CSVDelimiter &
                "Do Not Buffer On Primary Index Failure" & CSVDelimiter &
                "Write Single After Multiple Write Fail" & CSVDelimiter &
                "Number Of Retries" & CSVDelimiter &
                "Retry Wait Time" & CSVDelimiter &
                "Reconnect Time" & CSVDelimiter &
                "Single Insert Timeout" & CSVDelimiter &
                "Bulk Copy Timeout" & CSVDelimiter &
                "Multiple Write With TableLock" & CSVDelimiter &
                "Multiple Write With FireEvents" & CSVDelimiter &
                "Bulk Copy Batch Size" & CSVDelimiter &
                "Number Of Records For Bulk Write" & CSVDelimiter &
                "Time Stamp Offset Hours" & CSVDelimiter &
                "Convert Timestamps To UTC" & CSVDelimiter &
                "Convert Timestamps To Local Time" & CSVDelimiter &
                "Create Primary Index For Event Logging" & CSVDelimiter &
                "Keep Items On Scan When Disabled" & CSVDelimiter &
                "Disable Logging Initial Values On Active" & CSVDelimiter &
                "Disable Logging Null Values" & CSVDelimiter &
                "Create Only One Record" & CSVDelimiter &
                "Time Of Day To Log Data" & CSVDelimiter &
                "Set Date And Time To Previous Day" & CSVDelimiter &
                "Remove Old Data" & CSVDelimiter &
                "Remove Old Data Days" & CSVDelimiter &
                "Remove Old CSV Files" & CSVDelimiter &
                "Remove Old CSV Files Days" & CSVDelimiter &
                "Log To DB" & CSVDelimiter &
                "DB Provider" & CSVDelimiter &
                "InfluxDB Version" & CSVDelimiter &
                "InfluxDB Bucket" & CSVDelimiter &
                "InfluxDB Org" & CSVDelimiter &
                "InfluxDB Url" & CSVDelimiter &
                "InfluxDB Token" & CSVDelimiter &
                "Url" & CSVDelimiter &
                "DB Server Name" & CSVDelimiter &
                "Use Tag Value For DB Server Name" & CSVDelimiter &
                "Tag For For DB Server Name" & CSVDelimiter &
                "MongoDB Srv" & CSVDelimiter &
                "Amazon Region" & CSVDelimiter &
                "Cluster" & CSVDelimiter &
                "Access Key" & CSVDelimiter &
                "Secret Key" & CSVDelimiter &
                "Enable SSL" & CSVDelimiter &
                "SSL Certificate" & CSVDelimiter &
                "SSL Key" & CSVDelimiter &
                "MySQL SSL Mode" & CSVDelimiter &
                "MongoDB Port" & CSVDelimiter &
                "Cassandra Port" & CSVDelimiter &
                "PostgreSQL Port" & CSVDelimiter &
                "SQL Server Port" & CSVDelimiter &
                "Oracle Port" & CSVDelimiter &
                "mySQL Port" & CSVDelimiter &
                "MariaDB Port" & CSVDelimiter &
                "InfluxDB Port" & CSVDelimiter &
                "Redshift Port" & CSVDelimiter &
                "InfluxDB Indexed Fields" & CSVDelimiter &
                "InfluxDB Retention Time" & CSVDelimiter &
                "Oracle Use TNS Names File" & CSVDelimiter &
                "Oracle TNS Names Folder" & CSVDelimiter &
                "Database Name" & CSVDelimiter &
                "Use Tag Value For Database Name" & CSVDelimiter &
                "Tag For Database Name" & CSVDelimiter &
                "Table Name" & CSVDelimiter &
                "Use Tag Value For Table Name" & CSVDelimiter &
                "Tag For Table Name" & CSVDelimiter &
                "Create And Verify Table" & CSVDelimiter &
                "Update With Query String" & CSVDelimiter &
                "Insert If Query Records Does Not Exist" & CSVDelimiter &
                "Query String" & CSVDelimiter &
                "Use Tag Value For Query String" & CSVDelimiter &
                "Tag For Query String" & CSVDelimiter &
                "Stored Procedure Logging" & CSVDelimiter &
                "Use WinNT Authentication" & CSVDelimiter &
                "DB User Name" & CSVDelimiter &
                "DB Password" & CSVDelimiter &
                "Trust Server Certificate" & CSVDelimiter &
                "Connect Timeout" & CSVDelimiter &
                "Use Get App Lock" & CSVDelimiter &
                "Log To CSV" & CSVDelimiter &
                "Path For CSV File Name" & CSVDelimiter &
                "Use Tag Value To Change Path For CSV File Name" & CSVDelimiter &
                "Tag For Path For CSV File Name" & CSVDelimiter &
                "CSV File Name" & CSVDelimiter &
                "Use Tag Value To Change CSV File Name" & CSVDelimiter &
                "Tag For CSV File Name" & CSVDelimiter &
                "Append Year To CSV File Name" & CSVDelimiter &
                "Append Month To CSV File Name" & CSVDelimiter &
                "Append Day To CSV File Name" & CSVDelimiter &
                "Append Date To CSV File Name" & CSVDelimiter &
                "Append Hour To CSV File Name" & CSVDelimiter &
                "Append Minute To CSV File Name" & CSVDelimiter &
                "CSV File Name Extension" & CSVDelimiter &
                "Include CSV Header" & CSVDelimiter &
                "Overwrite CSV File" & CSVDelimiter &
                "CSV Separator Character" & CSVDelimiter &
                "Last Column"
    End Function

    ''' <summary>
    ''' Returns Object because the result has one of two shapes: with UseProtobuf a
    ''' CSV_DB_With_Fields_Export, otherwise a plain array. On any error the array form is a
    ''' two-element String array of "Error" and a message, so callers tell the outcome apart by the
    ''' first element.
    ''' </summary>
    Friend Shared Function SecureGetCSVDBStringsWithFields(SecUserName As String, SecPasswordEncrypted As String, CallDirectly As Boolean, UseProtobuf As Boolean) As Object
        Dim OASXReturn(1) As String
        Try
            Dim Parameters As String = ""
            ' Both permissions are needed, checked in this order, so a user lacking the
            ' group-names right gets that message even if the parameter right is also missing;
            ' whatever Parameters holds after the call is appended to the error text.
            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingGroupNames", Parameters, False) Then
                If UseProtobuf Then
                    Return New CSV_DB_With_Fields_Export With {.ErrorString = "Invalid Security Access for Obtaining Data Logging Group Names" & vbCrLf & vbCrLf & Parameters}
                Else
                    OASXReturn(0) = "Error"
                    OASXReturn(1) = "Invalid Security Access for Obtaining Data Logging Group Names" & vbCrLf & vbCrLf & Parameters
                    Return OASXReturn
                End If
            End If

            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingParameter", Parameters, False) Then
                If UseProtobuf Then
                    Return New CSV_DB_With_Fields_Export With {.ErrorString = "Invalid Security Access for Obtaining Data Logging Parameters" & vbCrLf & vbCrLf & Parameters}
                Else
                    OASXReturn(0) = "Error"
                    OASXReturn(1) = "Invalid Security Access for Obtaining Data Logging Parameters" & vbCrLf & vbCrLf & Parameters
                    Return OASXReturn
                End If
            End If

            ' The ExportDataLoggingPassword feature check becomes the IncludePassword flag, so
            ' password columns depend on that feature and not on the two rights above.
            Return localGetCSVDBStringsWithFields(CallDirectly, UseProtobuf, ExplicitFeatureEnabled(SecUserName, SecPasswordEncrypted, "ExportDataLoggingPassword"))

        Catch ex As Exception
            ' An exception from either check or from the export itself ends up here and is
            ' reported as one generic message in the same shape the caller asked for.
            If m_LogErrors Then LogError("ModuleCommon: SecureGetCSVDBStringsWithFields: Main Exception: " & ex.Message)
            If UseProtobuf Then
                Return New CSV_DB_With_Fields_Export With {.ErrorString = "Error performing CSV Export for Data Logging"}
            Else
                OASXReturn(0) = "Error"
                OASXReturn(1) = "Error performing CSV Export for Data Logging"
                Return OASXReturn
            End If
        End Try

    End Function

    Private Shared Function localGetCSVDBStringsWithFields(CallDirectly As Boolean, UseProtobuf As Boolean, IncludePassword As Boolean) As Object

        ' Work runs inline when the caller asks for it or when the runtime is stopped; in that
        ' state the direct path is taken without queuing a request.
        If CallDirectly Or OASRuntime.m_Stopped Then
            Return localGetCSVDBStringsWithFieldsProcess(UseProtobuf, IncludePassword)
        End If

        ' The GUID ties this request to its response, so several callers can wait on
        ' m_DBConfigResponses at the same time without taking each other's results.
        Dim RequestGUID As String = Guid.NewGuid.ToString
        ' The queue is locked while enqueuing; the entry carries the method name and the arguments
        ' in the order {UseProtobuf, IncludePassword}.
        SyncLock m_DBConfigQueue
            m_DBConfigQueue.Enqueue(New ClassNameAndObject("localGetCSVDBStringsWithFields", New Object() {UseProtobuf, IncludePassword}, RequestGUID))
        End SyncLock

        ' Polls every 50 ms; the loop has no exit other than the matching response appearing, so
        ' this thread blocks until that entry is posted.
        Do
            System.Threading.Thread.Sleep(50)
        Loop Until m_DBConfigResponses.ContainsKey(RequestGUID)

        Dim CNO As ClassNameAndObject = m_DBConfigResponses(RequestGUID)
        ' Removing the entry after reading it means m_DBConfigResponses does not keep finished
        ' responses.
        m_DBConfigResponses.Remove(RequestGUID)

        Return CNO.Value

    End Function

    ''' <summary>
    ''' Non-protobuf result layout: element 0 is "Success", element 1 is the group rows, then one
    ''' pair per group of its name followed by its String array of rows. With UseProtobuf the same
    ''' data goes into CSVDBStrings and CSVDBFields instead.
    ''' </summary>
    Private Shared Function localGetCSVDBStringsWithFieldsProcess(UseProtobuf As Boolean, IncludePassword As Boolean) As Object
        Dim returnArray As New List(Of Object)

        Dim CSVDBWFs As New CSV_DB_With_Fields_Export
        Dim WSVDBFs As New List(Of CSV_DB_Fields)
        If UseProtobuf Then
            CSVDBWFs.CSVDBStrings = localGetCSVDBStringsProcess(IncludePassword)
        Else
            returnArray.Add("Success")
            returnArray.Add(localGetCSVDBStringsProcess(IncludePassword))
        End If

        ' The configured groups are copied into a SortedList while DBs.GetConfigDBs is locked, so
        ' the lock is held only for the copy, the rows are built from that snapshot, and groups
        ' come out ordered by key.
        Dim SortDB As New SortedList
        Dim i As Integer
        Dim DB As ClassDB

        SyncLock DBs.GetConfigDBs
            Dim DBenum As Dictionary(Of String, Object).Enumerator = DBs.GetConfigDBs.GetEnumerator
            Do While DBenum.MoveNext
                With DBenum.Current
                    SortDB.Add(.Key, .Value)
                End With
            Loop
        End SyncLock

        If SortDB.Count > 0 Then
            For i = 0 To SortDB.Count - 1 Step 1
                DB = SortDB.GetByIndex(i)
                ' A Nothing entry is skipped entirely, so it adds neither a name nor a row block
                ' to either result shape.
                If Not (DB Is Nothing) Then
                    Dim DBString = New CSV_DB_Fields
                    If UseProtobuf Then
                        DBString.DBName = DB.Name
                    Else
                        returnArray.Add(DB.Name)
                    End If

                    ' Narrow and Merlin groups export tag/alias pairs instead of field
                    ' definitions.
                    If (DB.LoggingType = LoggingTypeTypes.ContinuousNarrow) Or (DB.LoggingType = LoggingTypeTypes.EventDrivenNarrow) Or (DB.LoggingType = LoggingTypeTypes.DataChangeNarrow) Or (DB.LoggingType = LoggingTypeTypes.Merlin) Then
                        ' DataChangeTagsWithAlias is a flat array alternating tag and alias. For
                        ' example 6 elements give Len 3 and SA indices 0 to 3: a header row plus
                        ' rows built from elements (0,1), (2,3) and (4,5). When the array is
                        ' Nothing, SA stays a zero-length array.
                        Dim DataChangeTagsWA As String() = DB.DataChangeTagsWithAlias
                        Dim SA(-1) As String
                        If DataChangeTagsWA IsNot Nothing Then
                            Dim Len As Integer = DataChangeTagsWA.Count / 2
                            ReDim SA(Len)
                            SA(0) = "Tag" & CSVDelimiter & "Alias"
                            For k = 0 To Len - 1 Step 1
                                SA(k + 1) = FullConvertForExcel(DataChangeTagsWA(k * 2)) & CSVDelimiter & FullConvertForExcel(DataChangeTagsWA(k * 2 + 1))
                            Next
                        End If

                        If UseProtobuf Then
                            DBString.CSVStrings = SA
                            WSVDBFs.Add(DBString)
                        Else
                            returnArray.Add(SA)
                        End If
                    Else
                        ' Other logging types export one row per database field after a header row
                        ' with the columns Tag, Field Name, Data Type, Text Length and Insert
                        ' Only.
                        Dim DBFields As ClassDBField() = DB.DBFields
                        Dim DBFieldTags(1) As String
                        If DBFields IsNot Nothing Then
                            Dim Len = DBFields.Count
                            ' ReDim to Len gives Len + 1 slots: index 0 holds the header and field
                            ' j goes to index j + 1.
                            ReDim DBFieldTags(Len)
                            DBFieldTags(0) = "Tag" & CSVDelimiter & "Field Name" & CSVDelimiter & "Data Type" & CSVDelimiter & "Text Length" & CSVDelimiter & "Insert Only"
                            For j As Integer = 0 To Len - 1 Step 1
                                Dim TagList As String = ""

                                ' A field can be fed by several tags; they are joined with ";x;",
                                ' so tags A and B become "A;x;B" in one cell.
                                For iX As Integer = 0 To DBFields(j).Tags.GetLength(0) - 1 Step 1
                                    If iX > 0 Then
                                        TagList &= ";x;"
                                    End If
                                    TagList &= DBFields(j).Tags(iX)
                                Next

                                Dim InsertOnly As String
                                If DBFields(j).InsertOnly Then
                                    InsertOnly = "1"
                                Else
                                    InsertOnly = "0"
                                End If

                                Dim typeString As String
                                ' Maps the field data type to the name written in the Data Type
                                ' column; a type outside these cases leaves typeString unassigned,
                                ' and it concatenates as an empty column.
                                Select Case DBFields(j).DataType
                                    Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                        typeString = "Boolean"
                                    Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                        typeString = "Double"
                                    Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                        typeString = "Single"
                                    Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                        typeString = "Integer"
                                    Case ClassOASProperties.DataTypeDBTypes.StringData
                                        typeString = "String"
                                    Case ClassOASProperties.DataTypeDBTypes.NChar
                                        typeString = "NChar"
                                    Case ClassOASProperties.DataTypeDBTypes.Varchar
                                        typeString = "Varchar"
                                    Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                        typeString = "NVarchar"
                                    Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                        typeString = "Date/Time"
                                    Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                        typeString = "Long"
                                    Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                        typeString = "Short"
                                    Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                        typeString = "SByte"
                                End Select

                                ' FullConvertForExcel is applied only to the tag list and the
                                ' field name; the type, text length and insert flag are written as
                                ' they are.
                                DBFieldTags(j + 1) = FullConvertForExcel(TagList) & CSVDelimiter & FullConvertForExcel(DBFields(j).DBFieldName) & CSVDelimiter & typeString & CSVDelimiter & DBFields(j).TextLength.ToString & CSVDelimiter & InsertOnly
                            Next
                        End If
                        If UseProtobuf Then
                            DBString.CSVStrings = DBFieldTags
                            WSVDBFs.Add(DBString)
                        Else
                            returnArray.Add(DBFieldTags)
                        End If
                    End If
                End If
            Next
        End If
        ' Success is set only once every group has been processed; any exception before this point
        ' goes to the caller's Catch instead.
        If UseProtobuf Then
            CSVDBWFs.CSVDBFields = WSVDBFs.ToArray
            CSVDBWFs.Success = True
            Return CSVDBWFs
        End If

        Return returnArray.ToArray
    End Function

    ''' <summary>
    ''' Text-only form of the export: only the group rows are returned, without the per-group tag or
    ''' field blocks, and errors come back as a two-element array of "Error" and a message.
    ''' </summary>
    Friend Shared Function SecureGetCSVDBStrings(SecUserName As String, SecPasswordEncrypted As String, CallDirectly As Boolean) As String()

        Dim OASXReturn(1) As String
        Try
            Dim Parameters As String = ""
            ' Uses the same two permission checks in the same order as
            ' SecureGetCSVDBStringsWithFields.
            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingGroupNames", Parameters, False) Then
                OASXReturn(0) = "Error"
                OASXReturn(1) = "Invalid Security Access for Obtaining Data Logging Group Names" & vbCrLf & vbCrLf & Parameters
                Return OASXReturn
            End If

            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingParameter", Parameters, False) Then
                OASXReturn(0) = "Error"
                OASXReturn(1) = "Invalid Security Access for Obtaining Data Logging Parameters" & vbCrLf & vbCrLf & Parameters
                Return OASXReturn
            End If

            ' As in the fields variant, the ExportDataLoggingPassword feature check decides
            ' whether password values are included.
            Return localGetCSVDBStrings(CallDirectly, ExplicitFeatureEnabled(SecUserName, SecPasswordEncrypted, "ExportDataLoggingPassword"))

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: SecureGetCSVDBStrings: Main Exception: " & ex.Message)
            OASXReturn(0) = "Error"
            OASXReturn(1) = "Error performing CSV Export for Data Logging"
            Return OASXReturn
        End Try
    End Function

    ''' <summary>
    ''' Follows the same direct-or-queued pattern as localGetCSVDBStringsWithFields. The queued
    ''' entry carries the Boolean IncludePassword on its own rather than inside an argument array.
    ''' </summary>
    Private Shared Function localGetCSVDBStrings(CallDirectly As Boolean, IncludePassword As Boolean) As String()
        If CallDirectly Or OASRuntime.m_Stopped Then
            Return localGetCSVDBStringsProcess(IncludePassword)
        End If

        Dim RequestGUID As String = Guid.NewGuid.ToString
        SyncLock m_DBConfigQueue
            m_DBConfigQueue.Enqueue(New ClassNameAndObject("localGetCSVDBStrings", IncludePassword, RequestGUID))
        End SyncLock

        ' Waits in 50 ms steps until the response for this GUID appears, with no other exit from
        ' the loop.
        Do
            System.Threading.Thread.Sleep(50)
        Loop Until m_DBConfigResponses.ContainsKey(RequestGUID)

        Dim CNO As ClassNameAndObject = m_DBConfigResponses(RequestGUID)
        m_DBConfigResponses.Remove(RequestGUID)

        ' The response value is returned as the String() this function declares, so whatever
        ' fulfils the request must post a String array.
        Return CNO.Value

    End Function

End Class
