' Saves and restores tag totals as one flat object array, converted to and from bytes by
' ClassByteConvertOldVersion. StoreTotals writes version 2 first. Then, for each tag whose value
' has a total, it writes the tag's m_Tags key followed by the values from GetTotalValues.
' LoadTotals walks the decoded array with a moving index, matches each path back to m_Tags and
' passes the array to that tag's SetTotalValues. A path starting with a single backslash is
' resolved against OASSystem.baseDir, and CheckIfRetainTotalsDirectoryExists creates the folder.
Imports System.IO

Friend Class OASTotals

    Friend Shared EnableRetainTotals As Boolean = False
    Friend Shared TotalsFilePath As String = "\RetainValues" & Path.DirectorySeparatorChar & "OAS.Totals"
    Friend Shared RetainTotalsFrequency As Integer = 0  '0 = Disabled. Otherwise how often stored in Seconds
    Friend Shared m_RetainTotalsFrequencyLastTime As DateTime = OASTime.dt1970


    Friend Shared Sub LoadTotals()

        Try

            Dim baseTotalsFile As String

            If TotalsFilePath.StartsWith("\") AndAlso Not TotalsFilePath.StartsWith("\\") Then
                baseTotalsFile = OASSystem.baseDir & TotalsFilePath.Remove(0, 1)
            Else
                baseTotalsFile = TotalsFilePath
            End If

            ' A missing file makes ReadAllBytes throw. The error is logged and no tag is changed.
            Dim allbytesFromFile() As Byte = File.ReadAllBytes(baseTotalsFile)

            Dim byteObjects() As Object = ClassByteConvertOldVersion.FromByte(allbytesFromFile)

            Dim atIndex As Integer = 0
            Dim TotalObjects As Integer = byteObjects.GetLength(0)

            ' Index 0 holds the version, and the cursor then moves to the first tag path.
            Dim version As Integer = CInt(byteObjects(atIndex))
            atIndex += 1
            ' The lock is held across the whole restore, so lookups and updates see an unchanging
            ' m_Tags.
            SyncLock OASTags.m_Tags

                Do Until atIndex >= TotalObjects - 1
                    ' Each record is read as a full tag path, then a Boolean flag, then the tag's
                    ' values starting at atIndex, which SetTotalValues receives together with the
                    ' whole array.
                    Dim fullTagPath As String = CStr(byteObjects(atIndex))
                    atIndex += 1
                    Dim HasTotalValues As Boolean = CBool(byteObjects(atIndex))
                    atIndex += 1

                    ' Lookups use the same m_Tags keys that StoreTotals writes, so a path saved
                    ' under a different key finds no tag.
                    If HasTotalValues = True AndAlso OASTags.m_Tags.ContainsKey(fullTagPath) = True Then
                        Dim aTag As ClassParameter = CType(OASTags.m_Tags(fullTagPath), ClassTag).Value
                        aTag.SetTotalValues(byteObjects, atIndex)
                    ElseIf HasTotalValues = True Then
                        ' A tag no longer configured: its values are passed over by the length
                        ' stored after their version, counted from the version as SetTotalValues does.
                        atIndex += CInt(byteObjects(atIndex + 1))
                    End If

                Loop
            End SyncLock


        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: LoadTotals: Main Exception")

        End Try

    End Sub

    Friend Shared Sub StoreTotals()

        If EnableRetainTotals = False Then Exit Sub

        'version 2 13.2021
        Try

            Dim ToBytesObjects As New List(Of Object)
            ' The version is the first element on its own, and LoadTotals reads it from index 0.
            ToBytesObjects.Add(2) 'version

            SyncLock OASTags.m_Tags
                For Each item In OASTags.m_Tags

                    Dim aTag As ClassTag = CType(item.Value, ClassTag)
                    ' Tags without a total add nothing, so the file holds records only for tags
                    ' that have totals.
                    If aTag.Value.HasTotal = False Then Continue For

                    Dim fullTagPath As String = item.Key
                    ToBytesObjects.Add(fullTagPath) 'fullTagPath

                    ToBytesObjects.AddRange(aTag.Value.GetTotalValues)

                Next
            End SyncLock

            Try

                Dim baseTotalsFile As String

                If TotalsFilePath.StartsWith("\") AndAlso Not TotalsFilePath.StartsWith("\\") Then
                    baseTotalsFile = OASSystem.baseDir & TotalsFilePath.Remove(0, 1)
                Else
                    baseTotalsFile = TotalsFilePath
                End If

                ' File.WriteAllBytes replaces any existing file. Errors while resolving the path
                ' or writing the file end in the empty Catch below without a log entry, while
                ' failures during collection reach the outer log.
                File.WriteAllBytes(baseTotalsFile, ClassByteConvertOldVersion.ToByte(ToBytesObjects.ToArray))

            Catch ex As Exception

            End Try


        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: StoreTotals: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Works like CheckIfRetainTimeOnAndCountDirectoryExists, but for TotalsFilePath. It exits when
    ''' retaining is off or the path is empty, unset or "C:\". Otherwise it creates the folder part
    ''' of the resolved path if that folder is missing, swallowing any error.
    ''' </summary>
    Friend Shared Sub CheckIfRetainTotalsDirectoryExists()

        If EnableRetainTotals = False _
            Or TotalsFilePath = "" _
            Or TotalsFilePath = "C:\" _
        Then Exit Sub

        'check if RetainValues directory exist. If not create it

        Try

            Dim baseTotalsFile As String

            If TotalsFilePath.StartsWith("\") AndAlso Not TotalsFilePath.StartsWith("\\") Then
                baseTotalsFile = OASSystem.baseDir & TotalsFilePath.Remove(0, 1)
            Else
                baseTotalsFile = TotalsFilePath
            End If

            Dim DirectorySeperators() As String = baseTotalsFile.Split(Path.DirectorySeparatorChar)

            If DirectorySeperators Is Nothing Then Exit Sub
            If DirectorySeperators.Length < 2 Then Exit Sub

            Dim FileName As String = DirectorySeperators(DirectorySeperators.Length - 1)
            Dim DirectoryPath As String = baseTotalsFile.Remove(baseTotalsFile.Length - FileName.Length, FileName.Length)
            If DirectoryPath.EndsWith(Path.DirectorySeparatorChar) Then DirectoryPath = DirectoryPath.Remove(DirectoryPath.Length - 1, 1)

            If Not Directory.Exists(DirectoryPath) Then
                Try
                    Directory.CreateDirectory(DirectoryPath)
                Catch : End Try
            End If

        Catch : End Try


    End Sub

End Class
