' Saves live tag values and alarm-limit settings to a binary file and restores them later.
' StoreRealTimeValues walks the tag tree level by level from OASTags.BaseGroup. Through a
' BinaryFormatter bound to TypeOnlyBinder.Default it writes a version integer and then one record
' per tag. LoadRealTimeValues reads that version, then reads records until a read fails, and
' pushes each record into the tag found by its group path and name. The layout is positional, so
' the writer's Serialize calls and the reader's Deserialize calls must stay in the same order,
' with the version deciding which fields the reader expects. All three methods share the Shared
' path field and resolve it the same way, and CheckIfRetainValuesDirectoryExists creates the
' folder that the store step opens its file in.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary


''' <summary>
''' Holds only Shared members, so the enable flag and file path are one setting for the whole
''' process, read by every method here.
''' </summary>
Friend Class OASRetainValues

    '****************************************************************
    '* Stores Real Time Values
    '****************************************************************

    '---------------------------------------------------------------
    ' retain values variables
    '---------------------------------------------------------------
    Friend Shared EnableRetainValuesFile As Boolean = False
    ''' <summary>
    ''' A path starting with a single backslash is taken as relative to OASSystem.baseDir; a path
    ''' starting with a double backslash, or any other path, is used as written.
    ''' </summary>
    Friend Shared RetainValuesFilePath As String = "\RetainValues" + Path.DirectorySeparatorChar + "OAS.RealTimeValues"
    Friend Shared RetainValuesFrequency As Integer = 0
    Friend Shared m_RetainValuesFrequencyLastTime As Date = OASTime.dt1970

    '****************************************************************
    '* Checks if Retain Values Directory Exists and Creates if Not
    '****************************************************************
    Friend Shared Sub CheckIfRetainValuesDirectoryExists()

        ' With retaining disabled nothing is created, which matches StoreRealTimeValues, which
        ' also writes nothing when disabled.
        If Not EnableRetainValuesFile Then Exit Sub
        ' An empty path or a bare drive root names no folder to create, so these two values are
        ' skipped.
        If RetainValuesFilePath = "" Or RetainValuesFilePath = "C:\" Then Exit Sub

        ' Every failure in resolving or creating the folder is swallowed, so callers get no
        ' signal; a store that runs afterward fails on open and logs there instead.
        Try

            Dim filePath As String
            ' Example: "\RetainValues\OAS.RealTimeValues" drops its first backslash and becomes
            ' OASSystem.baseDir followed by "RetainValues\OAS.RealTimeValues", while
            ' "\\server\share\file" keeps both backslashes and is used unchanged.
            If RetainValuesFilePath.StartsWith("\") AndAlso Not RetainValuesFilePath.StartsWith("\\") Then
                filePath = OASSystem.baseDir & RetainValuesFilePath.Remove(0, 1)
            Else
                filePath = RetainValuesFilePath
            End If


            ' The path is split on the platform separator, so a path written with another
            ' separator character gives one part and leaves the method at the length test below.
            Dim tparts() As String = filePath.Split(Path.DirectorySeparatorChar)
            If tparts Is Nothing Then Exit Sub
            ' Fewer than two parts means the path has no folder portion, only a file name, so
            ' there is no folder to create.
            If tparts.Length < 2 Then Exit Sub

            ' The last part is treated as the file name, so the path must end in a file name and
            ' not in a separator.
            Dim fileName As String = tparts(tparts.Length - 1)
            ' Cutting the file name's length off the end leaves the folder with its trailing
            ' separator. Example: "D:\Data\RetainValues\OAS.RealTimeValues" gives
            ' "D:\Data\RetainValues\".
            Dim dirName As String = filePath.Remove(filePath.Length - fileName.Length, fileName.Length)

            ' The trailing separator is trimmed so the example becomes "D:\Data\RetainValues"
            ' before the existence check.
            If dirName.EndsWith(Path.DirectorySeparatorChar) Then
                dirName = dirName.Remove(dirName.Length - 1, 1)
            End If

            ' Directory.CreateDirectory also builds any missing parent folders, so one call covers
            ' a path several levels deep.
            If Not Directory.Exists(dirName) Then
                'ML Does Not Exist - Make It
                Try
                    Directory.CreateDirectory(dirName)
                Catch
                End Try
            End If

        Catch ex As Exception

        End Try

    End Sub

    '****************************************************************
    '* Stores Real Time Values
    '****************************************************************
    Friend Shared Sub StoreRealTimeValues()

        ' When disabled, the existing file is left untouched, so a later load still reads whatever
        ' was stored last.
        If Not EnableRetainValuesFile Then Exit Sub

        ' The outer catch only logs; the inner blocks below each close the stream themselves
        ' before leaving.
        Try
            Dim userObj(1) As Object

            ' tLays holds the groups of the level being written. The walk starts from BaseGroup
            ' alone, and tLayCnt counts the subgroups gathered for the next level.
            Dim tLays() As ClassGroup
            Dim tLayCnt As Integer = 1
            tLayCnt = 1
            ReDim tLays(0)
            tLays(0) = OASTags.BaseGroup

            Dim tpName As String
            Dim tTag As ClassTag
            Dim tlay As ClassGroup
            Dim tSubGroup As ClassGroup
            Dim i As Integer

            Dim fs As FileStream = Nothing
            Dim bformatter As BinaryFormatter = New BinaryFormatter
            ' The binder must match the one in LoadRealTimeValues so both sides resolve the same
            ' types.
            bformatter.Binder = TypeOnlyBinder.Default

            Try
                Dim rvFileName As String
                ' Resolves the file name with the same single-backslash rule as
                ' CheckIfRetainValuesDirectoryExists, so both point at the same location.
                If RetainValuesFilePath.StartsWith("\") AndAlso Not RetainValuesFilePath.StartsWith("\\") Then
                    rvFileName = OASSystem.baseDir & RetainValuesFilePath.Remove(0, 1)
                Else
                    rvFileName = RetainValuesFilePath
                End If
                ' FileMode.Create truncates any existing file, so each store fully replaces the
                ' previous contents rather than appending.
                fs = New FileStream(rvFileName, FileMode.Create)
                ' The loader branches on this number: 2 and above add AlarmDelayTime, 3 adds
                ' AlarmDeadband, and 4 adds HighRange, LowRange, AlarmEnable, LatchEnable and
                ' LimitWrites. Raising it means adding a matching version test on the read side.
                Dim vSerial As Integer = 4     ' Used for giveing values for seriealization so backward compatibility can be handled without major headaches
                bformatter.Serialize(fs, vSerial)
            Catch ex As Exception
                ' If the file cannot be opened or the version cannot be written, nothing more is
                ' attempted.
                If OASLogs.m_LogErrors Then OASLogs.LogError("StoreRealTimeValues: Exception")
                Try
                    If fs IsNot Nothing Then fs.Close()
                Catch
                End Try
                Exit Sub
            End Try

            Try
                ' Each pass writes every tag of the current level and gathers that level's
                ' subgroups as the next level. Example: BaseGroup with subgroups A and B, where A
                ' holds A1. Pass 1 writes BaseGroup's tags and leaves tLays = {A, B}. Pass 2
                ' writes A and B and leaves {A1}. Pass 3 writes A1, finds no subgroups, and the
                ' loop ends.
                Do While (tLayCnt > 0)
                    tLayCnt = 0
                    ' For Each reads tLays once when the loop starts, so it keeps walking the
                    ' current level even though the code below replaces tLays with new arrays.
                    For Each tlay In tLays

                        ' Names are taken in sorted order, so the file lists tags in the same
                        ' order on every store while the tree is unchanged.
                        Dim tpNames() As String = tlay.GetSortedTagNames("", "", False, True)
                        For i = 0 To tpNames.Length - 1
                            tpName = tpNames(i)
                            tTag = tlay.GetTag(tpName)
                            ' A name that no longer resolves to a tag writes nothing, so the file
                            ' only ever holds complete records.
                            If Not tTag Is Nothing Then
                                'Store Value Data
                                bformatter.Serialize(fs, tTag.ReferencePath)
                                ' Each record begins with the group path and tag name, which the
                                ' loader uses to find the tag again; the path may be empty for a
                                ' tag held directly in BaseGroup.
                                bformatter.Serialize(fs, tTag.Name)
                                ' The value goes in only when its quality is good, behind a True
                                ' flag. A False flag alone means the loader leaves the tag's
                                ' current value as it is.
                                If tTag.Value.Quality Then
                                    bformatter.Serialize(fs, True)
                                    bformatter.Serialize(fs, tTag.Value.Value)
                                Else
                                    bformatter.Serialize(fs, False)
                                End If
                                ' Each of the six limit sections that follow writes a single False
                                ' when the limit is absent or its quality is bad. Otherwise it
                                ' writes True and then the fields, always in this order: Value,
                                ' AlarmDelayTime, AlarmDeadband, HighRange, LowRange, AlarmEnable,
                                ' LatchEnable, LimitWrites.
                                If tTag.IsHighHighAlarmLimit Then
                                    If tTag.HighHighAlarmLimit.Quality Then
                                        bformatter.Serialize(fs, True)
                                        bformatter.Serialize(fs, tTag.HighHighAlarmLimit.Value)
                                        bformatter.Serialize(fs, tTag.HighHighAlarmLimit.AlarmDelayTime)
                                        bformatter.Serialize(fs, tTag.HighHighAlarmLimit.AlarmDeadband)
                                        bformatter.Serialize(fs, tTag.HighHighAlarmLimit.HighRange)
                                        bformatter.Serialize(fs, tTag.HighHighAlarmLimit.LowRange)
                                        bformatter.Serialize(fs, tTag.HighHighAlarmLimit.AlarmEnable)
                                        bformatter.Serialize(fs, tTag.HighHighAlarmLimit.LatchEnable)
                                        bformatter.Serialize(fs, tTag.HighHighAlarmLimit.LimitWrites)
                                    Else
                                        bformatter.Serialize(fs, False)
                                    End If
                                Else
                                    ' A False is still written for an absent limit, so every
                                    ' section takes at least one slot and the loader can read the
                                    ' sections strictly in sequence.
                                    bformatter.Serialize(fs, False)
                                End If
                                ' Section order is HighHigh, High, Low, LowLow, ROC, Digital. The
                                ' loader reads them into its n, hh, l, ll, rc and d variables in
                                ' that same order.
                                If tTag.IsHighAlarmLimit Then
                                    If tTag.HighAlarmLimit.Quality Then
                                        bformatter.Serialize(fs, True)
                                        bformatter.Serialize(fs, tTag.HighAlarmLimit.Value)
                                        bformatter.Serialize(fs, tTag.HighAlarmLimit.AlarmDelayTime)
                                        bformatter.Serialize(fs, tTag.HighAlarmLimit.AlarmDeadband)
                                        bformatter.Serialize(fs, tTag.HighAlarmLimit.HighRange)
                                        bformatter.Serialize(fs, tTag.HighAlarmLimit.LowRange)
                                        bformatter.Serialize(fs, tTag.HighAlarmLimit.AlarmEnable)
                                        bformatter.Serialize(fs, tTag.HighAlarmLimit.LatchEnable)
                                        bformatter.Serialize(fs, tTag.HighAlarmLimit.LimitWrites)
                                    Else
                                        bformatter.Serialize(fs, False)
                                    End If
                                Else
                                    bformatter.Serialize(fs, False)
                                End If
                                If tTag.IsLowAlarmLimit Then
                                    If tTag.LowAlarmLimit.Quality Then
                                        bformatter.Serialize(fs, True)
                                        bformatter.Serialize(fs, tTag.LowAlarmLimit.Value)
                                        bformatter.Serialize(fs, tTag.LowAlarmLimit.AlarmDelayTime)
                                        bformatter.Serialize(fs, tTag.LowAlarmLimit.AlarmDeadband)
                                        bformatter.Serialize(fs, tTag.LowAlarmLimit.HighRange)
                                        bformatter.Serialize(fs, tTag.LowAlarmLimit.LowRange)
                                        bformatter.Serialize(fs, tTag.LowAlarmLimit.AlarmEnable)
                                        bformatter.Serialize(fs, tTag.LowAlarmLimit.LatchEnable)
                                        bformatter.Serialize(fs, tTag.LowAlarmLimit.LimitWrites)
                                    Else
                                        bformatter.Serialize(fs, False)
                                    End If
                                Else
                                    bformatter.Serialize(fs, False)
                                End If
                                If tTag.IsLowLowAlarmLimit Then
                                    If tTag.LowLowAlarmLimit.Quality Then
                                        bformatter.Serialize(fs, True)
                                        bformatter.Serialize(fs, tTag.LowLowAlarmLimit.Value)
                                        bformatter.Serialize(fs, tTag.LowLowAlarmLimit.AlarmDelayTime)
                                        bformatter.Serialize(fs, tTag.LowLowAlarmLimit.AlarmDeadband)
                                        bformatter.Serialize(fs, tTag.LowLowAlarmLimit.HighRange)
                                        bformatter.Serialize(fs, tTag.LowLowAlarmLimit.LowRange)
                                        bformatter.Serialize(fs, tTag.LowLowAlarmLimit.AlarmEnable)
                                        bformatter.Serialize(fs, tTag.LowLowAlarmLimit.LatchEnable)
                                        bformatter.Serialize(fs, tTag.LowLowAlarmLimit.LimitWrites)
                                    Else
                                        bformatter.Serialize(fs, False)
                                    End If
                                Else
                                    bformatter.Serialize(fs, False)
                                End If
                                ' The rate-of-change limit uses the same eight-field layout as the
                                ' four level limits.
                                If tTag.IsROCAlarmLimit Then
                                    If tTag.ROCAlarmLimit.Quality Then
                                        bformatter.Serialize(fs, True)
                                        bformatter.Serialize(fs, tTag.ROCAlarmLimit.Value)
                                        bformatter.Serialize(fs, tTag.ROCAlarmLimit.AlarmDelayTime)
                                        bformatter.Serialize(fs, tTag.ROCAlarmLimit.AlarmDeadband)
                                        bformatter.Serialize(fs, tTag.ROCAlarmLimit.HighRange)
                                        bformatter.Serialize(fs, tTag.ROCAlarmLimit.LowRange)
                                        bformatter.Serialize(fs, tTag.ROCAlarmLimit.AlarmEnable)
                                        bformatter.Serialize(fs, tTag.ROCAlarmLimit.LatchEnable)
                                        bformatter.Serialize(fs, tTag.ROCAlarmLimit.LimitWrites)
                                    Else
                                        bformatter.Serialize(fs, False)
                                    End If
                                Else
                                    bformatter.Serialize(fs, False)
                                End If
                                ' The digital limit writes four fields only: Value,
                                ' AlarmDelayTime, AlarmEnable and LatchEnable. It has no deadband,
                                ' ranges or LimitWrites, and the loader reads it to match.
                                If tTag.IsDigitalAlarmLimit Then
                                    If tTag.DigitalAlarmLimit.Quality Then
                                        bformatter.Serialize(fs, True)
                                        bformatter.Serialize(fs, tTag.DigitalAlarmLimit.Value)
                                        bformatter.Serialize(fs, tTag.DigitalAlarmLimit.AlarmDelayTime)
                                        bformatter.Serialize(fs, tTag.DigitalAlarmLimit.AlarmEnable)
                                        bformatter.Serialize(fs, tTag.DigitalAlarmLimit.LatchEnable)
                                    Else
                                        bformatter.Serialize(fs, False)
                                    End If
                                Else
                                    bformatter.Serialize(fs, False)
                                End If

                            End If
                        Next

                        ' Only subgroups are gathered here; their tags are written on the next
                        ' pass of the outer loop.
                        Dim tlayNames() As String = tlay.GetSortedGroupNames("", "", True, False)
                        For i = 0 To tlayNames.Length - 1
                            tpName = tlayNames(i)
                            tSubGroup = tlay.GetGroup(tpName)
                            If Not tSubGroup Is Nothing Then
                                tLayCnt = tLayCnt + 1
                                ' ReDim Preserve allocates a new, larger array and copies the
                                ' entries gathered so far. On a new pass it starts again at one
                                ' element, so tLays ends up holding only the next level's groups.
                                ReDim Preserve tLays(tLayCnt - 1)
                                tLays(tLayCnt - 1) = tSubGroup
                            End If
                        Next

                    Next
                Loop
            Catch ex As Exception
                ' A failure part way through the walk closes the stream and keeps what was written
                ' so far. The loader then applies the complete records up to that point and stops
                ' at the first partial one.
                If OASLogs.m_LogErrors Then OASLogs.LogError("StoreRealTimeValues: Exception")
                Try
                    If fs IsNot Nothing Then fs.Close()
                Catch
                End Try
                Exit Sub
            End Try

            'Dispose of all streams
            Try
                ' Close flushes the buffered records to disk; if it throws, one more close is
                ' attempted and any second failure is ignored.
                If fs IsNot Nothing Then fs.Close()
            Catch ex As Exception
                Try
                    If fs IsNot Nothing Then fs.Close()
                Catch
                End Try
            End Try

        Catch ex As Exception
            ' Only exceptions outside the guarded open, write and close blocks reach here.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: StoreRealTimeValues: Main Exception")
        End Try

    End Sub

    '****************************************************************
    '* Loads Real Time Values
    '****************************************************************
    Friend Shared Sub LoadRealTimeValues()
        ' This method does not check EnableRetainValuesFile. A missing file throws on open, and
        ' that exception is logged by the catch near the end.
        Try
            Dim fs As FileStream = Nothing
            Try
                Dim rvFileName As String
                ' Resolves the file name with the same rule the store step uses, so both read and
                ' write the same location.
                If RetainValuesFilePath.StartsWith("\") AndAlso Not RetainValuesFilePath.StartsWith("\\") Then
                    rvFileName = OASSystem.baseDir & RetainValuesFilePath.Remove(0, 1)
                Else
                    rvFileName = RetainValuesFilePath
                End If
                ' FileMode.Open requires the file to exist and never creates one.
                fs = New FileStream(rvFileName, FileMode.Open)
                Dim bformatter As BinaryFormatter = New BinaryFormatter
                bformatter.Binder = TypeOnlyBinder.Default

                ' The version decides which optional limit fields are present in each record. A
                ' value below 1 skips the record loop, so nothing is applied.
                Dim tVer As Integer = bformatter.Deserialize(fs)        ' Serialization Version

                Dim tTagPath As String
                Dim tTagName As String
                Dim tlay As ClassGroup
                Dim tTag As ClassTag

                ' These locals keep their values from one record to the next. They are only
                ' applied when the matching flag was read as True for the current record, so stale
                ' values are never pushed.
                Dim vValue As Object
                Dim vSet As Boolean

                ' The n-prefixed values hold the first limit section, which the writer fills from
                ' HighHighAlarmLimit and which is applied back to HighHighAlarmLimit below.
                Dim nSet As Boolean
                Dim nValue As Double
                Dim nADT As Integer
                Dim nADB As Double
                Dim nHR As Double
                Dim nLR As Double
                Dim nAE As Boolean
                Dim nLE As Boolean
                Dim nLW As Boolean

                ' The hh-prefixed values hold the second section, which is written from
                ' HighAlarmLimit and applied to HighAlarmLimit.
                Dim hhSet As Boolean
                Dim hhValue As Double
                Dim hhADT As Integer
                Dim hhADB As Double
                Dim hhHR As Double
                Dim hhLR As Double
                Dim hhAE As Boolean
                Dim hhLE As Boolean
                Dim hhLW As Boolean

                Dim lSet As Boolean
                Dim lValue As Double
                Dim lADT As Integer
                Dim lADB As Double
                Dim lHR As Double
                Dim lLR As Double
                Dim lAE As Boolean
                Dim lLE As Boolean
                Dim lLW As Boolean

                Dim llSet As Boolean
                Dim llValue As Double
                Dim llADT As Integer
                Dim llADB As Double
                Dim llHR As Double
                Dim llLR As Double
                Dim llAE As Boolean
                Dim llLE As Boolean
                Dim llLW As Boolean

                Dim rcSet As Boolean
                Dim rcValue As Double
                Dim rcADT As Integer
                Dim rcADB As Double
                Dim rcHR As Double
                Dim rcLR As Double
                Dim rcAE As Boolean
                Dim rcLE As Boolean
                Dim rcLW As Boolean

                ' The digital section's value is Boolean, unlike the Double values of the other
                ' sections.
                Dim dSet As Boolean
                Dim dValue As Boolean
                Dim dADT As Integer
                Dim dAE As Boolean
                Dim dLE As Boolean

                If tVer >= 1 Then

                    Dim vtime As Date
                    ' One timestamp is taken before the loop, because the file stores no times.
                    ' Every restored value and limit therefore carries the same load time, in UTC
                    ' or local time as ModuleCommon.TimeStampIsUTC selects.
                    If ModuleCommon.TimeStampIsUTC Then
                        vtime = Date.UtcNow
                    Else
                        vtime = Date.Now
                    End If

                    ' The file has no record count or end marker, so this loop only ends when a
                    ' Deserialize call fails, normally on reaching the end of the stream.
                    Do While (1 = 1)

                        'Get Data Information
                        Try
                            ' Deserialize returns Object, and the assignments below convert it
                            ' implicitly to each local's type. A stored type that cannot convert
                            ' throws and ends loading, just as the end of the file does.
                            tTagPath = bformatter.Deserialize(fs)
                            tTagName = bformatter.Deserialize(fs)
                            'Get value
                            vSet = bformatter.Deserialize(fs)
                            ' The value is read back as Object, so it keeps whatever type the tag
                            ' held when it was stored.
                            If vSet = True Then vValue = bformatter.Deserialize(fs)

                            ' Each section is read as a flag and then, only when True, its fields,
                            ' which mirrors the writer's single False for absent or bad-quality
                            ' limits.
                            nSet = bformatter.Deserialize(fs)
                            If nSet Then
                                nValue = bformatter.Deserialize(fs)
                                ' Example: a version 2 file carries Value and AlarmDelayTime in
                                ' each set section, so only those two are read here. Reading a
                                ' field the file does not hold would shift every later read.
                                If tVer >= 2 Then nADT = bformatter.Deserialize(fs)
                                If tVer >= 3 Then nADB = bformatter.Deserialize(fs)
                                ' The five fields read under this version test must stay in the
                                ' writer's order: HighRange, LowRange, AlarmEnable, LatchEnable,
                                ' LimitWrites.
                                If tVer >= 4 Then
                                    nHR = bformatter.Deserialize(fs)
                                    nLR = bformatter.Deserialize(fs)
                                    nAE = bformatter.Deserialize(fs)
                                    nLE = bformatter.Deserialize(fs)
                                    nLW = bformatter.Deserialize(fs)
                                End If
                            End If

                            ' The remaining sections repeat the same flag-then-fields pattern.
                            hhSet = bformatter.Deserialize(fs)
                            If hhSet Then
                                hhValue = bformatter.Deserialize(fs)
                                If tVer >= 2 Then hhADT = bformatter.Deserialize(fs)
                                If tVer >= 3 Then hhADB = bformatter.Deserialize(fs)
                                If tVer >= 4 Then
                                    hhHR = bformatter.Deserialize(fs)
                                    hhLR = bformatter.Deserialize(fs)
                                    hhAE = bformatter.Deserialize(fs)
                                    hhLE = bformatter.Deserialize(fs)
                                    hhLW = bformatter.Deserialize(fs)
                                End If
                            End If

                            lSet = bformatter.Deserialize(fs)
                            If lSet Then
                                lValue = bformatter.Deserialize(fs)
                                If tVer >= 2 Then lADT = bformatter.Deserialize(fs)
                                If tVer >= 3 Then lADB = bformatter.Deserialize(fs)
                                If tVer >= 4 Then
                                    lHR = bformatter.Deserialize(fs)
                                    lLR = bformatter.Deserialize(fs)
                                    lAE = bformatter.Deserialize(fs)
                                    lLE = bformatter.Deserialize(fs)
                                    lLW = bformatter.Deserialize(fs)
                                End If
                            End If

                            llSet = bformatter.Deserialize(fs)
                            If llSet Then
                                llValue = bformatter.Deserialize(fs)
                                If tVer >= 2 Then llADT = bformatter.Deserialize(fs)
                                If tVer >= 3 Then llADB = bformatter.Deserialize(fs)
                                If tVer >= 4 Then
                                    llHR = bformatter.Deserialize(fs)
                                    llLR = bformatter.Deserialize(fs)
                                    llAE = bformatter.Deserialize(fs)
                                    llLE = bformatter.Deserialize(fs)
                                    llLW = bformatter.Deserialize(fs)
                                End If
                            End If

                            rcSet = bformatter.Deserialize(fs)
                            If rcSet Then
                                rcValue = bformatter.Deserialize(fs)
                                If tVer >= 2 Then rcADT = bformatter.Deserialize(fs)
                                If tVer >= 3 Then rcADB = bformatter.Deserialize(fs)
                                If tVer >= 4 Then
                                    rcHR = bformatter.Deserialize(fs)
                                    rcLR = bformatter.Deserialize(fs)
                                    rcAE = bformatter.Deserialize(fs)
                                    rcLE = bformatter.Deserialize(fs)
                                    rcLW = bformatter.Deserialize(fs)
                                End If
                            End If

                            ' The digital section has no deadband, so version 3 adds nothing here
                            ' and version 4 adds only AlarmEnable and LatchEnable.
                            dSet = bformatter.Deserialize(fs)
                            If dSet Then
                                dValue = bformatter.Deserialize(fs)
                                If tVer >= 2 Then dADT = bformatter.Deserialize(fs)
                                ' These two are read in the writer's order, AlarmEnable before
                                ' LatchEnable.
                                If tVer >= 4 Then
                                    dAE = bformatter.Deserialize(fs)
                                    dLE = bformatter.Deserialize(fs)
                                End If
                            End If

                        Catch
                            'Dispose of all streams
                            Try
                                ' This is the normal exit: the end of the file, or a partial
                                ' record, closes the stream. A partial record's fields are
                                ' dropped, while every earlier complete record has already been
                                ' applied.
                                If fs IsNot Nothing Then fs.Close()
                            Catch
                            End Try
                            ' Leaving here skips the close further down, which runs only when the
                            ' version is below 1.
                            Exit Sub
                        End Try

                        'Try to set values
                        If vSet Or nSet Or hhSet Or lSet Or llSet Or rcSet Or dSet Then
                            ' An empty path marks a tag stored directly under BaseGroup; other
                            ' paths are resolved from the base group.
                            If tTagPath = "" Then
                                tlay = OASTags.BaseGroup
                            Else
                                tlay = OASTagGroups.GetGroupFromBase(tTagPath)
                            End If
                            ' A record whose group or tag no longer exists is skipped without
                            ' logging, and reading continues with the next record.
                            If Not tlay Is Nothing Then
                                Try
                                    ' Any exception while setting one tag's fields is caught below
                                    ' and logged, and loading continues with the next record.
                                    tTag = tlay.GetTag(tTagName)
                                    If Not tTag Is Nothing Then
                                        'Set Value
                                        If vSet Then
                                            ' Both timestamps are set to the single load time
                                            ' before the value is applied.
                                            tTag.Value.SetCommonTime(vtime)
                                            tTag.Value.SetValueTime(vtime)
                                            tTag.Value.SetValue(vValue)
                                        End If
                                        'Set Normal Limits 
                                        If nSet AndAlso tTag.IsHighHighAlarmLimit Then
                                            ' A stored limit is applied only if the tag still has
                                            ' that limit configured; otherwise its fields are read
                                            ' and dropped.
                                            tTag.HighHighAlarmLimit.SetCommonTime(vtime)
                                            tTag.HighHighAlarmLimit.SetValueTime(vtime)
                                            ' Fields the file's version does not carry are left at
                                            ' the limit's current settings rather than reset.
                                            If tVer >= 2 Then tTag.HighHighAlarmLimit.AlarmDelayTime = nADT
                                            If tVer >= 3 Then tTag.HighHighAlarmLimit.AlarmDeadband = nADB
                                            ' Value is set after the delay time and deadband, and
                                            ' before the version 4 range and flag fields.
                                            tTag.HighHighAlarmLimit.Value = nValue
                                            If tVer >= 4 Then
                                                tTag.HighHighAlarmLimit.HighRange = nHR
                                                tTag.HighHighAlarmLimit.LowRange = nLR
                                                tTag.HighHighAlarmLimit.LimitWrites = nLW
                                                tTag.HighHighAlarmLimit.LatchEnable = nLE
                                                tTag.HighHighAlarmLimit.AlarmEnable = nAE
                                            End If
                                        End If
                                        ' The second section's values are applied to the high
                                        ' limit, matching the second section the writer produced.
                                        If hhSet AndAlso tTag.IsHighAlarmLimit Then
                                            tTag.HighAlarmLimit.SetCommonTime(vtime)
                                            tTag.HighAlarmLimit.SetValueTime(vtime)
                                            If tVer >= 2 Then tTag.HighAlarmLimit.AlarmDelayTime = hhADT
                                            If tVer >= 3 Then tTag.HighAlarmLimit.AlarmDeadband = hhADB
                                            tTag.HighAlarmLimit.Value = hhValue
                                            If tVer >= 4 Then
                                                tTag.HighAlarmLimit.HighRange = hhHR
                                                tTag.HighAlarmLimit.LowRange = hhLR
                                                tTag.HighAlarmLimit.LimitWrites = hhLW
                                                tTag.HighAlarmLimit.LatchEnable = hhLE
                                                tTag.HighAlarmLimit.AlarmEnable = hhAE
                                            End If
                                        End If
                                        'Set Normal Limits 
                                        If lSet AndAlso tTag.IsLowAlarmLimit Then
                                            tTag.LowAlarmLimit.SetCommonTime(vtime)
                                            tTag.LowAlarmLimit.SetValueTime(vtime)
                                            If tVer >= 2 Then tTag.LowAlarmLimit.AlarmDelayTime = lADT
                                            If tVer >= 3 Then tTag.LowAlarmLimit.AlarmDeadband = lADB
                                            tTag.LowAlarmLimit.Value = lValue
                                            If tVer >= 4 Then
                                                tTag.LowAlarmLimit.HighRange = lHR
                                                tTag.LowAlarmLimit.LowRange = lLR
                                                tTag.LowAlarmLimit.LimitWrites = lLW
                                                tTag.LowAlarmLimit.LatchEnable = lLE
                                                tTag.LowAlarmLimit.AlarmEnable = lAE
                                            End If
                                        End If
                                        'Set LL Normal Limits 
                                        If llSet AndAlso tTag.IsLowLowAlarmLimit Then
                                            tTag.LowLowAlarmLimit.SetCommonTime(vtime)
                                            tTag.LowLowAlarmLimit.SetValueTime(vtime)
                                            If tVer >= 2 Then tTag.LowLowAlarmLimit.AlarmDelayTime = llADT
                                            If tVer >= 3 Then tTag.LowLowAlarmLimit.AlarmDeadband = llADB
                                            tTag.LowLowAlarmLimit.Value = llValue
                                            If tVer >= 4 Then
                                                tTag.LowLowAlarmLimit.HighRange = llHR
                                                tTag.LowLowAlarmLimit.LowRange = llLR
                                                tTag.LowLowAlarmLimit.LimitWrites = llLW
                                                tTag.LowLowAlarmLimit.LatchEnable = llLE
                                                tTag.LowLowAlarmLimit.AlarmEnable = llAE
                                            End If
                                        End If
                                        If rcSet AndAlso tTag.IsROCAlarmLimit Then
                                            tTag.ROCAlarmLimit.SetCommonTime(vtime)
                                            tTag.ROCAlarmLimit.SetValueTime(vtime)
                                            If tVer >= 2 Then tTag.ROCAlarmLimit.AlarmDelayTime = rcADT
                                            If tVer >= 3 Then tTag.ROCAlarmLimit.AlarmDeadband = rcADB
                                            tTag.ROCAlarmLimit.Value = rcValue
                                            If tVer >= 4 Then
                                                tTag.ROCAlarmLimit.HighRange = rcHR
                                                tTag.ROCAlarmLimit.LowRange = rcLR
                                                tTag.ROCAlarmLimit.LimitWrites = rcLW
                                                tTag.ROCAlarmLimit.LatchEnable = rcLE
                                                tTag.ROCAlarmLimit.AlarmEnable = rcAE
                                            End If
                                        End If
                                        ' The digital limit is restored with its delay time,
                                        ' Boolean value and, from version 4, its latch and enable
                                        ' flags.
                                        If dSet AndAlso tTag.IsDigitalAlarmLimit Then
                                            tTag.DigitalAlarmLimit.SetCommonTime(vtime)
                                            tTag.DigitalAlarmLimit.SetValueTime(vtime)
                                            ' No deadband or range is set here, since the file
                                            ' holds none for the digital limit.
                                            If tVer >= 2 Then tTag.DigitalAlarmLimit.AlarmDelayTime = dADT
                                            tTag.DigitalAlarmLimit.Value = dValue
                                            If tVer >= 4 Then
                                                tTag.DigitalAlarmLimit.LatchEnable = dLE
                                                tTag.DigitalAlarmLimit.AlarmEnable = dAE
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' The log names the tag by path and name, or by name alone for
                                    ' a tag in BaseGroup.
                                    If OASLogs.m_LogErrors Then
                                        If tTagPath = "" Then
                                            OASLogs.LogError("LoadRealTimeValues: Setting Values for Tag: " & tTagName & " Exception")
                                        Else
                                            OASLogs.LogError("LoadRealTimeValues: Setting Values for Tag: " & tTagPath & "." & tTagName & " Exception")
                                        End If
                                    End If
                                End Try
                            End If
                        End If
                    Loop
                End If
                ' This runs only when the version is below 1, because every other run leaves from
                ' the record loop's catch.
                fs.Close()

            Catch ex As Exception
                ' This handles failures to open the file or read the version, such as a missing
                ' file. No tags have been changed by this point.
                If OASLogs.m_LogErrors Then OASLogs.LogError("LoadRealTimeValues: Exception")
                Try
                    If fs IsNot Nothing Then fs.Close()
                Catch
                End Try
                Exit Sub
            End Try

        Catch ex As Exception
            ' This catches only what escapes the inner try, so inner failures are logged there and
            ' not here.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: LoadRealTimeValues: Main Exception")
        End Try

    End Sub

End Class
