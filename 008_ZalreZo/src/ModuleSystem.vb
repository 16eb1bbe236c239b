' Provides four pieces of shared alarm support: creating the folder for the retained alarms file,
' building the sorted list of alarm group names, keeping alarm shelf records in memory and in a
' file, and collecting row and column pairs. SecureGetAllAlarmGroups checks the user first, then
' calls localGetAlarmAlarmGroups, which wraps localGetAlarmAlarmGroupsProcess. That process merges
' gateway group names and built-in names into the shared ModuleCommon.colAlarmGroups dictionary
' under a lock. OASRetainShelves keeps a cache guarded by _lock and does file writes under
' _fileLock. SaveShelves replaces the cache and then writes it out, while LoadShelves reads the
' file and replaces the cache.
Option Explicit On

Imports System.IO


Partial Friend Class OASAlarms



    ''' <summary>
    ''' Does nothing unless the retain file is enabled and the path is neither empty nor "C:\". A
    ''' path with one leading backslash is joined to OASSystem.baseDir, for example
    ''' "\RetainValues\X.Alarms" with baseDir "C:\App\" becomes "C:\App\RetainValues\X.Alarms". A
    ''' "\\" UNC path or a full path is used as given, and all errors are swallowed.
    ''' </summary>
    Friend Shared Sub CheckIfRetainAlarmsDirectoryExists()

        If EnableRetainAlarmsFile = True AndAlso
            (RetainAlarmsFilePath = "" Or RetainAlarmsFilePath = "C:\") = False Then

            Try
                Dim TempPath As String

                ' Combine the Base Directory with the File Path

                ' -----------------------------------------------------------
                ' Adding in support for UNC paths
                ' -----------------------------------------------------------
                If RetainAlarmsFilePath.StartsWith("\") = True AndAlso
                        RetainAlarmsFilePath.StartsWith("\\") = False Then
                    ' Legacy Support for \ Based pathing to allow 
                    ' \ to appended to OAS.Base.Directory
                    TempPath = OASSystem.baseDir & RetainAlarmsFilePath.Remove(0, 1)
                Else
                    ' *** This is the preferred format in OAS Services with App.Config
                    ' *** Example: C:\Program Files\MyProduct\Data\MyFile.txt
                    TempPath = RetainAlarmsFilePath
                End If

                Dim PathParts As String()
                Dim FileName As String
                Dim Path As String

                ' Splitting and working with the combined temp path to create the correct
                ' path to create and support the file without the file name.
                ' Ex. C:\Program Files\MyProduct\Data
                PathParts = TempPath.Split(System.IO.Path.DirectorySeparatorChar)

                ' Fewer than two parts means there is no folder part, so nothing is created. For
                ' "C:\App\RetainValues\X.Alarms" the last part is "X.Alarms" and the folder
                ' becomes "C:\App\RetainValues\" before the trailing separator is trimmed.
                If PathParts IsNot Nothing AndAlso
                        PathParts.Length >= 2 Then
                    ' The last part of the path is the file name, the rest
                    ' is the directory that has to exist to support the file.
                    FileName = PathParts(PathParts.Length - 1)
                    ' Cuts by length from the end, where the file name always sits, so an earlier
                    ' folder with the same text as the file name is left intact.
                    Path = TempPath.Remove(TempPath.Length - FileName.Length, FileName.Length)

                    ' Remove the Trailing Slash if it exists, so that when we 
                    ' create the directory all data objects on the path are created
                    ' that do not exist.
                    ' Ex. Directory.CreateDirectory("A\B\C\") will create the path A, B, and C

                    If Path.EndsWith(System.IO.Path.DirectorySeparatorChar) = True Then
                        Path = Path.Remove(Path.Length - 1, 1)
                    End If

                    ' Directory does not exist
                    If System.IO.Directory.Exists(Path) = False Then

                        ' Create the Directory if Enabled
                        Try

                            ' CreateDirectory also builds any missing parent folders. A failure
                            ' here is ignored, so a later write to the file fails on its own.
                            System.IO.Directory.CreateDirectory(Path)

                        Catch ex As Exception
                            ' *** Do Nothing
                        End Try

                    End If


                End If

            Catch ex As Exception
            End Try

        End If

    End Sub


    'This function sorts out all currently configured Alarm Groups and returns them as a sorted list of strings
    Friend Shared Function localGetAlarmAlarmGroups(ByVal CallDirectly As Boolean) As String()
        Dim ReturnValue As String() = Nothing
        Try
            ' An exception here gives an empty array rather than Nothing, so callers always get an
            ' array to work with.
            ReturnValue = localGetAlarmAlarmGroupsProcess()
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localGetAlarmAlarmGroups: Main Exception: " & ex.Message)
            ReturnValue = Array.Empty(Of String)()
        End Try
        Return ReturnValue
    End Function

    Private Shared Function localGetAlarmAlarmGroupsProcess() As String()
        Dim ReturnValue As String() = Nothing
        Dim ReturnStrings As String()
        Dim colSorted As List(Of Object) = Nothing
        Dim AG As String
        Dim SortBy As KeyValuePair(Of String, Object)
        Dim ADGs As String()

        Try
            'First load up colAlarmGroups by calling GetAlarmAlarmGroups
            ADGs = NorbeTecGatewayOptions.AlarmGroupNames()

            colSorted = New List(Of Object)
            ' colAlarmGroups is shared, so adds and the copy-out are both done under its lock.
            ' Each name is added only if its key is missing, so repeated calls never duplicate
            ' entries, and every key equals its value.
            SyncLock ModuleCommon.colAlarmGroups
                For Each AG In ADGs
                    If ModuleCommon.colAlarmGroups.ContainsKey(AG) = False Then ModuleCommon.colAlarmGroups.Add(AG, AG)
                Next

                ' These built-in groups are always listed, even when the gateway reports none of
                ' them.
                If ModuleCommon.colAlarmGroups.ContainsKey("System") = False Then ModuleCommon.colAlarmGroups.Add("System", "System")
                If ModuleCommon.colAlarmGroups.ContainsKey("DataLog") = False Then ModuleCommon.colAlarmGroups.Add("DataLog", "DataLog")
                If ModuleCommon.colAlarmGroups.ContainsKey("OPC") = False Then ModuleCommon.colAlarmGroups.Add("OPC", "OPC")
                If ModuleCommon.colAlarmGroups.ContainsKey("Tag Client") = False Then ModuleCommon.colAlarmGroups.Add("Tag Client", "Tag Client")
                If ModuleCommon.colAlarmGroups.ContainsKey("Operator Events") = False Then ModuleCommon.colAlarmGroups.Add("Operator Events", "Operator Events")
                If ModuleCommon.colAlarmGroups.ContainsKey("OPC Alarm And Event") = False Then ModuleCommon.colAlarmGroups.Add("OPC Alarm And Event", "OPC Alarm And Event")

                If ModuleCommon.colAlarmGroups.ContainsKey("Communications") = False Then ModuleCommon.colAlarmGroups.Add("Communications", "Communications")

                If ModuleCommon.colAlarmGroups.ContainsKey(OASFileDataSource.FileDataSourceAlarmGroup) = False Then ModuleCommon.colAlarmGroups.Add(OASFileDataSource.FileDataSourceAlarmGroup, OASFileDataSource.FileDataSourceAlarmGroup)

                ' Values are copied out inside the lock so that sorting happens on a private list
                ' without holding the shared dictionary.
                For Each SortBy In ModuleCommon.colAlarmGroups
                    colSorted.Add(CStr(SortBy.Value))
                Next
            End SyncLock

            ' With a count of zero the bounds are 0 To -1, which gives an empty array. Sort uses
            ' the default comparer on the boxed strings.
            ReDim ReturnStrings(0 To (colSorted.Count - 1))
            If colSorted.Count > 0 Then
                colSorted.Sort()
                colSorted.CopyTo(ReturnStrings, 0)
            End If

            ReturnValue = ReturnStrings

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localGetAlarmAlarmGroups: Main Exception: " & ex.Message)
            ReturnValue = Array.Empty(Of String)()
        End Try
        Return ReturnValue
    End Function


    'One of these API functions need to be called by the Control layer in the client
    Friend Shared Function SecureGetAllAlarmGroups(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CallDirectly As Boolean) As String()

        Dim ReturnValues As String()
        Dim AdditionalInfo As String
        Dim AlarmGText As String()

        ' Result layout: element 0 is "Success" or "Error". On error, element 1 holds the message.
        ' On success, elements 1 to n hold the group names, so three groups give an array of
        ' length 4.
        ReDim ReturnValues(0 To 1)

        Try
            AdditionalInfo = ""
            'Now confirm the user access
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmGroupNames", AdditionalInfo, False) = False Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Obtaining Alarm Groups" & vbCrLf & vbCrLf & AdditionalInfo
                Return ReturnValues
            End If

            AlarmGText = localGetAlarmAlarmGroups(CallDirectly)
            If AlarmGText Is Nothing Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot access Alarm Groups"
                Return ReturnValues
            End If

            ' GetLength(0) is the group count n, so bounds 0 To n give n+1 slots: one for the
            ' status and n for the names.
            ReDim ReturnValues(0 To AlarmGText.GetLength(0))
            ReturnValues(0) = "Success"
            AlarmGText.CopyTo(ReturnValues, 1)

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SecureGetAllAlarmGroups: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Obtaining Alarm Groups"
        End Try

        Return ReturnValues

    End Function

End Class


''' <summary>
''' Shelf records are held in a cache and, when EnableRetainShelvesFile is set, written to and read
''' from a file.
''' </summary>
Friend Class OASRetainShelves
    Friend Shared EnableRetainShelvesFile As Boolean = False
    ''' <summary>
    ''' The default starts with a single backslash, so ResolvePath places it under
    ''' OASSystem.baseDir.
    ''' </summary>
    Friend Shared RetainShelvesFilePath As String = "\RetainValues" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".ShelvedAlarms"

    ''' <summary>
    ''' _lock guards only the _cache reference. _fileLock makes concurrent saves write the file one
    ''' at a time.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Private Shared ReadOnly _fileLock As New Object()
    Private Shared _cache As New List(Of ShelfRecord)

    Friend Class ShelfRecord
        Public Tag As String
        Public Limit As String
        Public ByUser As String
        Public Reason As String
        ''' <summary>
        ''' Both times are stored as UTC tick counts, so reading them back needs no time zone
        ''' conversion.
        ''' </summary>
        Public StartUtcTicks As Long   ' UTC in ticks
        Public EndUtcTicks As Long     ' UTC in ticks
    End Class

    ' ---------------------------
    ' Helpers
    ' ---------------------------
    Private Shared Function ResolvePath() As String
        ' Uses the same rule as the alarm path: one leading backslash is relative to baseDir,
        ' while "\\" UNC paths and full paths pass through unchanged.
        If RetainShelvesFilePath.StartsWith("\") AndAlso Not RetainShelvesFilePath.StartsWith("\\") Then
            Return OASSystem.baseDir & RetainShelvesFilePath.Remove(0, 1)
        End If
        Return RetainShelvesFilePath
    End Function

    Friend Shared Sub CheckIfDirectoryExists()
        If EnableRetainShelvesFile = False Then Exit Sub
        Try
            Dim path = ResolvePath()
            ' If GetDirectoryName gives an empty or null folder, nothing is created.
            Dim dir = System.IO.Path.GetDirectoryName(path)
            If Not String.IsNullOrEmpty(dir) AndAlso Not System.IO.Directory.Exists(dir) Then
                System.IO.Directory.CreateDirectory(dir)
            End If
        Catch
            ' Nothing
        End Try
    End Sub

    ' ---------------------------
    ' Public-ish API (internal)
    ' ---------------------------

    ' 1) Snapshot of the cached records
    Friend Shared Function Snapshot() As List(Of ShelfRecord)
        SyncLock _lock
            ' A new list is returned so callers can enumerate it without the lock. The ShelfRecord
            ' objects inside are the same instances as in the cache.
            Return New List(Of ShelfRecord)(_cache)
        End SyncLock
    End Function

    ' 2) Write-through save
    Friend Shared Sub SaveShelves(records As List(Of ShelfRecord))
        SyncLock _lock
            ' Nothing becomes an empty list. Otherwise the caller's own list becomes the cache, so
            ' later edits the caller makes to that list change the cache too.
            _cache = If(records, New List(Of ShelfRecord)())
        End SyncLock

        If EnableRetainShelvesFile = False Then Exit Sub
        CheckIfDirectoryExists()

        SyncLock _fileLock
        Dim fs As FileStream = Nothing
        Try
            ' The snapshot is taken inside the file lock, so the file holds the cache as it stands
            ' at write time, which may already include a later save.
            Dim toSave = Snapshot()
            Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            bf.Binder = TypeOnlyBinder.Default

            ' FileMode.Create truncates any old file. The layout is version 1, then the record
            ' count, then six values per record in a fixed order, and LoadShelves must read them
            ' in that same order.
            fs = New FileStream(ResolvePath(), FileMode.Create)
            ' Version tag
            bf.Serialize(fs, 1)
            ' Count
            bf.Serialize(fs, toSave.Count)
            For Each r In toSave
                ' Nothing fields are written as "", so after a load they come back as "" rather
                ' than Nothing.
                bf.Serialize(fs, If(r.Tag, ""))
                bf.Serialize(fs, If(r.Limit, ""))
                bf.Serialize(fs, If(r.ByUser, ""))
                bf.Serialize(fs, If(r.Reason, ""))
                bf.Serialize(fs, r.StartUtcTicks)
                bf.Serialize(fs, r.EndUtcTicks)
            Next
        Catch
            ' Only a fixed message is logged, and a partly written file may remain on disk.
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASRetainShelves.SaveShelves: Exception")
        Finally
            Try
                If fs IsNot Nothing Then fs.Close()
            Catch : End Try
        End Try
        End SyncLock
    End Sub

    ' 3) Load on startup
    Friend Shared Function LoadShelves() As List(Of ShelfRecord)
        Dim list As New List(Of ShelfRecord)
        ' When file retention is disabled, the cache is reset to empty and the file is not read.
        If EnableRetainShelvesFile = False Then
            SyncLock _lock
                _cache = list
            End SyncLock
            Return list
        End If

        Dim fs As FileStream = Nothing
        Try
            Dim path = ResolvePath()
            If File.Exists(path) Then
                Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                bf.Binder = TypeOnlyBinder.Default
                fs = New FileStream(path, FileMode.Open)
                ' A version below 1 gives an empty list. Each record is read in exactly the order
                ' SaveShelves writes it.
                Dim ver As Integer = CType(bf.Deserialize(fs), Integer)
                If ver >= 1 Then
                    Dim count As Integer = CType(bf.Deserialize(fs), Integer)
                    Dim i As Integer
                    For i = 0 To count - 1
                        Dim r As New ShelfRecord()
                        r.Tag = CType(bf.Deserialize(fs), String)
                        r.Limit = CType(bf.Deserialize(fs), String)
                        r.ByUser = CType(bf.Deserialize(fs), String)
                        r.Reason = CType(bf.Deserialize(fs), String)
                        r.StartUtcTicks = CType(bf.Deserialize(fs), Long)
                        r.EndUtcTicks = CType(bf.Deserialize(fs), Long)
                        list.Add(r)
                    Next
                End If
            End If
        Catch
            ' If reading fails partway, the records read so far stay in the list and become the
            ' cache.
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASRetainShelves.LoadShelves: Exception")
        Finally
            Try
                If fs IsNot Nothing Then fs.Close()
            Catch : End Try
        End Try

        ' The cache is replaced even when the file is missing, in which case it is left empty.
        SyncLock _lock
            _cache = list
        End SyncLock

        Return list
    End Function

End Class

''' <summary>
''' Rows and Columns are parallel arrays: index i of each forms one pair, and NumberOfElements is
''' the pair count.
''' </summary>
Friend Class ClassColumnsAndRows
    Friend Rows() As Integer
    Friend Columns() As Integer
    Friend NumberOfElements As Integer

    Friend Sub New(ByVal Row As Integer, ByVal Column As Integer)
        'Constructor - Dimensions one element arrays
        ReDim Rows(0 To 0)
        ReDim Columns(0 To 0)
        Rows(0) = Row
        Columns(0) = Column
        Me.NumberOfElements = 1
    End Sub

    Friend Sub AddRowAndColumn(ByVal Row As Integer, ByVal Column As Integer)
        ' Each add grows both arrays by one with a copy. For example, New(2,5) followed by
        ' AddRowAndColumn(3,7) gives Rows {2,3}, Columns {5,7} and a count of 2.
        ReDim Preserve Rows(0 To NumberOfElements)
        ReDim Preserve Columns(0 To NumberOfElements)
        Rows(NumberOfElements) = Row
        Columns(NumberOfElements) = Column
        NumberOfElements += 1
    End Sub

End Class
