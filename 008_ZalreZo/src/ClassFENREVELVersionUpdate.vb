' Replaces the files of a background update program with a new version taken from a downloaded
' zip, then relaunches it. Start calls Update, which works out the install root from
' FENREVELSystem.baseDir, extracts the zip named by JalbeRaVersion.UpdateZipFilePath, deletes the
' zip, kills the running JalbeRa processes, backs up the working folder's top-level files, copies
' the extracted files over the working folder, writes a parameter file and launches the new
' executable. Update records its progress in UpdateStep, and after a failure Start reads it to
' decide whether RestoreBackup copies the backup back. The path fields are filled in by Update and
' read by the helpers and by RestoreBackup, so Update must run first. Each file helper returns the
' exact string "Success" or an exception message.
Imports System.Threading
Imports System.IO

Public Class ClassFENREVELVersionUpdate


    ''' <summary>
    ''' Downloads folder chosen by the probing in Update. The zip extract folder is placed under it.
    ''' </summary>
    Private FTPFolder As String = ""
    Private localLastestVersionString As String = ""
    Private ZipFileExtractPath As String = ""
    Private WorkingDirectory As String = ""
    Private BackupDirectory As String = ""
    ''' <summary>
    ''' Install root with a trailing separator, one level above the program folder. The working,
    ''' backup and downloads paths are all built from it.
    ''' </summary>
    Private CurrentPath As String = ""
    ''' <summary>
    ''' Program folder, which is baseDir without its last character. It is passed to the relaunched
    ''' program in the parameter file.
    ''' </summary>
    Private ProgPath As String = ""
    ''' <summary>
    ''' Twenty minutes. Each WaitForExit in StopService waits up to CInt(1,200,000) milliseconds for
    ''' a killed process to exit.
    ''' </summary>
    Private ServiceControlTimeout As New TimeSpan(0, 20, 0)
    ''' <summary>
    ''' Last step reached by Update. After a failure Start maps it to an outcome: 4 or below needs
    ''' no rollback, 5 to 8 only reports the failure, and 9 or above triggers RestoreBackup.
    ''' </summary>
    Dim UpdateStep As Short

    ''' <summary>
    ''' Returns Update's result. On success it discards the backup and pauses. On failure it prints
    ''' a message chosen by UpdateStep, restores the backup from step 9 on, and then removes the
    ''' backup. For example, a failed copy of the new files leaves UpdateStep at 10, so the restore
    ''' runs.
    ''' </summary>
    Friend Function Start() As Boolean

        If Update() Then

            ' Once Update has succeeded the backup is no longer needed, so it is deleted.
            If BackupDirectory <> "" Then
                If Directory.Exists(BackupDirectory) Then
                    Try
                        'Remove the backup folder
                        If Directory.Exists(BackupDirectory) Then
                            Directory.Delete(BackupDirectory, True)
                        End If
                        Console.WriteLine("Removed Backup Directory " & BackupDirectory)
                        ' Flag 03 is set when a backup deletion fails. The first deletion that
                        ' succeeds afterwards logs a "removed" status once and clears the flag.
                        If JalbeRaVersion.SystemErrorUpdateOASVersion03 Then
                            JalbeRaVersion.SystemErrorUpdateOASVersion03 = False
                            FENREVELLogs.LogSystemError(0, False, "Update Version", "Update", "Status", 3, "Backup directory " & BackupDirectory & " removed.", False, False, "")
                        End If
                    Catch ex As Exception
                        ' Setting the flag lets a later successful deletion log the recovery
                        ' message.
                        JalbeRaVersion.SystemErrorUpdateOASVersion03 = True
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 3, "Unable to delete backup directory " & BackupDirectory, False, False, "", New StackFrame(0, True))
                        Console.WriteLine("Unable to remove Backup Directory " & BackupDirectory & vbNewLine & ex.Message)
                    End Try
                Else
                    ' A backup folder that is already gone counts as removed, so a pending
                    ' deletion error is cleared in the same way.
                    If JalbeRaVersion.SystemErrorUpdateOASVersion03 Then
                        JalbeRaVersion.SystemErrorUpdateOASVersion03 = False
                        FENREVELLogs.LogSystemError(0, False, "Update Version", "Update", "Status", 3, "Backup directory " & BackupDirectory & " removed.", False, False, "")
                    End If
                End If
            End If

            'Give the service time to stop fully before starting the service again.
            Thread.Sleep(5000)
            Return True
        Else

            ' Up to step 4 only the downloaded zip and the extract folder have been touched, so
            ' the installed files are unchanged.
            If UpdateStep <= 4 Then
                Console.WriteLine("Update Failed - No rollback required")
            End If

            ' Steps 5 to 8 cover stopping the running processes, but the backup and working
            ' folders are not touched yet, so nothing is restored.
            If UpdateStep > 4 And UpdateStep < 9 Then
                Console.WriteLine("Update Failed")
            End If

            ' From step 9 on, the backup folder is rebuilt and working files may already be
            ' overwritten, so the backup is copied back.
            If UpdateStep >= 9 Then
                Console.WriteLine("Update Failed - Restoring Backup")
                If RestoreBackup() Then
                    Console.WriteLine("Backup Restored")
                Else
                    Console.WriteLine("*** Backup Restore Failed ***")
                End If
            End If

            Console.WriteLine("*** Update Failed ***")


            ' The backup is deleted here whatever RestoreBackup returned, using the same flag 03
            ' handling as the success path.
            If BackupDirectory <> "" Then
                Try
                    'Remove the backup folder
                    If Directory.Exists(BackupDirectory) Then
                        Directory.Delete(BackupDirectory, True)
                    End If
                    Console.WriteLine("Removed Backup Directory " & BackupDirectory)
                    If JalbeRaVersion.SystemErrorUpdateOASVersion03 Then
                        JalbeRaVersion.SystemErrorUpdateOASVersion03 = False
                        FENREVELLogs.LogSystemError(0, False, "Update Version", "Update", "Status", 3, "Backup directory " & BackupDirectory & " removed.", False, False, "")
                    End If
                Catch ex As Exception
                    JalbeRaVersion.SystemErrorUpdateOASVersion03 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 3, "Unable to delete backup directory " & BackupDirectory, False, False, "", New StackFrame(0, True))
                    Console.WriteLine("Unable to remove Backup Directory " & BackupDirectory & vbNewLine & ex.Message)
                End Try
            End If


            ' Update has already logged the specific error, so Start only prints to the console
            ' and reports False.
            Return False
        End If
    End Function


    ''' <summary>
    ''' Runs the update steps in a fixed order. At each step a failure sets flag 02, logs the error
    ''' and returns False, which leaves UpdateStep at the value of that step. Exceptions that are
    ''' not handled by a step reach the outer Catch.
    ''' </summary>
    Private Function Update() As Boolean

        ' Flag 02 is left set by an earlier failed attempt. The start message is logged only in
        ' that case, and the flag is cleared so the message appears once.
        If JalbeRaVersion.SystemErrorUpdateOASVersion02 Then
            JalbeRaVersion.SystemErrorUpdateOASVersion02 = False
            FENREVELLogs.LogSystemError(0, False, "Update Version", "Update", "Status", 1, "Starting FENREVEL Version Update", False, False, "")
        End If

        Try


            'File names are based on the version provided during the initial check
            'copy the zip file to the fenrevel downloads folder

            'get the fenrevel root path
            CurrentPath = FENREVELSystem.baseDir.Remove(FENREVELSystem.baseDir.Length - 1)
            ' CurrentPath now holds baseDir with its final character dropped, which removes a
            ' trailing separator. ProgPath keeps this program folder.
            ProgPath = CurrentPath


            'remove the last subfolder - bin/netcoreapp3.1/
            Dim idx As Integer = CurrentPath.LastIndexOf(Path.DirectorySeparatorChar)
            ' Cutting at the last separator gives the parent folder. Example: "/opt/app/bin/"
            ' becomes "/opt/app/bin", then "/opt/app", then "/opt/app/". If no separator is found,
            ' the path is kept as it is and only a separator is appended.
            If idx > -1 Then
                CurrentPath = CurrentPath.Remove(idx)
            End If
            CurrentPath = CurrentPath & Path.DirectorySeparatorChar

            Dim FolderPath As String = "FENREVELDownloads"
            FTPFolder = CurrentPath & FolderPath
            ' Prefer the FENREVELDownloads folder, then the OEM-named one. If neither exists, fall
            ' back to FENREVELDownloads without creating it.
            If Not Directory.Exists(FTPFolder) Then
                FolderPath = OEMSettings.OEM_Short_Product_Name & " Downloads"
                FTPFolder = CurrentPath & FolderPath
                If Not Directory.Exists(FTPFolder) Then
                    FolderPath = "FENREVELDownloads"
                    FTPFolder = CurrentPath & FolderPath
                End If
            End If

            ' Example: "/opt/app/FENREVELDownloads/update-extract". Unzip deletes this folder
            ' before it extracts into it.
            ZipFileExtractPath = FTPFolder & Path.DirectorySeparatorChar & "update-extract"

            ' The backup mirrors the working folder name under Backup. Example: "/opt/app/" gives
            ' "/opt/app/fenrevel-update" and "/opt/app/Backup/fenrevel-update".
            If FENREVELSystem.LinuxOS Then
                WorkingDirectory = CurrentPath & "fenrevel-update"
            Else
                WorkingDirectory = CurrentPath & "FENREVEL Update"
            End If

            If FENREVELSystem.LinuxOS Then
                BackupDirectory = CurrentPath & "Backup" & Path.DirectorySeparatorChar & "fenrevel-update"
            Else
                BackupDirectory = CurrentPath & "Backup" & Path.DirectorySeparatorChar & "FENREVEL Update"
            End If

            Console.WriteLine("Starting Update...")
            Console.WriteLine("Update WorkingDirectory: " & WorkingDirectory)
            Console.WriteLine("BackupDirectory: " & BackupDirectory & vbNewLine)


            ' Resetting the counter keeps a value from an earlier run on this instance out of
            ' Start's rollback decision.
            UpdateStep = 0
            'copy the zip file to the fenrevel downloads folder
            UpdateStep = 1
            ' The zip path comes from JalbeRaVersion, not from FTPFolder. The folder probing
            ' above only decides where the extract goes.
            If Not File.Exists(JalbeRaVersion.UpdateZipFilePath) Then
                'there is no need to create the FENREVELDownloads folder. The FENREVEL VersionUpdate service will create it as required
                JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                ' Returning here leaves UpdateStep at 1, so Start reports that no rollback is
                ' needed.
                FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Download file " & JalbeRaVersion.UpdateZipFilePath & " could not be found.", False, False, "", New StackFrame(0, True))
                Console.WriteLine("*** Download file " & JalbeRaVersion.UpdateZipFilePath & " could not be found." & vbNewLine)
                Return False
            End If



            'Unzip the file into a new sub folder - the folder will be named with the same name as the zip file
            UpdateStep = 2
            Console.WriteLine("UpdateZipFilePath: " & JalbeRaVersion.UpdateZipFilePath)
            Console.WriteLine("ZipFileExtractPath: " & ZipFileExtractPath & vbNewLine)


            Dim results As String

            ' Unzip first clears any earlier extract folder, so files from an earlier attempt do
            ' not mix with the new ones.
            results = Unzip(JalbeRaVersion.UpdateZipFilePath, ZipFileExtractPath)
            If results <> "Success" Then
                Console.WriteLine(results & vbNewLine)
                JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Error extracting latest FENREVEL Update application from zip file." & vbNewLine & results, False, False, "", New StackFrame(0, True))
                Console.WriteLine("*** Error extracting latest FENREVEL Update application from zip file." & vbNewLine & results)
                Return False
            Else
                Console.WriteLine("Unzip Success" & vbNewLine)
            End If


            'Once files are extracted to the zip extract folder then delete the zip file from the FENREVELDownloads folder
            UpdateStep = 3
            ' The zip is deleted only after extraction has succeeded, so a failed extraction
            ' leaves the zip in place. DeleteFile treats a zip that is already gone as success.
            results = DeleteFile(JalbeRaVersion.UpdateZipFilePath)
            If results <> "Success" Then
                JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Error deleting FENREVEL Update zip file." & vbNewLine & results, False, False, "", New StackFrame(0, True))
                Console.WriteLine("*** Error deleting FENREVEL Update zip file." & vbNewLine & results)
                Return False
            Else
                Console.WriteLine("Delete Zip Success" & vbNewLine)
            End If

            UpdateStep = 4

            UpdateStep = 5

            'stop the fenrevel update service
            UpdateStep = 6

            ' The update program is stopped by killing its processes, which frees its files so
            ' they can be backed up and replaced. A failure here leaves UpdateStep at 6, so Start
            ' does not restore anything.
            results = StopService("FENREVEL Update")
            If results <> "Success" Then
                JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Error stopping FENREVEL Update Service." & vbNewLine & results, False, False, "", New StackFrame(0, True))
                Console.WriteLine("*** Error stopping FENREVEL Update Service." & vbNewLine & results)
                Return False
            Else
                Console.WriteLine("Stop FENREVEL Update Success" & vbNewLine)
            End If

            'backup the existing update files
            UpdateStep = 7

            'Just in case there was a previous backup copy then remove it
            UpdateStep = 8

            'remove the existing backup folder
            UpdateStep = 9

            ' Any backup left from an earlier run is removed first, so the new backup holds only
            ' the current files. A failed removal is logged but does not stop the update.
            If BackupDirectory <> "" Then
                If Directory.Exists(BackupDirectory) Then
                    Try
                        'Remove the backup folder
                        If Directory.Exists(BackupDirectory) Then
                            Directory.Delete(BackupDirectory, True)
                        End If
                        Console.WriteLine("Removed Backup Directory " & BackupDirectory)
                        If JalbeRaVersion.SystemErrorUpdateOASVersion03 Then
                            JalbeRaVersion.SystemErrorUpdateOASVersion03 = False
                            FENREVELLogs.LogSystemError(0, False, "Update Version", "Update", "Status", 3, "Backup directory " & BackupDirectory & " removed.", False, False, "")
                        End If
                    Catch ex As Exception
                        JalbeRaVersion.SystemErrorUpdateOASVersion03 = True
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 3, "Unable to delete backup directory " & BackupDirectory, False, False, "", New StackFrame(0, True))
                        Console.WriteLine("Unable to remove Backup Directory " & BackupDirectory & vbNewLine & ex.Message)
                    End Try
                End If
            End If

            'Create local backup folder
            If Not Directory.Exists(BackupDirectory) Then
                Try
                    ' CreateDirectory also creates the missing "Backup" parent folder.
                    Directory.CreateDirectory(BackupDirectory)
                Catch ex As Exception
                    JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Could not create back directory " & BackupDirectory & vbNewLine & results, False, False, "", New StackFrame(0, True))
                    Console.WriteLine("*** Could not create back directory " & BackupDirectory & vbNewLine & results)
                    Return False
                End Try
            End If

            'Create the working folder in the fenrevel folder if required
            If Not Directory.Exists(WorkingDirectory) Then
                Try
                    ' The working folder may not exist yet. Creating it lets the backup copy and
                    ' the new-file copy both run against an existing folder.
                    Directory.CreateDirectory(WorkingDirectory)
                Catch ex As Exception
                    JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Could not create directory " & WorkingDirectory & vbNewLine & results, False, False, "", New StackFrame(0, True))
                    Console.WriteLine("*** Could not create directory " & WorkingDirectory & vbNewLine & results)
                    Return False
                End Try
            End If

            'Copy the exising update files to the backup directory
            results = CopyFilesOnly(WorkingDirectory, BackupDirectory)
            ' A failure here leaves UpdateStep at 9, so Start copies back whatever part of the
            ' backup was written.
            If results <> "Success" Then
                JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Error backing up existing FENREVEL Update Service." & vbNewLine & results, False, False, "", New StackFrame(0, True))
                Console.WriteLine("*** Error backing up existing FENREVEL Update Service." & vbNewLine & results)
                Return False
            End If

            Console.WriteLine("Backup File Copy Success" & vbNewLine)

            ' From this step on, working files may be partly overwritten by the new version.
            UpdateStep = 10

            'copy the new update files to the FENREVEL update folder
            results = CopyDirectory(ZipFileExtractPath & Path.DirectorySeparatorChar & JalbeRaVersion.UpdateZipSubDirectory, WorkingDirectory)
            ' The new files come from the JalbeRaVersion.UpdateZipSubDirectory folder inside the
            ' extract folder. CopyDirectory overwrites files with the same name and leaves other
            ' existing files in place.
            If results <> "Success" Then
                JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Error updating existing FENREVEL Update Service." & vbNewLine & results, False, False, "", New StackFrame(0, True))
                Console.WriteLine("*** Error updating existing FENREVEL Update Service." & vbNewLine & results)
                Return False
            End If

            Console.WriteLine("New Files Copy Success" & vbNewLine)

            'remove the zip extract directory
            UpdateStep = 11
            ' Failing to remove the extract folder is only printed, because the new files are
            ' already in place. UpdateStep stays at 11.
            results = DeleteDirectory(ZipFileExtractPath)
            If results <> "Success" Then
                Console.WriteLine("Error Deleting Zip Extract Path " & ZipFileExtractPath & vbNewLine & results)
                Console.WriteLine(results & vbNewLine)
            Else
                Console.WriteLine("Delete Zip Directory Success" & vbNewLine & vbNewLine)
            End If

            'Create init parameters that get passed to the service startup. This replaced writing the data to the registry. 
            Try
                ' Four elements, indexes 0 to 3: the format number 2, the program folder, the zip
                ' path and the zip subfolder taken from JalbeRaVersion.
                Dim ParamBin(3) As Object
                ParamBin(0) = 2 'parameter format version
                ParamBin(1) = ProgPath
                ParamBin(2) = JalbeRaVersion.OASZipFilePath
                ParamBin(3) = JalbeRaVersion.OASZipSubDirectory
                Console.WriteLine("Writing parameters for FENREVEL Update service to " & WorkingDirectory & Path.DirectorySeparatorChar & "JalbeRaParameters.bin")
                File.WriteAllBytes(WorkingDirectory & Path.DirectorySeparatorChar & "JalbeRaParameters.bin", ClassByteConvert.ToByte(ParamBin))
                ' The file is read back and decoded right after it is written to check the round
                ' trip. Fewer than four decoded elements counts as a failed write.
                Dim data() As Object = ClassByteConvert.FromByte(File.ReadAllBytes(WorkingDirectory & Path.DirectorySeparatorChar & "JalbeRaParameters.bin"))

                If data.Length < 4 Then
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Error writing parameters for FENREVEL Update service to " & WorkingDirectory, False, False, "", New StackFrame(0, True))
                    Console.WriteLine("Error writing parameters for FENREVEL Update service to " & WorkingDirectory)
                    Return False
                End If

            Catch ex As Exception
                JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Error writing parameters for FENREVEL Update service to " & WorkingDirectory, False, False, "", New StackFrame(0, True))
                Console.WriteLine("*** Error writing parameters for FENREVEL Update service to " & WorkingDirectory)
                Return False
            End Try

            'Restart the JalbeRa service. It will now run from the new directory

            results = StartService("FENREVEL Update")
            ' A failed start returns with UpdateStep at 11, so Start copies the backup back over
            ' the new files.
            If results <> "Success" Then
                Console.WriteLine(results & vbNewLine)
                JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Error starting FENREVEL Update Service." & vbNewLine & results, False, False, "", New StackFrame(0, True))
                Return False
            Else
                Console.WriteLine("FENREVEL Update Is Running" & vbNewLine)
            End If

            ' The counter is moved through 12 to 15, so a successful run ends with UpdateStep at
            ' 15.
            UpdateStep = 12
            UpdateStep = 13
            UpdateStep = 14
            UpdateStep = 15
            Return True

        Catch ex As Exception
            ' UpdateStep holds whatever step was reached when the exception occurred, and Start's
            ' rollback decision uses that value.
            JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
            FENREVELLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, "Error in updating FENREVEL Update application." & vbNewLine & ex.Message, False, False, "", New StackFrame(0, True))
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The folder deleted first is the one named by the ZipFileExtractPath field, which is the same
    ''' value Update passes as ExtractPath. ExtractToDirectory throws when a target file already
    ''' exists, and clearing the folder first avoids that. Any exception message is returned in
    ''' place of "Success".
    ''' </summary>
    Private Function Unzip(ByVal FilePath As String, ByVal ExtractPath As String) As String
        Try
            If Directory.Exists(ZipFileExtractPath) = True Then
                Directory.Delete(ZipFileExtractPath, True)
            End If
            System.IO.Compression.ZipFile.ExtractToDirectory(FilePath, ExtractPath)
        Catch ex As Exception
            Return ex.Message
        End Try

        Return "Success"
    End Function

    ''' <summary>
    ''' A file that is already gone counts as success, so calling this again after a deletion does
    ''' not fail.
    ''' </summary>
    Private Function DeleteFile(ByVal FilePath As String) As String
        Try
            If File.Exists(FilePath) Then
                File.Delete(FilePath)
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' FileIO.FileSystem.CopyDirectory copies the whole tree, including subfolders, and creates the
    ''' destination if needed. With overwrite set, files with the same name are replaced and files
    ''' only in the destination are kept.
    ''' </summary>
    Private Function CopyDirectory(ByVal Source As String, ByVal Destination As String) As String
        Try
            FileIO.FileSystem.CopyDirectory(Source, Destination, overwrite:=True)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return "Success"
    End Function


    ''' <summary>
    ''' Copies only the files directly inside the source folder, not its subfolders, and replaces
    ''' files with the same name in the destination. The destination must already exist, which is
    ''' why Update creates the backup folder first. The first failing copy stops the loop and
    ''' returns its message.
    ''' </summary>
    Private Function CopyFilesOnly(ByVal SourceDirectory As String, ByVal DestinationDirectory As String) As String
        Try
            Dim FromDirInfo As New DirectoryInfo(SourceDirectory)
            Dim ToDirInfo As New DirectoryInfo(DestinationDirectory)
            Dim TargetFileInfo As FileInfo
            For Each TargetFileInfo In FromDirInfo.GetFiles()
                'Copy File to another Location with overwrite true
                TargetFileInfo.CopyTo(Path.Combine(ToDirInfo.FullName, TargetFileInfo.Name), True)
            Next
        Catch ex As Exception
            Return ex.Message
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' A missing folder counts as success. Otherwise the folder is deleted recursively with
    ''' everything in it.
    ''' </summary>
    Private Function DeleteDirectory(ByVal DirectoryPath As String) As String
        Try
            If Directory.Exists(DirectoryPath) Then
                Directory.Delete(DirectoryPath, True)
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' GetProcessesByName matches the process name without an extension. Every match is killed, and
    ''' the first exception stops the loop and returns its message.
    ''' </summary>
    Private Function StopProcess(ByVal AppName As String) As String
        Try
            Dim p() As Process
            p = Process.GetProcessesByName(AppName)
            For Each runningProcess As Process In p
                runningProcess.Kill()
            Next
        Catch ex As Exception
            Return ex.Message
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Only "FENREVEL Update" is handled. Any other name returns "Success" without stopping
    ''' anything.
    ''' </summary>
    Private Function StopService(ByVal ServiceName As String) As String
        ' Both process names are searched, and each match is killed. GetProcessesByName returns an
        ' empty array when nothing is running, so in that case the loops do nothing and the call
        ' still returns "Success".
        Try
            'Because a new FENREVEL May have been installed the Service may no longer exist there for we really need to check for the service
            'before stopping it.
            If ServiceName = "FENREVEL Update" Then

                Console.WriteLine("Stopping FENREVEL Update")
                Dim testProcess() As Process = Process.GetProcessesByName("JalbeRa")
                If testProcess IsNot Nothing Then


                    For Each runningProcess As Process In testProcess
                        Console.WriteLine("Killing JalbeRa")
                        ' Kills the process without its children and waits for it to exit.
                        runningProcess.Kill(False)
                        ' Waits up to ServiceControlTimeout for the process to exit, so its files
                        ' are released before the backup and copy steps.
                        runningProcess.WaitForExit(CInt(ServiceControlTimeout.TotalMilliseconds))
                    Next
                End If

                testProcess = Process.GetProcessesByName("JalbeRa &")
                If testProcess IsNot Nothing Then


                    For Each runningProcess As Process In testProcess
                        Console.WriteLine("Killing JalbeRa &")
                        runningProcess.Kill(False)
                        runningProcess.WaitForExit(CInt(ServiceControlTimeout.TotalMilliseconds))
                    Next
                End If

                Console.WriteLine("FENREVEL Update Stopped")

            End If


        Catch ex As Exception
            Console.WriteLine("Error stopping " & ServiceName & ": " & ex.Message)
            ' The prefix shows in Update's log entry which stage failed.
            Return "FENREVEL Update Stop Error: " & ex.Message
        End Try

        Return "Success"
    End Function

    ''' <summary>
    ''' Only "FENREVEL Update" is started. Any other name returns "Success" with no action.
    ''' </summary>
    Private Function StartService(ByVal ServiceName As String) As String

        ' Records the last point reached. It is put into the error string so the message shows
        ' whether setting permissions or launching the program failed.
        Dim ErrorStep As Integer = 0
        Try
            If ServiceName = "FENREVEL Update" Then
                Try
                    'the fenrevel update executable is not executable because of how the FENREVEL zip file is zipped so we have to start it via the command line but first we need to make it an executable because apparently the zip folder it came from was not executable and ubuntu had it's own ideas. 
                    Thread.Sleep(1000)

                    ErrorStep = 1
                    Console.WriteLine("Before chmod +x JalbeRa")
                    'now make the update app executable

                    Dim procStartInfoExecutable As New ProcessStartInfo("chmod", "+x JalbeRa")

                    procStartInfoExecutable.UseShellExecute = True

                    ' chmod runs in the working folder, so the relative name "JalbeRa" refers to
                    ' the newly copied executable.
                    procStartInfoExecutable.WorkingDirectory = WorkingDirectory

                    ErrorStep = 2
                    Dim procStartCmd As Process = Process.Start(procStartInfoExecutable)

                    ErrorStep = 3
                    ' Process.Start can return Nothing, in which case there is no process to wait
                    ' on.
                    If procStartCmd IsNot Nothing Then
                        ErrorStep = 4
                        procStartCmd.WaitForExit()

                        ErrorStep = 5
                        Console.WriteLine("After chmod +x JalbeRa WaitForExit")
                    Else
                        ErrorStep = 6
                        Console.WriteLine("chmod +x JalbeRa Process was null")
                    End If
                Catch ex As Exception
                    ' A failure of the permission step is swallowed, and the launch below is still
                    ' attempted.
                    Console.WriteLine("JalbeRa should be set to executable, proceeding to start JalbeRa")
                End Try


                Thread.Sleep(1000)
                'start the update service
                ErrorStep = 7
                Console.WriteLine("Before starting JalbeRa")
                Dim procStartInfo As New ProcessStartInfo("JalbeRa", "&") 'please note the "&" character forces this console application to exit but keep the service running in the background
                procStartInfo.UseShellExecute = True
                procStartInfo.WorkingDirectory = WorkingDirectory
                ErrorStep = 8
                Dim Proc As Process
                ' The launched process is not waited on. "Success" only means Process.Start did
                ' not throw.
                Proc = Process.Start(procStartInfo)
                ErrorStep = 9
                Console.WriteLine("JalbeRa Process Started")

            End If
            ErrorStep = 10
        Catch ex As Exception
            ' Example: "Error Step: 8" means Process.Start threw while launching the program.
            Return "FENREVEL Update Start Error: " & ex.Message & vbNewLine & "Error Step: " & ErrorStep.ToString & vbNewLine & "Working Directory: " & WorkingDirectory & vbNewLine & "Start Command: ./JalbeRa &"
        End Try

        Return "Success"
    End Function


    ''' <summary>
    ''' Copies the whole backup folder over the working folder with overwrite, then deletes the
    ''' extract folder. Both steps run even if the first fails, and the result is False if either
    ''' step failed. Files that the new version added and the backup does not contain stay in the
    ''' working folder.
    ''' </summary>
    Private Function RestoreBackup() As Boolean
        Dim results As String
        Dim Success As Boolean = True
        'from BackupDirectory

        'copy backup files into working directory
        results = CopyDirectory(BackupDirectory, WorkingDirectory)
        If results <> "Success" Then
            Console.WriteLine(results & vbNewLine)
            Success = False
        Else
            Console.WriteLine("Restored Files Copy Success" & vbNewLine)
        End If

        ' Leaves UpdateStep at 14 after the restore.
        UpdateStep = 10
        UpdateStep = 11
        UpdateStep = 12
        UpdateStep = 13
        UpdateStep = 14

        'remove the zip folder
        results = DeleteDirectory(ZipFileExtractPath)
        If results <> "Success" Then
            Console.WriteLine(results & vbNewLine)
            Success = False
        Else
            Console.WriteLine("Delete Zip Directory Success" & vbNewLine & vbNewLine)
        End If
        Return Success
    End Function

End Class
