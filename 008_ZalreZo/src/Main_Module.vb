' A module keeps shared buffering flags, connection dictionaries and a 30 ms thread-pool timer. On
' each tick the timer may start one queued database delete, and every 1001 ticks it checks the
' disk-buffering limit. ModuleHostInterface starts the network, REST, MCP and oBIX services in a
' fixed order and stops them in roughly reverse order, logging MCP and oBIX failures so the rest
' still runs. OASGUID writes a binary GUID file holding a version number, the motherboard serial
' and an instance GUID, and reads it back. A loaded GUID is accepted only when the stored serial
' matches the current machine.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports System.Timers


Friend Module ModuleOPCSystems_45

    Friend DataBufferingIsActive_45 As Boolean
    Friend AlarmBufferingIsActive_45 As Boolean
    Friend InitialBufferTime_45 As DateTime
    Friend LastBufferTime_45 As DateTime
    Friend InitialAlarmBufferTime_45 As DateTime
    Friend LastAlarmBufferTime_45 As DateTime

    Friend ThereIsRecipeDataToReturn_45 As Boolean = False
    Friend SystemWarningDataBufferToDisk_45 As Boolean = False


    Friend ListOfDConnsBuffering_45 As New Dictionary(Of String, Object)
    Friend ListOfAConnsBuffering_45 As New Dictionary(Of String, Object)


    Friend DatabaseConnectionsHastable_45 As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Name of the group whose delete is being started by ProcessDatabases_45; it is reset to ""
    ''' when starting that delete throws.
    ''' </summary>
    Friend DatabaseDeletePendingName_45 As String = ""

    Friend RecipeDatabaseConnectionsHastable_45 As New Dictionary(Of String, Object)

    Friend m_SystemErrorServiceDatabaseProcess3_45 As Boolean
    ''' <summary>
    ''' Holds the delete connection created by the timer for the most recently dequeued request; it
    ''' is cleared before each new one is built.
    ''' </summary>
    Private m_DBConnDelete_45 As ClassDBConnDelete_45


    Friend m_SystemErrorService5_45 As Boolean
    Friend m_SystemErrorService6_45 As Boolean
    Friend m_SystemErrorService7_45 As Boolean
    Friend m_SystemErrorService8_45 As Boolean

    Friend m_SystemErrorService31_45 As Boolean

    Friend m_SystemErrorService56_45 As Boolean
    Friend m_SystemErrorService57_45 As Boolean
    Friend m_SystemErrorService58_45 As Boolean
    Friend m_SystemErrorService59_45 As Boolean
    Friend m_SystemErrorService60_45 As Boolean

    Friend m_SystemErrorAlarm1_45 As Boolean

    ''' <summary>
    ''' Due time and period are both 30 ms, so callbacks can arrive on several pool threads at once;
    ''' the m_InProcessDatabase_45 guard below drops any tick that arrives while another is still
    ''' running.
    ''' </summary>
    Private m_ProcessDatabasesTimer_45 As New System.Threading.Timer(AddressOf ProcessDatabases_45, Nothing, 30, 30)
    Private m_InProcessDatabase_45 As Boolean = False
    Private ReadOnly m_ProcessDatabasesLock_45 As New Object
    ''' <summary>
    ''' Tick counter compared with m_ProcessDatabasesTarget_45. With the target at 1000, the counter
    ''' climbs from 0 to 1000 over 1000 ticks, and the 1001st tick resets it and runs the limit
    ''' check.
    ''' </summary>
    Private m_ProcessDatabasesCount_45 As Integer = 0
    Private m_ProcessDatabasesTarget_45 As Integer = 1000
    ''' <summary>
    ''' Saturating tick count; once at 1000, every tick with no pending delete may start the next
    ''' queued delete.
    ''' </summary>
    Friend ProcessDataLoggingCountSinceDelete_45 As Integer = 0
    Friend DatabaseDeletePending_45 As Boolean = False
    ''' <summary>
    ''' Entries are converted to ClassDBDelete_45 when dequeued, so an entry of any other type makes
    ''' that tick's delete attempt throw into the logged Catch.
    ''' </summary>
    Friend DatebaseDeleteQueue_45 As New ConcurrentQueue(Of Object)


    ''' <summary>
    ''' Timer callback; the flag is tested and set under the lock so that only one tick at a time
    ''' runs the body below.
    ''' </summary>
    Private Sub ProcessDatabases_45(state As Object)
        SyncLock m_ProcessDatabasesLock_45
            If m_InProcessDatabase_45 Then Exit Sub
            m_InProcessDatabase_45 = True
        End SyncLock
        Try
            If RuntimeStarted Then
                ' Capping at 1000 keeps the counter from overflowing while it waits for a pending
                ' delete to finish.
                If ProcessDataLoggingCountSinceDelete_45 < 1000 Then ProcessDataLoggingCountSinceDelete_45 += 1
                If ProcessDataLoggingCountSinceDelete_45 >= 1000 AndAlso Not DatabaseDeletePending_45 Then
                    'Service has hit threashold and is not currently servicing a delete call. Okay to proceed.
                    Try
                        If DatebaseDeleteQueue_45.Count > 0 Then
                            Dim mDelete As ClassDBDelete_45
                            Dim tObject As Object = Nothing
                            ' At most one entry is taken per tick. If the dequeue fails, mDelete
                            ' is Nothing and the exception from the next lines is caught and logged
                            ' by the Catch below.
                            DatebaseDeleteQueue_45.TryDequeue(tObject)
                            mDelete = tObject
                            ' Cleared first so that a constructor failure leaves no reference to
                            ' the previous delete connection.
                            m_DBConnDelete_45 = Nothing
                            ' The group name is recorded before the delete connection object is
                            ' created. It is cleared again if the constructor throws.
                            DatabaseDeletePendingName_45 = mDelete.GroupName
                            m_DBConnDelete_45 = New ClassDBConnDelete_45(mDelete.GroupName, mDelete.DbName, mDelete.ConnectionString, mDelete.Provider, mDelete.DeleteString, mDelete.MongoDBSrv, mDelete.EnableSSL, mDelete.SSLCertificate, mDelete.SSLKey)
                        End If
                    Catch ex As Exception
                        DatabaseDeletePendingName_45 = ""
                        If m_LogErrors Then LogError("OPCSystemsDatabase:ModuleOPCSystems: ProcessDatabases_45: Delete Exception: " & ex.Message)
                    End Try
                End If
            End If

            ' Runs whether or not RuntimeStarted is set, so the disk-buffering limit is checked
            ' even before the runtime starts.
            If m_ProcessDatabasesCount_45 >= m_ProcessDatabasesTarget_45 Then
                m_ProcessDatabasesCount_45 = 0

                If LimitDiskBuffering Then CheckForOutLimitDiskBuffering()

            Else
                m_ProcessDatabasesCount_45 += 1
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("OPCSystemsDatabase:ModuleOPCSystems: ProcessDatabases_45: Main Exception: " & ex.Message)
        End Try
        ' Reset outside the Try so that later ticks are not blocked after an exception.
        m_InProcessDatabase_45 = False
    End Sub


    Friend AWSIoTGateway_45 As New ClassAWSIoTGateway_45

    Friend MQTTValuesHashtable_45 As New Dictionary(Of String, Object)
    Friend KafkaValuesHashtable_45 As New Dictionary(Of String, Object)
    Friend AWSIoTGatewayValuesHashtable_45 As New Dictionary(Of String, Object)
    Friend AzureIoTValuesHashtable As New Dictionary(Of String, Object)


End Module


Public Class ModuleHostInterface

    ''' <summary>
    ''' Starts the host services in order: process init, plain TCP, backup, secure TCP, the runtime
    ''' check, REST, then the MCP and oBIX servers, whose wrappers catch and log their own errors.
    ''' </summary>
    Public Shared Sub HostInit()
        OASProcess.Init()
        OASNetwork.StartTCP()
        OASNetwork.StartBackup()
        OASNetwork.StartSecureTCP()
        OASRuntime.StartCheckForRuntime()
        ZALTAREN.StartRESTServer()
        StartMCPServerIfEnabled()
        StartOBIXServer()
    End Sub

    ''' <summary>
    ''' Stops oBIX, MCP and REST first, then TCP and backup, then the service objects. It processes
    ''' logs with a Nothing argument and releases the license as the last step.
    ''' </summary>
    Public Shared Sub HostShutdown()
        StopOBIXServer()
        StopMCPServer()
        ZALTAREN.StopRESTServer()
        OASNetwork.StopTCP()
        OASNetwork.StopBackup()
        StopService()
        OASLogs.ProcessLogs(Nothing)
        ZalreZo.OASLicenseHub.Utils.LicenseHubUtils.ReleaseLicense() 'Releases License
    End Sub


    ''' <summary>
    ''' The failure is logged with a stack frame instead of being rethrown, so HostInit still goes
    ''' on to start the oBIX server.
    ''' </summary>
    Private Shared Sub StartMCPServerIfEnabled()
        Try
            MCPServerHost.StartMCPServer()
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Service", "MCP Server", "Error", 1,
                                    "MCP Server could not start: " & ex.Message, False, False, "",
                                    New Diagnostics.StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Errors are logged and swallowed so that HostShutdown carries on to the remaining stop steps
    ''' and the license release.
    ''' </summary>
    Private Shared Sub StopMCPServer()
        Try
            MCPServerHost.StopMCPServer()
        Catch ex As Exception
            LogError("MCP Server: Error stopping - " & ex.Message)
        End Try
    End Sub

    Private Shared Sub StartOBIXServer()
        Try
            oBIXServer.ObixServerHost.Start()
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Service", "oBIX Server", "Error", 1,
                                    "oBIX Server could not start: " & ex.Message, False, False, "",
                                    New Diagnostics.StackFrame(0, True))
        End Try
    End Sub

    Private Shared Sub StopOBIXServer()
        Try
            oBIXServer.ObixServerHost.Stop()
        Catch ex As Exception
            LogError("oBIX Server: Error stopping - " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The runtime stop check runs before the database and framework objects are told the service
    ''' is stopping.
    ''' </summary>
    Private Shared Sub StopService()
        CheckForStopActualRuntime()
        m_OPCSystemsDatabase.StoppingService()
        m_OASFramework_45.StoppingService()
    End Sub

End Class

Friend Class OASGUID
    ''' <summary>
    ''' Reads the GUID file from up to two locations and sets ModuleCommon.InstanceGUID only when
    ''' the stored serial matches this machine.
    ''' </summary>
    Friend Shared Sub LoadGUIDFile()

        If InstanceGUID <> "" Then

        End If


        Try
            Dim Binary_Writer As FileStream
            Dim GUIDFileLoaded As Boolean

            GUIDFileLoaded = False
            Try
                Dim MoveGUIDFile As Boolean
                MoveGUIDFile = False
                Dim WinUsersGUIDFolder As String
                WinUsersGUIDFolder = ""
                If WinOS Then
                    ' On Windows, the service account's local application data folder is a second
                    ' place where a GUID file may exist.
                    WinUsersGUIDFolder = System.Environment.SystemDirectory + Path.DirectorySeparatorChar + "config" + Path.DirectorySeparatorChar + "systemprofile" + Path.DirectorySeparatorChar + "AppData" + Path.DirectorySeparatorChar + "Local" + Path.DirectorySeparatorChar + OEM_AppData_Folder
                End If
                Dim configFileFound As Boolean = False
                ' The config folder copy is preferred. The service-profile copy is used on the
                ' first pass only when no config copy exists.
                If WinOS Then
                    If Directory.Exists(configFilesDir) AndAlso
                        File.Exists(configFilesDir + Path.DirectorySeparatorChar + OEM_Short_Product_Name + ".GUID") Then configFileFound = True
                    If Not configFileFound Then
                        If Directory.Exists(WinUsersGUIDFolder) Then
                            If File.Exists(WinUsersGUIDFolder + Path.DirectorySeparatorChar + OEM_Short_Product_Name + ".GUID") Then
                                MoveGUIDFile = True

                            End If
                        End If
                    End If
                End If

                Dim sMadeUpGUID As String = ""

                ' The first pass opens the preferred file. If opening or reading it throws, the
                ' second pass tries baseDir on Windows, or the config folder and then baseDir on
                ' other systems. A successful read ends the loop.
                For i = 0 To 1
                    Try
                        If i = 0 And configFileFound Then
                            Binary_Writer = New FileStream(configFilesDir + Path.DirectorySeparatorChar + OEM_Short_Product_Name + ".GUID", FileMode.Open)
                        ElseIf i = 0 And MoveGUIDFile Then
                            Binary_Writer = New FileStream(WinUsersGUIDFolder + Path.DirectorySeparatorChar + OEM_Short_Product_Name + ".GUID", FileMode.Open)
                        Else

                            If WinOS Then
                                Binary_Writer = New FileStream(baseDir + OEM_Short_Product_Name + ".GUID", FileMode.Open)
                            Else
                                Try
                                    Binary_Writer = New FileStream(configFilesDir + Path.DirectorySeparatorChar + OEM_Short_Product_Name + ".GUID", FileMode.Open)
                                Catch ex As Exception
                                    Binary_Writer = New FileStream(baseDir + OEM_Short_Product_Name + ".GUID", FileMode.Open)
                                End Try
                            End If
                        End If
                        Dim binformatter As New BinaryFormatter()
                        binformatter.Binder = TypeOnlyBinder.Default
                        ' Read from the file
                        Dim FileVersionNumber As Integer = binformatter.Deserialize(Binary_Writer)
                        ' A version below 1 is read without error but leaves GUIDFileLoaded False.
                        If FileVersionNumber >= 1 Then
                            Dim sMBSN As String = binformatter.Deserialize(Binary_Writer)
                            sMadeUpGUID = binformatter.Deserialize(Binary_Writer)
                            ' A serial mismatch still ends the loop at Exit For, so the other
                            ' location is not tried and InstanceGUID is left unchanged.
                            If sMBSN = OASLicense.GetMotherBoardSerialNumber(True, False) Then
                                GUIDFileLoaded = True
                            End If
                        End If
                        Binary_Writer.Close()
                        Exit For
                    Catch ex As Exception
                        Try
                            ' The close is guarded so that a second failure here does not abort
                            ' the loop before the next pass.
                            If Binary_Writer IsNot Nothing Then Binary_Writer.Close()
                        Catch
                        End Try

                    End Try
                Next

                ' The instance GUID is the stored GUID followed by the motherboard serial,
                ' processor ID and BIOS UUID. For example, "G", "M", "P" and "B" give "GMPB". If
                ' any lookup throws, only the stored GUID is kept.
                If GUIDFileLoaded Then
                    Try
                        Dim sMBSN As String = OASLicense.GetMotherBoardSerialNumber(True, False)
                        Dim sProcSN As String = OASLicense.GetProcessorID(True)
                        Dim sBIOSUUID As String = OASLicense.GetBiosUUID(True)

                        Dim MadeUpGuid As String = (sMBSN & sProcSN & sBIOSUUID)
                        ModuleCommon.InstanceGUID = sMadeUpGUID & MadeUpGuid
                    Catch
                        ModuleCommon.InstanceGUID = sMadeUpGUID
                    End Try
                End If
            Catch ex As Exception
                If m_LogErrors Then LogError("LoadGUIDFile: Exception")
            End Try
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleOPCSystems: LoadGUIDFile: Main Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the version, this machine's motherboard serial and NewStartInstanceGUID, in the order
    ''' LoadGUIDFile reads them back.
    ''' </summary>
    Friend Shared Sub SaveGUIDFile()
        Dim Binary_Writer As FileStream
        Try
            Dim hasProgramDataFiles As Boolean = False
            ' Strips the final character of the base directory, for example "C:\App\" becomes
            ' "C:\App", so a separator can be added explicitly.
            Dim exeDir As String = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.Length - 1)
            ' On Windows the config folder counts as usable only if it exists or can be created.
            ' On other systems hasProgramDataFiles stays False, and only the ConfigFiles subfolder
            ' is created.
            If WinOS Then
                If Not Directory.Exists(configFilesDir) Then
                    Try
                        Directory.CreateDirectory(configFilesDir)
                        If Directory.Exists(configFilesDir) Then hasProgramDataFiles = True
                    Catch
                    End Try
                Else
                    hasProgramDataFiles = True
                End If
            Else
                If Not Directory.Exists(exeDir & Path.DirectorySeparatorChar & "ConfigFiles") Then
                    Try
                        Directory.CreateDirectory(exeDir & Path.DirectorySeparatorChar & "ConfigFiles")
                    Catch
                    End Try
                End If
            End If


            ' With a usable config folder, both passes run: pass 0 writes the config folder copy
            ' and pass 1 writes a second copy next to the executable. Without one, a single
            ' fallback write is made and the loop exits.
            For i = 0 To 1
                Try
                    If i = 0 And hasProgramDataFiles Then
                        Binary_Writer = New FileStream(configFilesDir + Path.DirectorySeparatorChar + OEM_Short_Product_Name + ".GUID", FileMode.Create)
                    Else
                        If WinOS Then
                            Binary_Writer = New FileStream(exeDir + Path.DirectorySeparatorChar + OEM_Short_Product_Name + ".GUID", FileMode.Create)
                        Else
                            Binary_Writer = New FileStream(exeDir + Path.DirectorySeparatorChar + "ConfigFiles" + Path.DirectorySeparatorChar + OEM_Short_Product_Name + ".GUID", FileMode.Create)
                        End If
                    End If
                    Dim binformatter As New BinaryFormatter()
                    binformatter.Binder = TypeOnlyBinder.Default
                    ' Save the two variables to the disk.
                    Dim FileVersionNumber As Integer = 1
                    Dim sMBSN As String = OASLicense.GetMotherBoardSerialNumber(True, False)
                    Dim sMadeUpGUID As String = ModuleCommon.NewStartInstanceGUID
                    binformatter.Serialize(Binary_Writer, FileVersionNumber)
                    binformatter.Serialize(Binary_Writer, sMBSN)
                    ' The serial written here lets LoadGUIDFile reject a file copied from another
                    ' machine.
                    binformatter.Serialize(Binary_Writer, sMadeUpGUID)
                    Binary_Writer.Close()
                    If Not hasProgramDataFiles Then Exit For
                Catch ex As Exception
                    Try
                        If Binary_Writer IsNot Nothing Then Binary_Writer.Close()
                    Catch
                    End Try
                End Try
                ' This repeats the exit after the Catch, so a failed fallback write also ends the
                ' loop instead of retrying.
                If Not hasProgramDataFiles Then Exit For
            Next
        Catch ex As Exception
            If m_LogErrors Then LogError("SaveGUIDFile: Exception")
        End Try
    End Sub

End Class
