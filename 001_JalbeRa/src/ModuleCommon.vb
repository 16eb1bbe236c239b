' Applies a packaged update to an installed engine. It reads the job parameters from a binary
' file, unpacks the zip, stops the running engine, backs up the files the package will replace,
' copies the new files over the working directory and restarts the engine. ProcessData does
' one-time platform and privilege setup, then runs BeginUpdate, which calls Update; on failure it
' uses the module-wide UpdateStep checkpoint to choose between doing nothing, restarting the
' engine or restoring the backup. File helpers report their outcome as the string "Success" or an
' error message instead of throwing. On Linux the engine is found, stopped and restarted through
' bash commands, either as a systemd unit or as a bare process, and ServiceNameStopped carries how
' it was running from the stop step to the start step.
Imports System.IO
Imports System.IO.Compression

Module ModuleCommon
    ''' <summary>
    ''' Key/value pairs read from the settings CSV by ReadOEMSettings. Keys are case-sensitive under
    ''' the default Hashtable comparer, and writes are guarded by the table's SyncRoot.
    ''' </summary>
    Friend OEM_Settings As New Hashtable
    ''' <summary>
    ''' Branding defaults. ReadOEMSettings overwrites each field it handles with the CSV value when
    ''' its key is present, and otherwise with a fixed default.
    ''' </summary>
    Friend OEM_Company_Name As String = "Northwind Controls"
    Friend OEM_Product_Name As String = "Northwind Controls"
    Friend OEM_Short_Product_Name As String = "FENREVEL"
    Friend OEM_OptionsFile As String = "FENREVEL.Options"
    Friend OEM_LicenseFile As String = "FENREVEL.License"
    Friend OEM_Help_Web_Page As String = "https://northwindcontrols.example/knowledge-base/getting-started-with-fenrevel/"
    Friend OEM_Videos_Web_Page As String = "https://northwindcontrols.example/videos/"
    Friend OEM_License_Key_Generation_Web_Page As String = "https://northwindcontrols.example/manual-license-key-generator/"
    Friend OEM_Classic_OPC_Server_Troubleshoot_Web_Page As String = "https://northwindcontrols.example/knowledge-base/overview-opc-troubleshooting/"
    Friend OEM_Access_Remote_Mapped_Drive_Web_Page As String = "https://www.northwindcontrols.example/ufaqs/logging-ms-access-remote-mapped-drive-get-error-data-logging/"
    Friend OEM_Contact_Company_for_Maintenance_Renewal As String = "Contact Northwind Controls at https://northwindcontrols.example or reseller for renewal or install previous version."
    Friend OEM_Support_Email As String = "support@northwindcontrols.example"
    Friend OEM_OPC_UA_Session_Name As String = "Northwind Controls"
    Friend OEM_OPC_UA_Application_Name As String = "Northwind Controls@localhost"
    Friend OEM_OPC_UA_Application_Uri As String = "urn:localhost:NorthwindControls:NorthwindControls"
    Friend OEM_OPC_UA_Product_Name As String = "urn:NorthwindControls"
    Friend OEM_OPC_UA_Certificate_Subject_Name As String = "CN=Northwind Controls@localhost/O=Northwind Controls"
    Friend OEM_ProgramData_Folder As String = "NorthwindControls"
    Friend OEM_AppData_Folder As String = "Northwind Controls"
    Friend OEM_Tag_Prefix As String = "Northwind Controls"
    Friend OEM_Service_Prefix As String = "FENREVEL"
    Friend OEM_Engine_Service As String = "FENREVEL Engine Service"
    Friend OEM_Framwork_4_6_1_Service As String = "FENREVEL Framework 4.6.1 Service"
    Friend OEM_Reports_Service As String = "FENREVEL Reports Service"
    Friend OEM_Classic_OPC_Service As String = "FENREVEL OPC Service"
    Friend OEM_Config_App_Image_Path As String = "Custom\Logo.ico" 'must be in Windows Icon format
    Friend OEM_OPC_UA_Server_Base_Address As String = "opc.tcp://localhost"
    Friend OEM_OPC_UA_Server_Node_Namespace As String = "https://northwindcontrols.example/FENREVEL/"
    Friend OEM_MQTT_Broker_ID As String = "OASMQTTBroker"

    ''' <summary>
    ''' Path of the package zip, and the folder inside the extracted package whose contents are
    ''' copied over the working directory; both come from the parameters file.
    ''' </summary>
    Private FENREVELZipFilePath As String = ""
    Private FENREVELZipSubDirectory As String = ""
    ''' <summary>
    ''' Path of the parameters file actually read; BeginUpdate chooses it between two file names.
    ''' </summary>
    Private m_BinFilePath As String = ""

    ''' <summary>
    ''' Set by Update. ZipFileExtractPath sits under the downloads folder and BackupDirectory under
    ''' the parent of the updater folder. WorkingDirectory is the installation being updated, and
    ''' once it is known the logs are written there too.
    ''' </summary>
    Private ZipFileExtractPath As String
    Private WorkingDirectory As String
    Private BackupDirectory As String
    Private VersionForUpdate As Integer

    ''' <summary>
    ''' Downloads folder under the parent of the updater folder; the extract folder is created
    ''' inside it.
    ''' </summary>
    Private FTPFolder As String = ""


    ''' <summary>
    ''' Updater's own base folder. Update trims it to its parent folder before deriving the other
    ''' paths.
    ''' </summary>
    Private CurrentPath As String = ""
    Friend ProgramPath As String = ""
    Private ServiceControlTimeout As TimeSpan = New TimeSpan(0, 60, 0)
    ''' <summary>
    ''' Checkpoint of how far Update got, read by BeginUpdate after a failure. A value of 4 or less
    ''' means nothing was touched; 5 to 8 means the engine was stopped; 9 or more means the working
    ''' directory may have been changed.
    ''' </summary>
    Friend UpdateStep As Short = 0

    ''' <summary>
    ''' How the engine was running when it was stopped: a systemd unit name or a shell launch line.
    ''' StartService only starts the engine again when this is non-empty.
    ''' </summary>
    Private ServiceNameStopped As String = ""
    Private ServiceStoppedOldWay As Boolean

    ''' <summary>
    ''' Source paths whose copy failed in the last CopyAllFiles call; the list is cleared at the
    ''' start of each call.
    ''' </summary>
    Private FilesFailedToCopy As New ArrayList

    ''' <summary>
    ''' Set once in ProcessData; Update uses _shell to run whoami.
    ''' </summary>
    Private _notificationSystem As ToolboxVB.ToolBox.Notification.INotificationSystem
    Private _bridgeSystem As ToolboxVB.ToolBox.Bridge.IBridgeSystem
    Private _shell As ToolboxVB.ToolBox.Bridge.ShellConfigurator

    ''' <summary>
    ''' Makes the setup in ProcessData run only once per process, even if ProcessData is called
    ''' again.
    ''' </summary>
    Private m_InitRan As Boolean = False
    Private m_RunOPCAsDataFix As Boolean = False

    ''' <summary>
    ''' Platform tag "win", "gnu" or "mac"; if it is still empty when ProcessData runs, it is filled
    ''' from the platform helper. WinOS starts as True, so a tag other than these three leaves it
    ''' True.
    ''' </summary>
    Friend m_OS As String = ""
    Friend LinuxOS As Boolean = False
    Friend WinOS As Boolean = True

    ''' <summary>
    ''' Entry point. The first call sets the platform flags and the shell bridge, checks for
    ''' administrator rights on Windows and records the updater folder; every call then runs
    ''' BeginUpdate.
    ''' </summary>
    Friend Sub ProcessData()
        If Not m_InitRan Then
            m_InitRan = True
            Console.WriteLine("Starting update.")
            LogToFile("Starting update.", True)
            '**INIT**
            _notificationSystem = ToolboxVB.ToolBox.Notification.NotificationSystem.Default
            If m_OS = "" Then m_OS = ToolboxVB.ToolBox.Platform.OS.GetCurrent()
            Select Case m_OS
                Case "win"
                    _bridgeSystem = ToolboxVB.ToolBox.Bridge.BridgeSystem.Bat
                    WinOS = True
                Case "gnu"
                    LinuxOS = True
                    WinOS = False
                    _bridgeSystem = ToolboxVB.ToolBox.Bridge.BridgeSystem.Bash
                Case "mac"
                    WinOS = False
                    _bridgeSystem = ToolboxVB.ToolBox.Bridge.BridgeSystem.Bash
            End Select
            _shell = New ToolboxVB.ToolBox.Bridge.ShellConfigurator(_bridgeSystem, _notificationSystem)
            ' On Windows, a process without administrator rights waits for a key press and returns
            ' without updating. An exception thrown during the check is swallowed, and the update
            ' goes ahead.
            If WinOS Then
                Try
                    Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent
                    Dim myPrincipal As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(identity)

                    If myPrincipal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator) Then
                        Console.WriteLine("Running as Admin")
                        LogToFile("Running as Admin", True)
                    Else
                        Console.WriteLine("**** Need to run as Adminstrator ****")
                        LogToFile("**** Need to run as Adminstrator ****", True)
                        Console.ReadKey()
                        Exit Sub
                    End If
                Catch ex As Exception

                End Try
            ElseIf LinuxOS Then
                ' On Linux, the environment and whether sudo works without a password are logged
                ' before any update step runs.
                LogLinuxEnvironment()
            End If

            ' BaseDirectory ends with a separator; Update relies on that when it cuts CurrentPath
            ' back to the parent folder.
            CurrentPath = AppDomain.CurrentDomain.BaseDirectory()
            ProgramPath = CurrentPath
        End If
        BeginUpdate()
    End Sub

    ''' <summary>
    ''' Reads the job parameters, runs Update and, on failure, rolls back according to UpdateStep.
    ''' It then writes a final Success or Failure line, without a timestamp, to the log.
    ''' </summary>
    Private Sub BeginUpdate()
        UpdateStep = 0
        Dim UpdateSuccess As Boolean = False
        Dim RestoreFailed As Boolean = False
        Try
            ' Uses the first file name and falls back to the second when the first is absent. The
            ' file is deleted right after it is read, so each parameters file drives exactly one
            ' run.
            m_BinFilePath = ProgramPath & "JalbeRaParameters.bin"
            If Not File.Exists(ModuleCommon.m_BinFilePath) Then m_BinFilePath = ProgramPath & "FENREVEL Update Parameters.bin"
            ' A missing or unreadable file throws here and lands in the catch below, which logs
            ' the failure and stops.
            Dim Params As Object() = ClassByteConvert.FromByte(File.ReadAllBytes(m_BinFilePath))
            DeleteFile(m_BinFilePath)
            ' Expected layout: 0 is the version, 1 the working directory, 2 the zip path and 3 the
            ' sub-folder inside the zip. With fewer than four entries the run ends quietly, with
            ' no final Success or Failure line.
            If Params.Length >= 4 Then
                VersionForUpdate = Params(0)
                WorkingDirectory = Params(1)
                ' Deleting the working directory's text log here makes this run's log start fresh
                ' there. Lines logged earlier in this run went to the updater folder's log,
                ' because WorkingDirectory was still empty.
                DeleteFile(WorkingDirectory & Path.DirectorySeparatorChar & "UpdateStatus.txt")
                FENREVELZipFilePath = Params(2)
                FENREVELZipSubDirectory = Params(3)
                LogToFile(vbCrLf & "Working Directory: " & WorkingDirectory & vbCrLf &
                    "FENREVELZipFilePath: " & FENREVELZipFilePath & vbCrLf &
                    "FENREVELZipSubDirectory: " & FENREVELZipSubDirectory, True)
            Else
                Exit Sub
            End If
        Catch ex As Exception
            Console.WriteLine("FENREVEL Update Parameters were not set.")
            LogToFile("FENREVEL Update Parameters were not set.", True)
            LogToFile("Failure: FENREVEL Update Parameters were not set", False)
            Exit Sub
        End Try

        ' Two traced cases: a failure while stopping the engine leaves UpdateStep at 6, so only a
        ' restart is tried; a failure while copying the new files leaves it at 10, so the backup
        ' is copied back and then the engine is started.
        If Update() Then
            LogToFile("Update completed successfully", True)
            UpdateSuccess = True
        Else
            'Rollback...
            'Will we get here if we kill this program?
            If UpdateStep <= 4 Then
                Console.WriteLine("Update Failed - No rollback required")
                LogToFile("Update Failed - No rollback required", True)
            End If
            If UpdateStep > 4 And UpdateStep < 9 Then
                Console.WriteLine("Update Failed - Restarting Services")
                LogToFile("Update Failed - Restarting Services", True)
                If RestartAllServices() Then
                    Console.WriteLine("Services Restarted - No update performed")
                    LogToFile("Services Restarted - No update performed", True)
                Else
                    Console.WriteLine("Services Failed Restart - No update performed")
                    LogToFile("Services Failed Restart - No update performed", True)
                    ' If the restart fails, the step is forced to 9 so that the block below also
                    ' restores the backup and tries to start the engine again.
                    UpdateStep = 9
                End If
            End If
            If UpdateStep >= 9 Then
                Console.WriteLine("Update Failed - Restoring Backup and Restarting Services")
                LogToFile("Update Failed - Restoring Backup and Restarting Services", True)
                If RestoreBackup() Then
                    Console.WriteLine("Backup Restored")
                    LogToFile("Backup Restored", True)
                Else
                    RestoreFailed = True
                End If
            End If
            Console.WriteLine("*** Update Failed ***")
            LogToFile("*** Update Failed ***", True)
        End If
        ' UpdateStep stays 0 when Update returns before unzipping, for example when the zip file
        ' is missing, so that case is reported as already up to date.
        If UpdateStep < 1 Then
            LogStatus(True, "FENREVEL version is up to date.  No update is required.")
            LogToFile("FENREVEL version is up to date.  No update is required.", True)
        Else
            ' The backup folder is kept only when restoring it failed, so the backed-up files
            ' remain on disk.
            If BackupDirectory <> "" AndAlso Not RestoreFailed Then
                If Directory.Exists(BackupDirectory) Then
                    Try
                        DeleteDirectory(BackupDirectory)
                        Console.WriteLine("Removed Backup Directory " & BackupDirectory)
                    Catch ex As Exception
                        Console.WriteLine("Unable to remove Backup Directory " & BackupDirectory & vbCrLf & ex.Message)
                        LogToFile("Unable to remove Backup Directory " & BackupDirectory & vbCrLf & ex.Message, True)
                    End Try
                End If
            End If
        End If
        ' Final lines are written without a timestamp, so they begin with the Success or Failure
        ' keyword.
        If UpdateSuccess Then
            LogToFile("Success:", False)
        Else
            LogToFile("Failure: Update Failed - View System Status for cause of failure.", False)
        End If
    End Sub

    ''' <summary>
    ''' Runs the update stages in order, setting UpdateStep before each one so that a failure can be
    ''' rolled back to the right point. It returns True only when the engine has been started again
    ''' on the new files.
    ''' </summary>
    Private Function Update() As Boolean
        Dim Result As String
        Dim UpdateSuccess As Boolean = False

        Dim CurrentUserAccount As String = ""
        ' Logs which account the update runs under.
        CurrentUserAccount += _shell.Term("whoami", ToolboxVB.ToolBox.Bridge.Output.Hidden, "").stdout
        LogToFile("Version 7", True)
        LogToFile("User Account: " & CurrentUserAccount, True)

        ' Climbs to the parent of the updater folder. For example, "/opt/app/updater/" loses its
        ' trailing separator, is cut at the last separator to "/opt/app", and gets the separator
        ' back as "/opt/app/".
        CurrentPath = CurrentPath.Remove(CurrentPath.Length - 1)
        Dim i As Integer = CurrentPath.LastIndexOf(Path.DirectorySeparatorChar)
        If i > -1 Then CurrentPath = CurrentPath.Remove(i)
        CurrentPath &= Path.DirectorySeparatorChar
        ' The downloads folder is chosen in this order: the fixed name if that folder exists, else
        ' OEM_Short_Product_Name plus " Downloads" if that exists, else the fixed name again even
        ' though it is absent.
        Dim TheDownLoadDirectory As String = "FENREVELDownloads"
        FTPFolder = CurrentPath & TheDownLoadDirectory
        If Not Directory.Exists(FTPFolder) Then
            TheDownLoadDirectory = OEM_Short_Product_Name & " Downloads"
            FTPFolder = CurrentPath & TheDownLoadDirectory
            If Not Directory.Exists(FTPFolder) Then
                TheDownLoadDirectory = "FENREVELDownloads"
                FTPFolder = CurrentPath & TheDownLoadDirectory
            End If
        End If
        ' Both derived paths depend on CurrentPath, so they must be built after the trim above.
        ZipFileExtractPath = FTPFolder & Path.DirectorySeparatorChar & "fenrevel-extract"
        BackupDirectory = CurrentPath & "Backup" & Path.DirectorySeparatorChar & "FENREVEL"

        Console.WriteLine("Starting Update..." & vbCrLf)
        LogToFile("Starting Update...", True)

        Console.WriteLine("Zip file: " & FENREVELZipFilePath)
        ' Returning here leaves UpdateStep at 0, so BeginUpdate does no rollback.
        If Not File.Exists(FENREVELZipFilePath) Then
            Console.WriteLine("Zip file for FENREVEL version update could not be found.")
            LogToFile("Zip file for FENREVEL version update could not be found.", True)
            LogStatus(True, "Zip file for FENREVEL version update could not be found.")
            Return UpdateSuccess
        End If

        UpdateStep = 0

        'determine account
        UpdateStep = 1

        'Assume success
        UpdateStep = 2
        ' Unzip first removes any earlier extract folder, so files left from a previous run are
        ' not copied.
        Result = Unzip(FENREVELZipFilePath, ZipFileExtractPath)
        If Result <> "Success" Then
            LogStatus(True, "Error extracting latest FENREVEL version from zip file." & vbCrLf & Result)
            Console.WriteLine(Result & vbCrLf)
            Return UpdateSuccess
        End If
        Console.WriteLine("Unzip Success" & vbCrLf)
        LogToFile("Unzip Success" & vbCrLf, True)

        'Assume success
        UpdateStep = 3
        ' Once the zip is extracted it is no longer needed. A failure to delete it still ends the
        ' update at step 3, before anything has been stopped.
        Result = DeleteFile(FENREVELZipFilePath)
        If Result <> "Success" Then
            LogStatus(True, "Error deleting FENREVEL Update zip file." & vbCrLf & Result)
            Console.WriteLine(Result & vbCrLf)
            Return UpdateSuccess
        End If
        Console.WriteLine("Delete Zip Success" & vbCrLf)
        LogToFile("Delete Zip Success" & vbCrLf, True)

        UpdateStep = 4
        ' Step 6 is set before stopping, so a failed stop, and any failure before the backup
        ' starts, is answered by restarting the engine only.
        UpdateStep = 6
        Result = StopService("FENREVEL Engine")
        If Result <> "Success" Then
            LogStatus(True, "Error stopping FENREVEL Engine Service." & vbCrLf & Result)
            Console.WriteLine(Result & vbCrLf)
            Return UpdateSuccess
        End If
        Console.WriteLine("Stop FENREVEL Engine Success" & vbCrLf)
        LogToFile("Stop FENREVEL Engine Success" & vbCrLf, True)
        Try
            ' Waits five seconds after the engine stops, before any file in the working directory
            ' is copied or overwritten. If the wait itself throws, the update carries on.
            Task.Delay(5000).Wait()
        Catch ex As System.Exception
            LogToFile("Error calling Task Delay: Exception: " & ex.Message & vbCrLf, True)
        End Try
        LogToFile("After delay" & vbCrLf, True)


        UpdateStep = 7

        UpdateStep = 8
        'Backup Current FENREVEL..
        UpdateStep = 9
        ' Removes a backup left by an earlier run, so the new backup holds only the current files.
        ' A failure to remove it is logged and the update continues.
        If BackupDirectory <> "" Then
            If Directory.Exists(BackupDirectory) Then
                Try
                    DeleteDirectory(BackupDirectory)
                    Console.WriteLine("Removed Backup Directory " & BackupDirectory)
                    LogToFile("Removed Backup Directory " & BackupDirectory, True)
                Catch ex As Exception
                    Console.WriteLine("Unable To remove Backup Directory " & BackupDirectory & vbCrLf & ex.Message)
                    LogToFile("Unable To remove Backup Directory " & BackupDirectory & vbCrLf & ex.Message, True)
                End Try
            End If
        End If
        If Not Directory.Exists(BackupDirectory) Then
            Try
                Directory.CreateDirectory(BackupDirectory)
            Catch ex As Exception
                Result = ex.Message
                Console.WriteLine(Result & vbCrLf)
                LogStatus(True, "Could Not create backup directory " & BackupDirectory & vbCrLf & Result)
                Return UpdateSuccess
            End Try
        End If
        LogToFile("Backup directory " & BackupDirectory, True)
        LogToFile("WorkingDirectory: " & WorkingDirectory, True)
        If Not Directory.Exists(WorkingDirectory) Then
            Console.WriteLine("WorkingDirectory did not exist " & WorkingDirectory)
            LogToFile("WorkingDirectory did not exist " & WorkingDirectory, True)
            LogStatus(True, "WorkingDirectory did not exist " & WorkingDirectory & vbCrLf & Result)
            Return UpdateSuccess
        End If
        Console.WriteLine("Before backup from " & WorkingDirectory & " to " & BackupDirectory)
        LogToFile("Before backup from " & WorkingDirectory & " to " & BackupDirectory, True)
        ' The backup holds the top-level files of the working directory plus only those
        ' sub-folders the package will also write, matched by name. For example, if the package
        ' has bin and web, only the working bin and web folders are copied, and other sub-folders
        ' are left out.
        Result = CopyFilesOnly(WorkingDirectory, BackupDirectory)
        Try
            For Each SubDirectory As String In Directory.GetDirectories(ZipFileExtractPath & Path.DirectorySeparatorChar & FENREVELZipSubDirectory)
                ' Stops at the first failed copy; the check after the loop then ends the update.
                If Result <> "Success" Then Exit For
                Dim SubDirectoryName As String = Path.GetFileName(SubDirectory)
                If Directory.Exists(Path.Combine(WorkingDirectory, SubDirectoryName)) Then Result = CopyDirectory(Path.Combine(WorkingDirectory, SubDirectoryName), Path.Combine(BackupDirectory, SubDirectoryName))
            Next
        Catch ex As Exception
            Result = ex.Message
        End Try
        If Result <> "Success" Then
            LogStatus(True, "Error backing up existing FENREVEL version." & vbCrLf & Result)
            Console.WriteLine(Result & vbCrLf)
            Return UpdateSuccess
        End If
        UpdateStep = 10

        'Assume success at this point
        Result = CopyAllFiles(ZipFileExtractPath & Path.DirectorySeparatorChar & FENREVELZipSubDirectory, WorkingDirectory)
        ' CopyAllFiles stops at the first failure that counts, so this list names at most one
        ' file.
        If FilesFailedToCopy.Count > 0 Then
            Dim ErrorString As String = ""
            For Each s As String In FilesFailedToCopy
                ErrorString &= s & vbCrLf
            Next
            LogToFile("Error copying files: " & ErrorString, True)
        End If
        If Result <> "Success" Then
            LogStatus(True, "Error updating existing FENREVEL version." & vbCrLf & Result)
            Console.WriteLine(Result & vbCrLf)
            Return UpdateSuccess
        End If
        Console.WriteLine("New Files Copy Success" & vbCrLf)
        LogToFile("Extracted files copied from " & ZipFileExtractPath & Path.DirectorySeparatorChar & FENREVELZipSubDirectory & " to " & WorkingDirectory, True)

        ' Removing the extract folder is best-effort: a failure is logged, but the update
        ' continues.
        Result = DeleteDirectory(ZipFileExtractPath)
        If Result <> "Success" Then
            LogToFile("Error deleting directory " & ZipFileExtractPath & vbCrLf & Result, True)
        Else
            LogToFile("Delete Zip Directory Success", True)
        End If
        Try
            ' Makes the engine binary in the working directory executable. Any failure, for
            ' example no chmod on the platform, is only logged and the update continues.
            Process.Start(New ProcessStartInfo("chmod", "+x FENREVELEngine") With {.UseShellExecute = True, .WorkingDirectory = WorkingDirectory})
        Catch ex As Exception
            LogToFile("chmod setting FENREVELEngine permissions failure.", True)
        End Try
        UpdateStep = 11

        ' Starts the engine the way it was found running. A failure here leaves UpdateStep at 11,
        ' so BeginUpdate restores the backup.
        Result = StartService("FENREVEL Engine")
        If Result <> "Success" Then
            LogStatus(True, "Error starting FENREVEL Engine from FENREVEL Update application." & vbCrLf & Result)
            Return UpdateSuccess
        End If
        Try
            ' With the engine running on the new files, the backup is removed; errors here never
            ' fail the update.
            If BackupDirectory <> "" Then
                If Directory.Exists(BackupDirectory) Then
                    Try
                        DeleteDirectory(BackupDirectory)
                        Console.WriteLine("Removed Backup Directory " & BackupDirectory)
                        LogToFile("Removed Backup Directory " & BackupDirectory, True)
                    Catch ex As Exception
                        Console.WriteLine("Unable to remove Backup Directory " & BackupDirectory & vbCrLf & ex.Message)
                        LogToFile("Unable to remove Backup Directory " & BackupDirectory & vbCrLf & ex.Message, True)
                    End Try
                End If
            End If

        Catch ex As Exception

        End Try
        LogToFile("Restart FENREVEL Engine Success", True)
        UpdateStep = 12
        UpdateStep = 15

        UpdateSuccess = True
        Return UpdateSuccess
    End Function

    ''' <summary>
    ''' Extracts FilePath into ExtractPath and returns "Success" or the exception message. It clears
    ''' ZipFileExtractPath rather than the ExtractPath argument, and Update passes that same path;
    ''' ExtractToDirectory would otherwise throw on files that already exist.
    ''' </summary>
    Private Function Unzip(ByVal FilePath As String, ByVal ExtractPath As String) As String
        Try
            If Directory.Exists(ZipFileExtractPath) Then Directory.Delete(ZipFileExtractPath, True)
            ZipFile.ExtractToDirectory(FilePath, ExtractPath)
        Catch ex As Exception
            Return ex.Message
        End Try

        Return "Success"
    End Function

    ''' <summary>
    ''' Deletes the file if it exists. A missing file counts as "Success"; only an exception gives a
    ''' message back.
    ''' </summary>
    Friend Function DeleteFile(ByVal FilePath As String) As String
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
    ''' Copies a folder tree with overwrite and returns "Success" or an error text. When the copy
    ''' throws, the failed paths in the exception's Data are listed, leaving out .ttf, .otf and .suo
    ''' files. If only such files failed, the result is still "Success"; an exception with no Data
    ''' entries returns its message.
    ''' </summary>
    Private Function CopyDirectory(ByVal Source As String, ByVal Destination As String) As String
        Dim ErrorString As String = ""
        Try
            Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(Source, Destination, True)
        Catch ex As Exception
            For Each s In ex.Data.Values
                If Not s.Contains(".ttf") And Not s.Contains(".otf") And Not s.Contains(".suo") Then
                    ErrorString += s & vbCrLf
                End If
            Next
            If ex.Data.Count = 0 Then Return ex.Message
            If ErrorString <> "" Then
                Return ErrorString
            End If
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Copies only the files directly inside SourceDirectory, overwriting existing ones, without
    ''' sub-folders. The destination folder must already exist. The first failure ends the copy and
    ''' returns the message, with "Unknown Exception" or "Blank Exception" when the message is null
    ''' or empty.
    ''' </summary>
    Private Function CopyFilesOnly(ByVal SourceDirectory As String, ByVal DestinationDirectory As String) As String
        Try
            Dim dir1 As New System.IO.DirectoryInfo(SourceDirectory)
            Dim dir2 As New System.IO.DirectoryInfo(DestinationDirectory)
            Dim File As System.IO.FileInfo

            For Each File In dir1.GetFiles()
                File.CopyTo(System.IO.Path.Combine(dir2.FullName, File.Name), True)
            Next
        Catch ex As Exception
            If ex.Message Is Nothing Then
                Return "Unknown Exception"
            Else
                If ex.Message = "" Then
                    Return "Blank Exception"
                Else
                    Return ex.Message
                End If
            End If
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Copies every file under SourceDirectory to the same relative path under
    ''' DestinationDirectory, creating folders as needed and overwriting files of the same name.
    ''' </summary>
    Private Function CopyAllFiles(ByVal SourceDirectory As String, ByVal DestinationDirectory As String) As String
        FilesFailedToCopy.Clear()
        Try
            'Walk through
            Dim src As String = SourceDirectory
            Dim dst As String = DestinationDirectory
            For Each fileName As String In Directory.GetFiles(src, "*.*", SearchOption.AllDirectories)
                ' The relative path is cut after the source path plus one separator. For example,
                ' source "/x/pkg" and file "/x/pkg/bin/a.dll" give "bin/a.dll", which is copied
                ' into the destination's bin folder. SourceDirectory must therefore have no
                ' trailing separator.
                Dim dest As String = Path.Combine(dst, fileName.Substring(src.Length + 1))
                Dim destdirName As String = Path.GetDirectoryName(dest)
                If Not Directory.Exists(destdirName) Then
                    Directory.CreateDirectory(destdirName)
                End If
                Try
                    File.Copy(fileName, dest, True)
                Catch ex As Exception
                    'This is why we did this in the first place, add a try catch so errors don't kill everything.
                    If Not fileName.ToLower.EndsWith(".suo") And Not fileName.ToLower.EndsWith(".otf") And Not fileName.ToLower.EndsWith(".ttf") Then FilesFailedToCopy.Add(fileName)
                    ' The same extension test decides both lines. A failed .suo, .otf or .ttf copy
                    ' is skipped silently and the walk continues; any other failed file is
                    ' recorded by the line above and ends the copy here.
                    If Not fileName.ToLower.EndsWith(".suo") And Not fileName.ToLower.EndsWith(".otf") And Not fileName.ToLower.EndsWith(".ttf") Then
                        Return "Copy of file " & fileName & " to FENREVEL Engine directory failed."
                    End If
                End Try
            Next

        Catch ex As Exception
            ' Errors outside a single file copy, such as an unreadable source folder, end the
            ' walk; null or empty messages are replaced by fixed text.
            If ex.Message Is Nothing Then
                Return "Unknown Exception"
            Else
                If ex.Message = "" Then
                    Return "Blank Exception"
                Else
                    Return ex.Message
                End If
            End If
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Deletes a folder and everything in it; a missing folder counts as "Success".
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
    ''' Kills running processes named after each .exe directly inside Path; for example,
    ''' "C:\App\Tool.exe" gives the process name "Tool". The first StopProcess failure is returned
    ''' whatever StopOnFailure says. That flag only decides whether an error while listing the
    ''' folder is returned or reported as "Success".
    ''' </summary>
    Private Function ShutdownAlllExeFiles(ByVal Path As String, ByVal StopOnFailure As Boolean) As String
        Try
            Dim Files() As String = Directory.GetFiles(Path, "*.exe", SearchOption.TopDirectoryOnly)
            Dim result As String
            For Each FilePath As String In Files
                result = StopProcess(FilePath.Substring(FilePath.LastIndexOf(System.IO.Path.DirectorySeparatorChar) + 1).Replace(".exe", ""))
                If result <> "Success" Then
                    Return result
                End If
            Next
        Catch ex As Exception
            If StopOnFailure Then
                Return ex.Message
            Else
                Return "Success"
            End If
        End Try

        Return "Success"
    End Function

    ''' <summary>
    ''' Kills every process with the given name; if none are running, the result is "Success". A
    ''' kill error stops the loop and returns its message, except for the name opcsimulator
    ''' (compared case-insensitively), whose errors are ignored.
    ''' </summary>
    Private Function StopProcess(ByVal AppName As String) As String
        Try
            Dim FENREVELDesktop() As Process = Process.GetProcessesByName(AppName)
            For Each Proc As Process In FENREVELDesktop
                Proc.Kill()
            Next
        Catch ex As Exception
            If AppName.ToLower = "opcsimulator" Then
                Return "Success"
            End If
            Return ex.Message
        End Try

        Return "Success"
    End Function

    ''' <summary>
    ''' Only the engine name is handled; any other name returns "Success" without stopping anything.
    ''' For the engine, an empty result from stopServiceDaemon means it was not found running. That
    ''' fails the update at step 6, and the restart BeginUpdate then tries finds ServiceNameStopped
    ''' empty and reports success.
    ''' </summary>
    Private Function StopService(ByVal ServiceName As String) As String
        Try
            If ServiceName = "FENREVEL Engine" Then
                ServiceNameStopped = stopServiceDaemon()
                If String.IsNullOrWhiteSpace(ServiceNameStopped) Then
                    LogToFile("Stop Failure: FENREVEL Engine service or process was not running", True)
                    Return "FENREVEL Engine Stop Error: FENREVEL Engine service or process was not running"
                Else
                    LogToFile("FENREVEL Engine Stopped: " & ServiceNameStopped, True)
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("Error stopping " & ServiceName & ": " & ex.Message)
            LogToFile("Error stopping " & ServiceName & ": " & ex.Message, True)
            Return "FENREVEL Engine Stop Error: " & ex.Message
        End Try

        Return "Success"
    End Function

    ''' <summary>
    ''' Relaunches the engine the way stopServiceDaemon found it, then polls findService once a
    ''' second until it reports the engine running. With ServiceNameStopped empty, it returns
    ''' "Success" without starting anything.
    ''' </summary>
    Private Function StartService(ByVal ServiceName As String) As String
        Try
            If ServiceName = "FENREVEL Engine" Then
                If ServiceNameStopped <> "" Then
                    startServiceDaemon(ServiceNameStopped)
                    Dim notFound As String = ""
                    While (String.IsNullOrWhiteSpace(notFound))
                        Task.Delay(1000).Wait()
                        notFound = findService()
                        ' In Visual Basic, a local declared without an initializer inside a loop
                        ' keeps its value between iterations, so cnt counts polls. The eleventh
                        ' empty poll, about eleven seconds in, makes cnt 11 and ends with an
                        ' error.
                        Dim cnt As Integer
                        cnt = cnt + 1
                        If (cnt > 10) Then
                            Return "FENREVEL Engine did not start"
                        End If
                    End While
                End If
            End If
        Catch ex As Exception
            Return "FENREVEL Engine Start Error: " & ex.Message
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Used when the engine was stopped but no files were changed: only the engine is started
    ''' again. The result tells BeginUpdate whether to go on to a backup restore.
    ''' </summary>
    Private Function RestartAllServices() As Boolean
        Dim RestartSuccessful As Boolean = True
        Dim Result As String
        Result = StartService("FENREVEL Engine")
        If Result <> "Success" Then
            LogStatus(True, "Error starting FENREVEL Engine Service." & vbCrLf & Result)
            RestartSuccessful = False
        Else
            LogToFile("Restart FENREVEL Engine Success" & vbCrLf, True)
        End If

        Return RestartSuccessful
    End Function

    ''' <summary>
    ''' Copies the backup over the working directory, starts the engine and removes the extract
    ''' folder. The start is attempted even when the copy failed. The return value is False if
    ''' either step failed, which makes BeginUpdate keep the backup folder.
    ''' </summary>
    Private Function RestoreBackup() As Boolean
        Dim RestoreSuccessful As Boolean = True
        Dim Result As String
        ' CopyDirectory merges with overwrite, so files added by the package that are not in the
        ' backup stay in the working directory.
        Result = CopyDirectory(BackupDirectory, WorkingDirectory)
        If Result <> "Success" Then
            If RestoreSuccessful Then LogStatus(True, "Error restoring backup from " & BackupDirectory & " to " & WorkingDirectory & vbCrLf & Result)
            Console.WriteLine(Result & vbCrLf)
            RestoreSuccessful = False
        End If
        Console.WriteLine("Restored Files Copy Success" & vbCrLf)
        LogToFile("Restored Files Copy Success" & vbCrLf, True)

        UpdateStep = 10

        Result = StartService("FENREVEL Engine")
        If Result <> "Success" Then
            LogStatus(True, "Error starting FENREVEL Engine Service." & vbCrLf & Result)
            RestoreSuccessful = False
        End If
        LogToFile("Restart FENREVEL Engine Success" & vbCrLf, True)

        UpdateStep = 11

        UpdateStep = 14

        Result = DeleteDirectory(ZipFileExtractPath)
        If Result <> "Success" Then
            LogToFile(Result & vbCrLf, True)
        Else
            LogToFile("Delete Zip Directory Success" & vbCrLf, True)
        End If

        Return RestoreSuccessful
    End Function

    ''' <summary>
    ''' Overwrites the status file in the working directory with a three-item record (1, the error
    ''' flag, the message), so the file holds only the latest status, and echoes the message to the
    ''' text log. Before WorkingDirectory is known, nothing is written, not even to the text log.
    ''' </summary>
    Private Sub LogStatus(ByVal IsError As Boolean, ByVal StringToLog As String)
        If WorkingDirectory <> "" Then
            Try
                File.WriteAllBytes(WorkingDirectory & Path.DirectorySeparatorChar & "FENREVEL Update Status.bin", ClassByteConvert.ToByte(New Object() {1, IsError, StringToLog}))
            Catch ex As Exception
            End Try
            LogToFile(StringToLog, True)
        End If
    End Sub

    ''' <summary>
    ''' Appends a line to UpdateStatus.txt in the working directory, or in the updater folder while
    ''' WorkingDirectory is empty. If that write fails, the line and the error go to
    ''' UpdateStatusFailed.txt in the same folder; a failure there is dropped.
    ''' </summary>
    Friend Sub LogToFile(ByVal StringToLog As String, ByVal IncludeDate As Boolean)
        Dim UpdateDirectory As String = WorkingDirectory
        If UpdateDirectory = "" Then
            UpdateDirectory = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
            If UpdateDirectory = "" Then Exit Sub
        End If
        UpdateDirectory &= Path.DirectorySeparatorChar
        Dim OutString As String
        If IncludeDate Then
            OutString = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & StringToLog
        Else
            OutString = StringToLog
        End If
        Try

            Dim sr As New StreamWriter(UpdateDirectory & "UpdateStatus.txt", True)
            sr.WriteLine(OutString)
            sr.Close()
        Catch ex As Exception
            Try
                Dim sr As New StreamWriter(UpdateDirectory & "UpdateStatusFailed.txt", True)
                sr.WriteLine(OutString & vbCrLf & "File write Exception: " & ex.Message)
                sr.Close()
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Loads the settings CSV from the updater folder into OEM_Settings, then sets each branding
    ''' field from it or from its default. A missing or unreadable file leaves no lines, so every
    ''' field goes back to its default.
    ''' </summary>
    Friend Sub ReadOEMSettings()
        Dim OEMLogoPath As String

        Dim Sr As StreamReader = Nothing
        Dim Line As String = "blank"
        Dim LineArray As New ArrayList
        Try
            OEMLogoPath = ProgramPath & "OEMSettings.csv"
            Sr = New System.IO.StreamReader(OEMLogoPath)
            ' Line starts as non-Nothing only so the loop is entered; blank lines are not kept.
            While Line IsNot Nothing
                Line = Sr.ReadLine
                If Line IsNot Nothing Then
                    If Line.Length > 0 Then LineArray.Add(Line)
                End If
            End While
            Sr.Close()
        Catch ex As Exception
            Try
                Sr.Close()
            Catch ex2 As Exception
            End Try
        End Try

        Try
            ' The table is cleared and refilled under its lock, so readers that take the same lock
            ' never see it half built.
            SyncLock (OEM_Settings.SyncRoot)
                OEM_Settings.Clear()

                If LineArray.Count > 0 Then
                    Dim CharCount As Integer
                    For Each Line In LineArray
                        Dim index As Integer
                        ' A hand-written split: each comma ends the current field. A field that
                        ' opens with a quote right after a comma is read up to a quote followed by
                        ' a comma with an even quote count so far, or up to a quote at the end of
                        ' the line.
                        Dim TStringArray() As String = {}
                        CharCount = Line.Length
                        Dim TString As String = ""
                        If CharCount > 0 Then
                            For index = 0 To CharCount - 1
                                If Line(index) = "," Then
                                    ReDim Preserve TStringArray(TStringArray.GetLength(0))
                                    TStringArray(TStringArray.GetLength(0) - 1) = TString.Trim
                                    TString = ""
                                    ' Quoted handling needs at least two characters after the
                                    ' comma. For the line Tag Prefix,"A, B", "Tag Prefix" is
                                    ' stored at the comma and the opening quote is skipped. Then
                                    ' "A, B" is collected, including its comma, and stored on
                                    ' reaching the closing quote at the line end, giving two
                                    ' fields.
                                    If index + 2 < CharCount Then
                                        If Line(index + 1) = """"c Then
                                            Dim j, QuoteCount As Integer
                                            index += 2
                                            QuoteCount = 1
                                            Dim LastDouble As Boolean = False
                                            For j = index To CharCount - 1
                                                If Line(j) = """"c Then
                                                    QuoteCount += 1
                                                    If j = CharCount - 1 Then
                                                        ReDim Preserve TStringArray(TStringArray.GetLength(0))
                                                        TStringArray(TStringArray.GetLength(0) - 1) = TString.Trim
                                                        TString = ""
                                                        index = j
                                                        Exit For
                                                    Else
                                                        If Line(j + 1) = "," And QuoteCount Mod 2 = 0 Then
                                                            ReDim Preserve TStringArray(TStringArray.GetLength(0))
                                                            TStringArray(TStringArray.GetLength(0) - 1) = TString.Trim
                                                            TString = ""
                                                            index = j + 1
                                                            Exit For
                                                        End If
                                                    End If
                                                End If
                                                ' LastDouble drops the second quote of a doubled
                                                ' pair, so two quotes in a row inside a quoted field
                                                ' become one.
                                                If LastDouble Then
                                                    LastDouble = False
                                                Else
                                                    TString &= Line(j)
                                                    If Line(j) = """"c AndAlso Line(j + 1) = """"c Then LastDouble = True
                                                End If
                                            Next
                                            If j = CharCount - 1 Then
                                                index = j
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Outside quoted handling, a quote next to a comma, or at the
                                    ' first or last position of the line, is dropped rather than
                                    ' added to the value.
                                    If index > 0 And index < CharCount - 1 Then
                                        If Not ((Line(index - 1) = "," Or Line(index + 1) = ",") And Line(index) = """"c) Then
                                            TString &= Line(index)
                                        End If
                                    Else
                                        If Line(index) <> """"c Then TString &= Line(index)
                                    End If
                                End If
                            Next
                            ' The text after the last comma becomes the final field. An empty
                            ' trailing field is not added, so a line such as key, yields one field
                            ' and is ignored.
                            If TString.Length > 0 Then
                                ReDim Preserve TStringArray(TStringArray.GetLength(0))
                                TStringArray(TStringArray.GetLength(0) - 1) = TString.Trim
                                TString = ""
                            End If
                        End If
                        ' Only lines that split into exactly two fields with a non-empty key are
                        ' kept; for a repeated key, the first line wins.
                        If TStringArray.GetLength(0) = 2 Then
                            If TStringArray(0) <> "" Then
                                If Not OEM_Settings.Contains(TStringArray(0)) Then OEM_Settings.Add(TStringArray(0), TStringArray(1))
                            End If
                        End If
                    Next
                End If
                ' Each field takes the CSV value when its key is present (matched exactly,
                ' including case) and otherwise its fixed default. Keys not handled here stay in
                ' OEM_Settings but set no field.
                If OEM_Settings.Contains("Company Name") Then
                    OEM_Company_Name = OEM_Settings.Item("Company Name")
                Else
                    OEM_Company_Name = "Northwind Controls"
                End If
                If OEM_Settings.Contains("Product Name") Then
                    OEM_Product_Name = OEM_Settings.Item("Product Name")
                Else
                    OEM_Product_Name = "Northwind Controls"
                End If
                If OEM_Settings.Contains("Short Product Name") Then
                    OEM_Short_Product_Name = OEM_Settings.Item("Short Product Name")
                Else
                    OEM_Short_Product_Name = "FENREVEL"
                End If
                If OEM_Settings.Contains("Options File") Then
                    OEM_OptionsFile = OEM_Settings.Item("Options File")
                Else
                    OEM_OptionsFile = "FENREVEL.Options"
                End If
                If OEM_Settings.Contains("License File") Then
                    OEM_LicenseFile = OEM_Settings.Item("License File")
                Else
                    OEM_LicenseFile = "FENREVEL.License"
                End If
                If OEM_Settings.Contains("Help Web Page") Then
                    OEM_Help_Web_Page = OEM_Settings.Item("Help Web Page")
                Else
                    OEM_Help_Web_Page = "https://northwindcontrols.example/knowledge-base/getting-started-with-fenrevel/"
                End If
                If OEM_Settings.Contains("Videos Web Page") Then
                    OEM_Videos_Web_Page = OEM_Settings.Item("Videos Web Page")
                Else
                    OEM_Videos_Web_Page = "https://northwindcontrols.example/videos/"
                End If
                If OEM_Settings.Contains("License Key Generation Web Page") Then
                    OEM_License_Key_Generation_Web_Page = OEM_Settings.Item("License Key Generation Web Page")
                Else
                    OEM_License_Key_Generation_Web_Page = "https://northwindcontrols.example/manual-license-key-generator/"
                End If

                If OEM_Settings.Contains("Classic OPC Server Troubleshoot Web Page") Then
                    OEM_Classic_OPC_Server_Troubleshoot_Web_Page = OEM_Settings.Item("Classic OPC Server Troubleshoot Web Page")
                Else
                    OEM_Classic_OPC_Server_Troubleshoot_Web_Page = "https://northwindcontrols.example/knowledge-base/overview-opc-troubleshooting/"
                End If

                If OEM_Settings.Contains("Access Remote Mapped Drive Web Page") Then
                    OEM_Access_Remote_Mapped_Drive_Web_Page = OEM_Settings.Item("Access Remote Mapped Drive Web Page")
                Else
                    OEM_Access_Remote_Mapped_Drive_Web_Page = "https://www.northwindcontrols.example/ufaqs/logging-ms-access-remote-mapped-drive-get-error-data-logging/"
                End If
                If OEM_Settings.Contains("Contact Company for Maintenance Renewal") Then
                    OEM_Contact_Company_for_Maintenance_Renewal = OEM_Settings.Item("Contact Company for Maintenance Renewal")
                Else
                    OEM_Contact_Company_for_Maintenance_Renewal = "Contact Northwind Controls at https://northwindcontrols.example or reseller for renewal or install previous version."
                End If
                If OEM_Settings.Contains("Support Email") Then
                    OEM_Support_Email = OEM_Settings.Item("Support Email")
                Else
                    OEM_Support_Email = "support@northwindcontrols.example"
                End If
                If OEM_Settings.Contains("OPC UA Session Name") Then
                    OEM_OPC_UA_Session_Name = OEM_Settings.Item("OPC UA Session Name")
                Else
                    OEM_OPC_UA_Session_Name = "Northwind Controls"
                End If
                If OEM_Settings.Contains("OPC UA Application Name") Then
                    OEM_OPC_UA_Application_Name = OEM_Settings.Item("OPC UA Application Name")
                Else
                    OEM_OPC_UA_Application_Name = "Northwind Controls@localhost"
                End If
                If OEM_Settings.Contains("OPC UA Application Uri") Then
                    OEM_OPC_UA_Application_Uri = OEM_Settings.Item("OPC UA Application Uri")
                Else
                    OEM_OPC_UA_Application_Uri = "urn:localhost:NorthwindControls:NorthwindControls"
                End If
                If OEM_Settings.Contains("OPC UA Product Name") Then
                    OEM_OPC_UA_Product_Name = OEM_Settings.Item("OPC UA Product Name")
                Else
                    OEM_OPC_UA_Product_Name = "urn:NorthwindControls"
                End If
                If OEM_Settings.Contains("OPC UA Certificate Subject Name") Then
                    OEM_OPC_UA_Certificate_Subject_Name = OEM_Settings.Item("OPC UA Certificate Subject Name")
                Else
                    OEM_OPC_UA_Certificate_Subject_Name = "CN=Northwind Controls@localhost/O=Northwind Controls"
                End If
                If OEM_Settings.Contains("ProgramData Folder") Then
                    OEM_ProgramData_Folder = OEM_Settings.Item("ProgramData Folder")
                Else
                    OEM_ProgramData_Folder = "NorthwindControls"
                End If
                If OEM_Settings.Contains("AppData Folder") Then
                    OEM_AppData_Folder = OEM_Settings.Item("AppData Folder")
                Else
                    OEM_AppData_Folder = "Northwind Controls"
                End If
                If OEM_Settings.Contains("Tag Prefix") Then
                    OEM_Tag_Prefix = OEM_Settings.Item("Tag Prefix")
                Else
                    OEM_Tag_Prefix = "Northwind Controls"
                End If
                If OEM_Settings.Contains("Service Prefix") Then
                    OEM_Service_Prefix = OEM_Settings.Item("Service Prefix")
                Else
                    OEM_Service_Prefix = "FENREVEL"
                End If
                If OEM_Settings.Contains("Engine Service") Then
                    OEM_Engine_Service = OEM_Settings.Item("Engine Service")
                Else
                    OEM_Engine_Service = "FENREVEL Engine Service"
                End If
                If OEM_Settings.Contains("Framwork 4.6.1 Service") Then
                    OEM_Framwork_4_6_1_Service = OEM_Settings.Item("Framwork 4.6.1 Service")
                Else
                    OEM_Framwork_4_6_1_Service = "FENREVEL Framework 4.6.1 Service"
                End If
                If OEM_Settings.Contains("Reports Service") Then
                    OEM_Reports_Service = OEM_Settings.Item("Reports Service")
                Else
                    OEM_Reports_Service = "FENREVEL Reports Service"
                End If
                If OEM_Settings.Contains("Classic OPC Service") Then
                    OEM_Classic_OPC_Service = OEM_Settings.Item("Classic OPC Service")
                Else
                    OEM_Classic_OPC_Service = "FENREVEL OPC Service"
                End If
                If OEM_Settings.Contains("Config App Image Path") Then
                    OEM_Config_App_Image_Path = OEM_Settings.Item("Config App Image Path")
                Else
                    OEM_Config_App_Image_Path = "Custom\Logo.ico"
                End If
                If OEM_Settings.Contains("OPC UA Server Node Namespace") Then
                    OEM_OPC_UA_Server_Node_Namespace = OEM_Settings.Item("OPC UA Server Node Namespace")
                Else
                    OEM_OPC_UA_Server_Node_Namespace = "https://northwindcontrols.example/FENREVEL"
                End If
                If OEM_Settings.Contains("MQTT Broker ID") Then
                    OEM_MQTT_Broker_ID = OEM_Settings.Item("MQTT Broker ID")
                Else
                    OEM_MQTT_Broker_ID = "OASMQTTBroker"
                End If

            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Logs the OS, architecture, user, process ID, folders, and whether systemd started the
    ''' updater; systemd sets INVOCATION_ID for the processes of a unit.
    ''' </summary>
    Private Sub LogLinuxEnvironment()
        Try
            LogToFile("Linux updater environment:" & vbCrLf &
                      "  OS: " & System.Runtime.InteropServices.RuntimeInformation.OSDescription &
                      "  Arch: " & System.Runtime.InteropServices.RuntimeInformation.ProcessArchitecture.ToString() & vbCrLf &
                      "  User: " & Environment.UserName &
                      "  PID: " & Process.GetCurrentProcess().Id.ToString() & vbCrLf &
                      "  Updater folder: " & AppDomain.CurrentDomain.BaseDirectory & vbCrLf &
                      "  Current directory: " & Environment.CurrentDirectory & vbCrLf &
                      "  Started by systemd (INVOCATION_ID set): " & (Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("INVOCATION_ID"))).ToString(), True)
        Catch ex As Exception
            LogToFile("Could not read the Linux environment: " & ex.Message, True)
        End Try
        ' With -n, sudo fails instead of prompting when a password would be needed, so execShell
        ' logs a non-zero exit code if the later systemctl calls cannot run unattended.
        execShell("sudo -n true", False)
    End Sub

    ''' <summary>
    ''' Relaunches the engine from the string stopServiceDaemon returned. A shell launch line
    ''' containing the binary path is run in the background; a systemd unit name is started with
    ''' non-interactive sudo.
    ''' </summary>
    Private Sub startServiceDaemon(ByVal currentService As String)
        If currentService IsNot Nothing Then
            If currentService.Contains("/FENREVELEngine") Then
                ' as simple process
                LogToFile("Try to start FENREVEL Engine as a process: " & currentService, True)
                ' The engine gets its own output: left on execShell's stderr pipe it keeps execShell waiting until it ends.
                execShell(currentService.Replace(" &", " > /dev/null 2>&1 &"), False)
                Return
            End If
            If currentService.Contains(".service") Then
                ' as systemd service
                LogToFile("Try to start FENREVEL Engine as a service: systemctl start " & currentService, True)
                execShell("sudo -n /usr/bin/systemctl start " & currentService, False)
                ' "|| true" keeps the exit code at 0 when the unit is not active, so execShell
                ' returns the state text instead of logging a failure. A Nothing result from
                ' execShell is logged as (no output).
                LogToFile("systemctl is-active " & currentService & ": " & If(execShell("systemctl is-active " & currentService & " || true"), "(no output)").Trim(), True)
                Return
            End If
        End If
        ' Reached when currentService is Nothing or matches neither form; StartService still goes
        ' on to poll for the engine.
        LogToFile("CANNOT START SERVICE: no service previously stopped.", True)
    End Sub

    ''' <summary>
    ''' Stops the engine and returns how it was running, as given by findService, so that
    ''' StartService can start it the same way; Nothing means nothing was stopped.
    ''' </summary>
    Private Function stopServiceDaemon() As String
        Dim res As String = findService()

        LogToFile("Running FENREVEL Engine found as: " & If(res Is Nothing, "(not found)", res), True)

        If res Is Nothing Then
            Return Nothing
        ElseIf res.Contains("/FENREVELEngine") Then
            ' Stopping as process
            Dim processes = Process.GetProcessesByName("FENREVELEngine")
            ' Only the first process with the engine's name is killed. If no such process remains
            ' since findService ran, the result is Nothing.
            If (processes IsNot Nothing AndAlso processes.Length > 0) Then
                LogToFile("Killing FENREVELEngine process PID " & processes(0).Id.ToString(), True)
                processes(0).Kill()
            Else
                Return Nothing
            End If
            Return res
        ElseIf res.Contains(".service") Then
            ' Stopping as systemd service
            execShell("sudo -n /usr/bin/systemctl stop " & res, False)
            ' After the stop, the log shows how many engine processes remain and the unit's state,
            ' which shows whether the systemctl stop took effect.
            LogToFile("After systemctl stop: FENREVELEngine processes still running: " & Process.GetProcessesByName("FENREVELEngine").Length.ToString() & "  systemctl is-active: " & If(execShell("systemctl is-active " & res & " || true"), "(no output)").Trim(), True)
            Return res
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the running systemd unit whose status mentions the engine, else a shell launch line
    ''' for an engine started directly, else Nothing.
    ''' </summary>
    Private Function findService() As String
        'Using systemctl list-units .service command - iterate services and check if command systemctl status xyz.service | grep FENREVELEngine returns a result....
        Dim services As String = execShell("systemctl list-units --type=service --state=running")
        If Not String.IsNullOrWhiteSpace(services) Then
            ' The first space-separated token of each line is taken as the unit name. Each running
            ' unit's status is grepped in turn, and the first unit whose status text names the
            ' engine wins.
            Dim servicesLn As String() = services.Split(ControlChars.Lf)
            Dim fenrevelEngineService As String
            For Each service In servicesLn
                Dim serviceCols = service.Trim().Split(" "c)
                If (serviceCols.Length > 0) AndAlso serviceCols(0).Contains(".service") Then
                    fenrevelEngineService = serviceCols(0)
                    If Not String.IsNullOrEmpty(execShell("systemctl status " & fenrevelEngineService & " | grep FENREVELEngine")) Then
                        Return fenrevelEngineService
                    End If
                End If
            Next
        End If

        'Using ps -auex | grep FENREVELEngine | grep -v grep command - iterate processes and parse command line args....
        Dim processes = Process.GetProcessesByName("FENREVELEngine")
        If (processes IsNot Nothing AndAlso processes.Length > 0) Then
            'We found FENREVELEngine but is it executed directly from shell?
            Dim processCmd As String = execShell("ps -auex | grep FENREVELEngine | grep -v grep")
            ' The e flag makes ps print each process's environment after its command, which is
            ' where the PWD= token comes from.
            If (Not String.IsNullOrWhiteSpace(processCmd)) Then
                Dim proc As String = ""
                Dim pwd As String = ""
                ' Tokens are scanned in order: the first one ending in the engine path becomes the
                ' command, and the first PWD= token gives its folder. For example, with command
                ' token P and PWD=/opt/app, the result is "cd /opt/app;P &"; without a PWD token
                ' it is "P &". The trailing " &" is what startServiceDaemon replaces to add output
                ' redirection.
                For Each s In processCmd.Trim().Split(" ")
                    If proc.Equals("") AndAlso s.Trim().EndsWith("/FENREVELEngine") Then
                        proc = s.Trim()
                    ElseIf pwd.Equals("") AndAlso s.Trim().StartsWith("PWD=") Then
                        pwd = s.Trim().Substring(4)
                    End If
                    If (Not String.IsNullOrWhiteSpace(proc)) AndAlso (Not String.IsNullOrWhiteSpace(pwd)) Then
                        proc = String.Format("cd {0};{1} &", pwd, proc)
                        Return proc
                    End If
                Next
                If (Not String.IsNullOrWhiteSpace(proc)) Then
                    proc = String.Format("{0} &", proc)
                    Return proc
                End If
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs cmd through bash -c and returns its standard output when readOutput is True, an empty
    ''' string when it is False, and Nothing if starting or waiting throws. cmd is wrapped in double
    ''' quotes, so it must not contain a double quote of its own.
    ''' </summary>
    Private Function execShell(ByVal cmd As String, Optional ByVal readOutput As Boolean = True) As String
        Try
            Using proc As Process = Process.Start(
                New ProcessStartInfo("bash", String.Format("-c ""{0}""", cmd)) With {
                    .CreateNoWindow = True,
                    .UseShellExecute = False,
                    .RedirectStandardOutput = readOutput,
                    .RedirectStandardError = True})
            ' Standard error is drained asynchronously while standard output is read, so a process
            ' that fills one pipe cannot block while the other is read to the end.
            Dim errTask As Task(Of String) = proc.StandardError.ReadToEndAsync()
            Dim retVal As String = ""
            If readOutput Then
                retVal = proc.StandardOutput.ReadToEnd()
            End If
            ' Waits at most three seconds for the process to exit and three more for standard
            ' error. Reading ExitCode of a process that is still running throws, and the catch
            ' turns that into Nothing.
            proc.WaitForExit(3000)
            Dim errOutput As String = If(errTask.Wait(3000), errTask.Result, "")
            ' Non-zero exits are logged with their standard error. Successful runs are logged only
            ' for commands whose output is not read, which keeps the repeated findService queries
            ' out of the log.
            If Not proc.ExitCode = 0 Then
                LogToFile(String.Format("execShell FAILED: {0}{1}ExitCode={2}{3}Stderr={4}", cmd, vbLf, proc.ExitCode, vbLf, errOutput), True)
            ElseIf Not readOutput Then
                LogToFile(String.Format("execShell OK: {0} (ExitCode=0)", cmd), True)
            End If
            Return retVal
            End Using
        Catch ex As Exception
            LogToFile("ERROR in execShell(" & cmd & "):" & vbLf & ex.Message, True)
            Return Nothing
        End Try
    End Function

End Module
