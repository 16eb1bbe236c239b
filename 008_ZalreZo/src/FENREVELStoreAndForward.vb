' Manages the folder that holds buffered data log files. It names new log files, makes sure the
' folder exists, and gathers an instance's buffered files into a sorted list shared through
' ModuleCommon.DataBufferFileNamesHashtable. The shared path fields are read each time a method is
' called, so a change to them applies on the next call. File system errors are caught and dropped,
' which can leave the folder uncreated or the list empty.
Imports System.Collections.Concurrent
Imports System.IO

Imports ProtoBuf

Public Class FENREVELStoreAndForward
	Friend Shared StoreDataLogBufferToDisk As Boolean = True

	Friend Shared StoreDataLogBufferPath As String = "\StoreAndForward" & System.IO.Path.DirectorySeparatorChar

    Friend Shared DataLogBufferListForDisk As New ClassBufferListForDisk


    ''' <summary>
    ''' Absolute form of the folder under the application base directory; FreeDataLogBufferFileName
    ''' and GetAllBufferedFileNames use it as is, with no leading-backslash handling.
    ''' </summary>
    Friend Shared StoreDataLogBufferPathToUse As String = System.AppDomain.CurrentDomain.BaseDirectory & "StoreAndForward" & System.IO.Path.DirectorySeparatorChar

    ''' <summary>
    ''' The name of a new data log buffer file for the group in StoreDataLogBufferPathToUse:
    ''' "DataLog_", the group, "_DataLog", a UTC stamp to the second and ".dlb". A name already in
    ''' use this second is waited out until the next second.
    ''' </summary>
    Friend Shared Function FreeDataLogBufferFileName(groupName As String) As String
        Dim fileName As String = "DataLog_" & groupName & "_DataLog" & Date.UtcNow.ToString("yyyyMMddHHmmss") & ".dlb"
        ' The stamp changes only once a second, so polling every 100 ms means a clash costs about
        ' ten polls; for group "G" the name is DataLog_G_DataLog, the 14-digit stamp and ".dlb".
        Do While File.Exists(StoreDataLogBufferPathToUse & fileName)
            Threading.Thread.Sleep(100)
            fileName = "DataLog_" & groupName & "_DataLog" & Date.UtcNow.ToString("yyyyMMddHHmmss") & ".dlb"
        Loop
        Return fileName
    End Function

    Friend Shared Sub CheckIfBufferDirectoryExists()
        If StoreDataLogBufferToDisk Then
            ' An empty path or the bare C:\ root is skipped, so no folder is created for either.
            If StoreDataLogBufferPathToUse = "" Or StoreDataLogBufferPathToUse = "C:\" Then
                Exit Sub
            End If

            Try
                Dim DirectoryToUse As String = StoreDataLogBufferPathToUse

                ' A single leading backslash is read as relative to FENREVELSystem.baseDir, so
                ' "\StoreAndForward\" becomes baseDir & "StoreAndForward\". A "\\" share path is
                ' used as given.
                If StoreDataLogBufferPathToUse.StartsWith("\") AndAlso Not StoreDataLogBufferPathToUse.StartsWith("\\") Then
                    DirectoryToUse = FENREVELSystem.baseDir & StoreDataLogBufferPathToUse.Remove(0, 1)
                Else
                    DirectoryToUse = StoreDataLogBufferPathToUse
                End If

                ' The trailing separator is dropped before the existence check and the create.
                If DirectoryToUse.EndsWith(IO.Path.DirectorySeparatorChar) Then
                    DirectoryToUse = DirectoryToUse.Remove(DirectoryToUse.Length - 1, 1)
                End If

                If Directory.Exists(DirectoryToUse) = False Then
                    Try
                        System.IO.Directory.CreateDirectory(DirectoryToUse)
                    Catch XX As Exception

                    End Try
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Friend Shared Sub GetAllBufferedFileNames(ByVal localInstanceName As String, ByVal IsCSVFile As Boolean)
        Dim DirectoryToUse As String = StoreDataLogBufferPathToUse
        Dim FilePrefix As String = "DataSrc_"
        Dim FileSuffix As String = "_DataSrc"
        If IsCSVFile Then
            FilePrefix = "DataCSV_"
            FileSuffix = "_DataCSV"
        End If
        ' For instance "Pump1" with IsCSVFile False the pattern is DataSrc_Pump1_DataSrc*.dlb;
        ' with True it is DataCSV_Pump1_DataCSV*.dlb.
        Dim SearchPattern As String = FilePrefix & localInstanceName & FileSuffix & "*.dlb"

        Dim BufferedFileNames As List(Of Object)
        ' The lock covers only the lookup or insert of the per-instance list; the list is cleared
        ' and refilled after the lock is released, and any holder of that list sees the change.
        SyncLock ModuleCommon.DataBufferFileNamesHashtable
            If ModuleCommon.DataBufferFileNamesHashtable.ContainsKey(localInstanceName) Then
                BufferedFileNames = CType(ModuleCommon.DataBufferFileNamesHashtable(localInstanceName), List(Of Object))
            Else
                BufferedFileNames = New List(Of Object)
                ModuleCommon.DataBufferFileNamesHashtable.Add(localInstanceName, BufferedFileNames)
            End If
        End SyncLock

        BufferedFileNames.Clear()

        Try
            Dim BufferDirectory As New DirectoryInfo(DirectoryToUse)
            Dim FileName As String
            For Each BufferFile As FileInfo In BufferDirectory.GetFiles(SearchPattern)
                FileName = BufferFile.FullName
                BufferedFileNames.Add(FileName)
            Next
            ' Full paths are sorted with the default comparer; if GetFiles throws, nothing has
            ' been added and the list stays empty.
            If BufferedFileNames.Count > 1 Then
                BufferedFileNames.Sort()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
