' Saves per-tag time-on and count records to a binary file, restores them, and builds a text
' summary of transitions. StoreTimeAndCounts collects the storable records from every enabled tag
' while holding the OASTags.m_Tags lock, then writes a version integer followed by the list.
' LoadTimeAndCounts reads both back in that order and hands each record to the tag found from its
' dotted path. Every file method resolves the configured path the same way.
' CheckIfRetainTimeOnAndCountDirectoryExists creates the target folder; without it, the store's
' FileStream throws and the error is only logged.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Friend Class OASTimeOnAndCounts

    Friend Shared EnableTimeOnAndCountFile As Boolean = False
    ''' <summary>
    ''' A single leading backslash makes this path relative: the methods below drop that backslash
    ''' and prepend OASSystem.baseDir. A path that starts with two backslashes is used unchanged.
    ''' </summary>
    Friend Shared TimeOnAndCountFilePath As String = "\RetainValues" & Path.DirectorySeparatorChar & "OAS.TimesAndCounts"

    Friend Shared RetainTimeOnAndCountFrequency As Integer = 0  '0 = Disabled. Otherwise how often stored in Seconds
    Friend Shared m_RetainTimeOnAndCountFrequencyLastTime As DateTime = OASTime.dt1970

    ''' <summary>
    ''' Returns the header, the text of each reporting tag and a total of their counts, or an empty
    ''' string if anything throws. Each tag's info array is read as flag, text, count. For example,
    ''' two reporting tags with counts 3 and 4 give a total of 7.
    ''' </summary>
    Friend Shared Function CountsOnAllTimesOn() As String

        Try

            Dim sb As New Text.StringBuilder
            sb.AppendLine("Time On and Counts Transitions:")

            Dim PostTransitions As Integer = 0
            ' The lock is held for the whole enumeration, so other code that locks m_Tags cannot
            ' change the collection during the loop.
            SyncLock OASTags.m_Tags
                For Each tag As ClassTag In OASTags.m_Tags.Values
                    Dim infoObject() As Object = tag.GetTimeOnAndCountInfo
                    If CBool(infoObject(0)) = True Then
                        Dim strText As String = CStr(infoObject(1))
                        sb.Append(strText)

                        Dim count As Integer = CInt(infoObject(2))
                        PostTransitions += count
                    End If

                Next

            End SyncLock

            sb.AppendLine(" Total number of transitions: " & PostTransitions.ToString)

            Return sb.ToString


        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: CountsOnAllTimesOn: Main Exception: " & ex.Message)

        End Try

        Return ""

    End Function

    Friend Shared Sub CheckIfRetainTimeOnAndCountDirectoryExists()

        ' VB's = treats Nothing as an empty string, so an unset path also exits here. Or evaluates
        ' all three tests.
        If EnableTimeOnAndCountFile = False _
            Or TimeOnAndCountFilePath = "" _
            Or TimeOnAndCountFilePath = "C:\" _
        Then Exit Sub

        'check if RetainValues directory exist. If not create it

        Try

            Dim baseTimeOnAndCountFile As String

            If TimeOnAndCountFilePath.StartsWith("\") AndAlso Not TimeOnAndCountFilePath.StartsWith("\\") Then
                baseTimeOnAndCountFile = OASSystem.baseDir & TimeOnAndCountFilePath.Remove(0, 1)
            Else
                baseTimeOnAndCountFile = TimeOnAndCountFilePath
            End If

            ' Example: "D:\Data\OAS.TimesAndCounts" splits into three parts. The last part is the
            ' file name; removing it leaves "D:\Data\", and trimming the trailing separator gives
            ' "D:\Data". A path with no separator gives a single part and exits.
            Dim DirectorySeperators() As String = baseTimeOnAndCountFile.Split(Path.DirectorySeparatorChar)

            If DirectorySeperators Is Nothing Then Exit Sub
            If DirectorySeperators.Length < 2 Then Exit Sub

            Dim FileName As String = DirectorySeperators(DirectorySeperators.Length - 1)
            Dim DirectoryPath As String = baseTimeOnAndCountFile.Remove(baseTimeOnAndCountFile.Length - FileName.Length, FileName.Length)
            If DirectoryPath.EndsWith(Path.DirectorySeparatorChar) Then DirectoryPath = DirectoryPath.Remove(DirectoryPath.Length - 1, 1)

            If Not Directory.Exists(DirectoryPath) Then
                Try
                    ' CreateDirectory failures are swallowed. A later store then fails when it
                    ' opens the file, and that failure is logged there.
                    Directory.CreateDirectory(DirectoryPath)
                Catch : End Try
            End If

        Catch : End Try


    End Sub

    Friend Shared Sub StoreTimeAndCounts()

        If EnableTimeOnAndCountFile = False Then Exit Sub

        Try

            'Serialize all objects
            Dim ToSerializeObjects As New List(Of Object)

            SyncLock OASTags.m_Tags
                For Each tag In OASTags.m_Tags.Values
                    Dim aTag As ClassTag = tag
                    ' Tags without time-on and count enabled add nothing. A tag may return several
                    ' records, and all of them go into one flat list.
                    If aTag.HasATimeOnAndCountEnabled = False Then Continue For

                    Dim storeTimeAndCount As ClassTimeOnAndCountForStoring() = aTag.GetTimeOnAndCountForStoring
                    If storeTimeAndCount IsNot Nothing Then
                        For x = 0 To storeTimeAndCount.GetLength(0) - 1
                            ToSerializeObjects.Add(storeTimeAndCount(x))
                        Next
                    End If

                Next
            End SyncLock

            Dim fs As FileStream = Nothing
            Try

                Dim baseTimeOnAndCountFile As String

                If TimeOnAndCountFilePath.StartsWith("\") AndAlso Not TimeOnAndCountFilePath.StartsWith("\\") Then
                    baseTimeOnAndCountFile = OASSystem.baseDir & TimeOnAndCountFilePath.Remove(0, 1)
                Else
                    baseTimeOnAndCountFile = TimeOnAndCountFilePath
                End If

                ' Everything is serialized into memory first and the file is opened only
                ' afterwards, so a serialization failure leaves the existing file untouched.
                ' FileMode.Create then replaces the file's contents.
                Dim ms As New MemoryStream
                Dim formatter As New BinaryFormatter
                formatter.Binder = TypeOnlyBinder.Default

                'Serialize what version are we serializing to allow for future
                Dim version As Integer = 1
                ' The version is written as its own object ahead of the list, and
                ' LoadTimeAndCounts deserializes the two in that same order.
                formatter.Serialize(ms, version)

                'Serialize all objects
                formatter.Serialize(ms, ToSerializeObjects)

                fs = New FileStream(baseTimeOnAndCountFile, FileMode.Create)
                ms.WriteTo(fs)

                fs.Close()

            Catch ex As Exception
                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: StoreTimeAndCounts: Exception: " & ex.Message)
                Try
                    If fs IsNot Nothing Then fs.Close()
                Catch : End Try

            End Try

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: StoreTimeAndCounts: Main Exception")

        End Try


    End Sub


    ''' <summary>
    ''' Restores stored records into matching tags. It does not check EnableTimeOnAndCountFile. A
    ''' missing or unreadable file is logged and ends the load before any tag is changed.
    ''' </summary>
    Friend Shared Sub LoadTimeAndCounts()

        'load serialized file if exist
        Try

            Dim LoadedTimeAndCounts As List(Of Object) = Nothing
            Dim fs As FileStream = Nothing

            Try

                Dim baseTimeOnAndCountFile As String

                If TimeOnAndCountFilePath.StartsWith("\") AndAlso Not TimeOnAndCountFilePath.StartsWith("\\") Then
                    baseTimeOnAndCountFile = OASSystem.baseDir & TimeOnAndCountFilePath.Remove(0, 1)
                Else
                    baseTimeOnAndCountFile = TimeOnAndCountFilePath
                End If

                fs = New FileStream(baseTimeOnAndCountFile, FileMode.Open)
                Dim formatter As New BinaryFormatter
                formatter.Binder = TypeOnlyBinder.Default

                'Get Version if current serialized data. This is require to allow for future formats to be changed
                Dim version As Integer = formatter.Deserialize(fs)
                ' A version below 1 leaves LoadedTimeAndCounts as Nothing, so nothing is restored.
                If version >= 1 Then
                    Dim deserializeTimeAndCounts As IEnumerable = formatter.Deserialize(fs)

                    'Deserialize TimeAndCounts
                    LoadedTimeAndCounts = New List(Of Object)
                    If deserializeTimeAndCounts IsNot Nothing Then
                        For Each o In deserializeTimeAndCounts
                            LoadedTimeAndCounts.Add(o)
                        Next
                    End If

                End If

                fs.Close()

            Catch ex As Exception
                If OASLogs.m_LogErrors = True Then OASLogs.LogError("LoadTimeAndCounts: Exception")

                Try
                    If fs IsNot Nothing Then fs.Close()
                Catch : End Try

                Exit Sub

            End Try


            'Restore all TimeAndCounts
            If LoadedTimeAndCounts Is Nothing Then Exit Sub

            Dim totalTimeAndCounts As Integer = LoadedTimeAndCounts.Count
            If totalTimeAndCounts <= 0 Then Exit Sub

            Dim loadedTimeAndCount As ClassTimeOnAndCountForStoring
            Dim aGroup As ClassGroup
            Dim aTag As ClassTag
            Dim aFullTagPath As String, tagName As String
            Dim splitTagPath() As String

            Dim sb As New Text.StringBuilder

            For x = 0 To totalTimeAndCounts - 1
                ' Each record has its own Try, so a record of the wrong type, a bad path or a
                ' failing tag update skips only that record.
                Try

                    loadedTimeAndCount = LoadedTimeAndCounts.Item(x)

                    aFullTagPath = loadedTimeAndCount.FullTagPath

                    ' The last dot-separated segment is the tag name and the rest is the group
                    ' path. Example: "Plant.Line1.Motor" gives tagName "Motor", and removing its 5
                    ' characters plus the dot leaves "Plant.Line1". A path without a dot resolves
                    ' against OASTags.BaseGroup.
                    splitTagPath = aFullTagPath.Split(".")
                    If splitTagPath.GetLength(0) <= 0 Then Continue For

                    If splitTagPath.GetLength(0) > 1 Then
                        sb.Length = 0
                        sb.Append(aFullTagPath)

                        tagName = splitTagPath(splitTagPath.GetLength(0) - 1)
                        sb.Remove(sb.Length - tagName.Length - 1, tagName.Length + 1)
                    Else
                        tagName = aFullTagPath
                        sb.Length = 0
                    End If

                    Dim fullGroupPath As String = sb.ToString
                    If fullGroupPath = "" Then
                        aGroup = OASTags.BaseGroup
                    Else
                        aGroup = OASTagGroups.GetGroupFromBase(fullGroupPath)
                    End If

                    ' Records whose group or tag cannot be found are skipped without logging.
                    If aGroup Is Nothing Then Continue For
                    Try
                        aTag = aGroup.GetTag(tagName)
                        If aTag IsNot Nothing Then aTag.SetTimeOnAndCountForStoring(loadedTimeAndCount)
                    Catch : End Try

                Catch : End Try
            Next

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: LoadTimeAndCounts: Main Exception: " & ex.Message)

        End Try

    End Sub

End Class
