' Collects OAS error, OPC communication error, transaction, UDI transaction, recipe and named
' custom log entries from any thread into concurrent queues. It also keeps a three-level store of
' system errors, keyed by system type, group and category, with counts of active errors per system
' and per group. Logging calls only enqueue; a one-second timer runs ProcessLogs, which folds
' queued system-error records into the store, routes them to the text queues, then drains every
' text queue to hour-stamped files or the console. A one-minute timer drives hourly deletion of
' old log files. The Get* functions check the caller with OASUsers.ValidUserID and answer with an
' array led by "Success" or "Error", or a protobuf result object; where more than one of the three
' error dictionaries is locked, the order is m_SystemErrors, m_SystemErrorCounts,
' m_SystemGroupErrorCounts.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Net.Mail
Imports BrateRa
Imports ZalreZo.ModuleCommon
Imports Microsoft.Azure.Devices
Imports System.Text.Json
Imports System.Xml.Serialization
Imports System.ComponentModel

Public Class OASLogs

  ''' <summary>
  ''' Gates LogOPCError and the routing of LogType 1 system-error records in ProcessLogs;
  ''' LogRawOPCErrors enqueues whatever this flag says.
  ''' </summary>
  Friend Shared m_LogOPCErrors As Boolean 'enables logging of OPC Errors to \Log\OASCommErrors.txt folder
  ''' <summary>
  ''' When set, CheckForDeleteErrorLogs removes files under the error log prefix that are older than
  ''' DeleteLogErrorsDays, once per hour.
  ''' </summary>
  Friend Shared DeleteLogErrors As Boolean
  ''' <summary>
  ''' Same role as DeleteLogErrors for files under m_LogOPCErrorsPath, using DeleteLogOPCErrorsDays
  ''' as the age limit.
  ''' </summary>
  Friend Shared DeleteLogOPCErrors As Boolean

  ' transaction logging
  Friend Shared m_LogTransactionsAlarmLog As Boolean
  Friend Shared m_LogTransactionsAlarmNotification As Boolean
  Friend Shared m_LogTransactionsABandSiemens As Boolean
  Friend Shared m_LogTransactionsDatabase As Boolean
  Friend Shared m_LogTransactionsOPCUA As Boolean
  Friend Shared m_LogTransactionsOPCUABrowse As Boolean
  Friend Shared m_LogTransactionsOPCUAE As Boolean
  Friend Shared m_LogTransactionsDriverInterface As Boolean
  Friend Shared m_LogTransactionsOPC As Boolean
  Friend Shared m_LogTransactionsCalcs As Boolean
  Friend Shared m_LogTransactionsCANBus As Boolean
  Friend Shared m_LogTransactionsReports As Boolean
  Friend Shared m_LogTransactionsAWS As Boolean
  Friend Shared m_LogTransactionsAzureIoT As Boolean
  Friend Shared m_LogTransactionsMTConnect As Boolean
  Friend Shared m_LogTransactionsBACnet As Boolean
  Friend Shared m_LogTransactionsGPIO As Boolean
  Friend Shared m_LogTransactionsRESTAPI As Boolean
  Friend Shared m_LogTransactionsTrending As Boolean
  Friend Shared m_LogTransactionsAlarming As Boolean
  Friend Shared m_LogTransactionsConfig As Boolean
  Friend Shared m_LogTransactionsDataLog As Boolean
  Friend Shared m_LogTransactionsReadDB As Boolean
  Friend Shared m_LogTransactionsNetworking As Boolean
  Friend Shared m_LogTransactionsTagConfig As Boolean
  Friend Shared m_LogTransactionsOptionsConfig As Boolean
  Friend Shared m_LogTransactionsSystemStartup As Boolean
  Friend Shared m_LogTransactionsSystemRuntime As Boolean
  Friend Shared m_LogTransactionsUDP As Boolean
  'Driver Connections
  Friend Shared m_LogTransactionsDataRoute As Boolean
  Friend Shared m_LogTransactionsMQTT As Boolean
  Friend Shared m_LogTransactionsKafka As Boolean
  Friend Shared m_LogTransactionsSnowflake As Boolean
  Friend Shared m_LogTransactionsNorbeTecGateway As Boolean
  Friend Shared m_LogTransactionsoBIX As Boolean
  Friend Shared m_LogTransactionsoBIXServer As Boolean
  Friend Shared m_LogTransactionsModbus As Boolean
  Friend Shared m_LogTransactionsMCP As Boolean
  ''' <summary>
  ''' In this class the Boolean transaction flags are read only by GetEnabledTransactionLogs; these
  ''' two String settings count as enabled there whenever they are not empty, whatever their text.
  ''' </summary>
  Friend Shared m_LogTransactionsDataLog_Group As String = ""
  Friend Shared m_LogTransactionsModbus_DriverInterface As String = ""

  Friend Shared OPCUATracking As Boolean

  ''' <summary>
  ''' Created when the class is first used: ProcessLogs fires after 1000 ms and then every 1000 ms
  ''' on a thread-pool thread, so queued entries reach disk roughly once a second.
  ''' </summary>
  Private Shared ProcessLogsTimer As New System.Threading.Timer(New TimerCallback(AddressOf ProcessLogs), Nothing, 1000, 1000)
  ''' <summary>
  ''' Set for the length of a ProcessLogs run; a tick that finds it set returns at once, so a slow
  ''' write cycle is not overlapped and its queued work waits for the next tick.
  ''' </summary>
  Private Shared m_InProcessLogs As Boolean = False

  ''' <summary>
  ''' Fed by LogSystemError, the raw system-error methods and options tracking; drained once per
  ''' tick by ProcessLogs, so the error store lags callers by up to about a second.
  ''' </summary>
  Private Shared m_SystemErrorQueue As New ConcurrentQueue(Of ClassSystemErrorData)
  ''' <summary>
  ''' Holds finished lines for the OAS error log: timestamped ones from LogError, untouched ones
  ''' from LogRawErrors, and lines built in ProcessLogs from system errors whose LogType is not 1.
  ''' </summary>
  Private Shared m_ErrorLogQueue As New ConcurrentQueue(Of String)
  ''' <summary>
  ''' Fires every 60000 ms; CheckForDeleteErrorLogs does its real work only when the hour has
  ''' changed since its last run.
  ''' </summary>
  Private Shared ProcessCheckErrorLogDeleteTimer As New System.Threading.Timer(New TimerCallback(AddressOf ProcessErrorLogDelete), Nothing, 60000, 60000)
  Friend Shared m_SystemErrors As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, ClassSystemError))) 'key is SystemType, Group, Category, Value is system error
  ''' <summary>
  ''' Counts only categories currently in error: raised when a category turns to error, lowered
  ''' (never below zero) when it clears, and reduced by a whole group in ClearSystemErrorGroup.
  ''' </summary>
  Friend Shared m_SystemErrorCounts As New Dictionary(Of String, Integer) 'key is SystemType, value is count of system errors by system
  ''' <summary>
  ''' Same counting as m_SystemErrorCounts one level down; GetServiceErrors reads it to flag each
  ''' group of a system as in error when its count is above zero.
  ''' </summary>
  Friend Shared m_SystemGroupErrorCounts As New Dictionary(Of String, Dictionary(Of String, Integer)) 'key is SystemType, Group, value is count of system errors

  Private Shared m_OPCErrorLogQueue As New ConcurrentQueue(Of String)
  Private Shared m_TransactionLogQueue As New ConcurrentQueue(Of String)
  Private Shared m_UDITransactionLogQueue As New ConcurrentQueue(Of String)
  Private Shared m_RecipeLogQueue As New ConcurrentQueue(Of String)
  ''' <summary>
  ''' Maps a custom log name to its queue; the Dictionary itself is not concurrent, so every read or
  ''' add is done under SyncLock on it, and names are never removed once added.
  ''' </summary>
  Private Shared m_CustomLogHastable As New Dictionary(Of String, ConcurrentQueue(Of String))

  Friend Shared m_LogErrors As Boolean = True 'enables logging of OAS Errors to \Log\OASErrors.txt folder
  ''' <summary>
  ''' Path rules shared by every log path here: a single leading backslash means relative to
  ''' OASSystem.baseDir, a leading "\\" is kept as is, "console" (any case) sends lines to the
  ''' console, and the last segment is a file prefix to which "-yyyy-MM-dd-HH.txt" is appended.
  ''' </summary>
  Friend Shared m_LogErrorsPath As String = "\Log" + System.IO.Path.DirectorySeparatorChar + "OASErrors"
  Friend Shared m_LogOPCErrorsPath As String = "\Log" + System.IO.Path.DirectorySeparatorChar + "OASCommErrors"
  Friend Shared SendLogErrorsPath As Boolean = True
  ''' <summary>
  ''' Age limit in days for deleting error log files, measured against each file's creation time.
  ''' </summary>
  Friend Shared DeleteLogErrorsDays As Integer = 7
  Friend Shared DeleteLogOPCErrorsDays As Integer = 7
  Private Shared m_InProcessErrorLogDelete As Boolean = False
  ''' <summary>
  ''' All members are Shared; an instance carries no state.
  ''' </summary>
  Public Sub New()
  End Sub

  ' best to use this version of the call as it records the stack frame
  Friend Shared Sub LogSystemErrorWithStack(ByVal LogType As Integer, ByVal IsError As Boolean, ByVal SystemType As String, ByVal Group As String, ByVal Category As String, ByVal MessageID As Integer, ByVal LogString As String, Optional ByVal ForcePrevMessage As Boolean = False, Optional ByVal KeepInstance As Boolean = False, Optional ByVal KeepInstanceID As String = "", Optional ByVal theStackFrame As StackFrame = Nothing)

    ' Adds the caller's location to the message before queuing it: source file without ".vb",
    ' method name and line number, each left as "unknown" if reading it fails.
    If theStackFrame IsNot Nothing Then
      Try
        Dim TheFile As String = "unknown"
        Try
          ' GetFileName returns Nothing when the frame carries no file information; TheFile then
          ' becomes Nothing and the File part of the suffix comes out empty rather than "unknown".
          TheFile = theStackFrame.GetFileName
          If TheFile IsNot Nothing Then
            ' Cuts the last ".vb" out of the name, so "...\OASLogs.vb" becomes "...\OASLogs".
            If TheFile.EndsWith(".vb") Then TheFile = TheFile.Remove(TheFile.LastIndexOf(".vb"), 3)
            ' Drops a fixed directory prefix so only the part of the path below it stays; a path
            ' that does not contain the prefix is left unchanged.
            TheFile = TheFile.Replace("C:\OPCSystemsNET20\OASEngine\OASEngine\", "")
          End If
        Catch ex As Exception

        End Try
        Dim TheMethod As String = "unknown"
        Try
          TheMethod = theStackFrame.GetMethod().Name
        Catch ex As Exception

        End Try
        Dim TheLine As String = "unknown"
        Try
          ' GetFileLineNumber gives 0 when no line information is available, so the suffix can
          ' read "Line: 0".
          TheLine = theStackFrame.GetFileLineNumber.ToString
        Catch ex As Exception

        End Try

        ' The suffix goes on its own line under the message; the surrounding Try means the record
        ' is still queued even if building the suffix fails.
        LogString += vbCrLf + "OAS Version: " + myProductVersion + " File: " + TheFile + " Method: " + TheMethod + " Line: " + TheLine


      Catch ex As Exception

      End Try
    End If

    ' Hands over to LogSystemError, so both entry points end in the same queue and the same
    ' processing.
    LogSystemError(LogType, IsError, SystemType, Group, Category, MessageID, LogString, ForcePrevMessage, KeepInstance, KeepInstanceID)

  End Sub

  Friend Shared Sub LogSystemError(ByVal LogType As Integer, ByVal IsError As Boolean, ByVal SystemType As String, ByVal Group As String, ByVal Category As String, ByVal MessageID As Integer, ByVal LogString As String, Optional ByVal ForcePrevMessage As Boolean = False, Optional ByVal KeepInstance As Boolean = False, Optional ByVal KeepInstanceID As String = "")

    ' Only enqueues a record; nothing is stored, counted or written until the next ProcessLogs
    ' tick, so HasActiveSystemError and GetServiceErrors may not see it for up to about a second.
    m_SystemErrorQueue.Enqueue(New ClassSystemErrorData(LogType, IsError, SystemType, Group, Category, LogString, MessageID, ForcePrevMessage, KeepInstance, KeepInstanceID))

  End Sub

  Friend Shared Sub LogError(ByVal LogString As String)

    ' Lines carry only the time of day, e.g. "14:03:07.250 message"; the date and hour live in the
    ' file name chosen when ProcessLogs writes the batch.
    If m_LogErrors Then
      If m_LogErrorsPath <> "" Then
        If TimeStampIsUTC Then
          m_ErrorLogQueue.Enqueue(Date.UtcNow.ToString("HH:mm:ss.fff") & " " & LogString)
        Else
          m_ErrorLogQueue.Enqueue(Date.Now.ToString("HH:mm:ss.fff") & " " & LogString)
        End If
      End If
    End If

  End Sub

  Friend Shared Sub LogError(ByVal ex As Exception, ByVal LogString As String)

    If m_LogErrors Then

      ' With no text and no exception there is nothing to write, so the call is ignored.
      If String.IsNullOrEmpty(LogString) And ex Is Nothing Then Exit Sub

      If ex IsNot Nothing Then
        LogString += " - Version: " & myProductVersion & " - " & ex.Message & " - " & ex.StackTrace.Substring(ex.StackTrace.LastIndexOf(System.IO.Path.DirectorySeparatorChar) + 1)
      End If

      If TimeStampIsUTC Then
        m_ErrorLogQueue.Enqueue(Date.UtcNow.ToString("HH:mm:ss.fff") & " " & LogString)
      Else
        m_ErrorLogQueue.Enqueue(Date.Now.ToString("HH:mm:ss.fff") & " " & LogString)
      End If

    End If

  End Sub

  ''' <summary>
  ''' Same pattern as LogError but for the OPC communication log, gated by m_LogOPCErrors and a
  ''' non-empty m_LogOPCErrorsPath.
  ''' </summary>
  Friend Shared Sub LogOPCError(ByVal LogString As String)

    If m_LogOPCErrors Then
      If m_LogOPCErrorsPath <> "" Then
        If TimeStampIsUTC Then
          m_OPCErrorLogQueue.Enqueue(Date.UtcNow.ToString("HH:mm:ss.fff") & " " & LogString)
        Else
          m_OPCErrorLogQueue.Enqueue(Date.Now.ToString("HH:mm:ss.fff") & " " & LogString)
        End If
      End If
    End If

  End Sub

  ' function to return all OAS errors
  Friend Shared Function GetAllServiceErrors(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String) As Object()

    ' Filled by ValidUserID with its reason for refusing access, which is appended to the error
    ' reply.
    Dim ErrorString As String = ""

    Dim returnArray() As Object

    ' Returns every stored category as one flat list, with no filtering by type or group and no
    ' sorting.
    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSystemStatus", ErrorString, False) = False Then
      'return Error indicating security error
      returnArray = {"Error", "Invalid Security Access for System Errors" & vbCrLf & vbCrLf & ErrorString}
      Return returnArray
    End If

    Dim AllErrors As New List(Of Object())

    Try
      SyncLock m_SystemErrors
        For Each SystemKVP As KeyValuePair(Of String, Dictionary(Of String, Dictionary(Of String, ClassSystemError))) In m_SystemErrors
          For Each GroupKVP As KeyValuePair(Of String, Dictionary(Of String, ClassSystemError)) In SystemKVP.Value
            For Each CategoryKVP As KeyValuePair(Of String, ClassSystemError) In GroupKVP.Value
              ' create new array
              Dim tempError As ClassSystemError = CategoryKVP.Value
              ' Each row has six items in this order: system type, group, category, IsError,
              ' ErrorTime, Message; cleared categories are included with IsError False.
              AllErrors.Add({SystemKVP.Key, GroupKVP.Key, CategoryKVP.Key, tempError.IsError, tempError.ErrorTime, tempError.Message})
            Next
          Next
        Next
      End SyncLock
    Catch ex As Exception
      returnArray = {"Error", ex.Message}
      Return returnArray
    End Try

    ' The second element is a List(Of Object()), not an array; row order follows the Dictionary
    ' enumeration order.
    returnArray = {"Success", AllErrors}

    Return returnArray

  End Function

  ''' <summary>
  ''' True only when at least one category stored under this type and group is currently in error; a
  ''' missing type or group, or any exception, gives False.
  ''' </summary>
  Friend Shared Function HasActiveSystemError(ByVal type As String, ByVal group As String) As Boolean

    Try
      SyncLock m_SystemErrors
        Dim TypeErrors As Dictionary(Of String, Dictionary(Of String, ClassSystemError)) = Nothing
        If m_SystemErrors.ContainsKey(type) = False Then Return False
        TypeErrors = m_SystemErrors(type)

        Dim GroupErrors As Dictionary(Of String, ClassSystemError) = Nothing
        If TypeErrors.ContainsKey(group) = False Then Return False
        GroupErrors = TypeErrors(group)

        For Each kvp As KeyValuePair(Of String, ClassSystemError) In GroupErrors
          If kvp.Value IsNot Nothing Then
            If kvp.Value.IsError Then Return True
          End If
        Next
      End SyncLock
    Catch ex As Exception

    End Try
    Return False 'assume no active errors if we can't find anyting

  End Function

  ''' <summary>
  ''' Removes a whole group from the store and subtracts its active count from its system; for
  ''' example a group count of 2 under a system count of 5 leaves the system at 3 and the group at
  ''' 0.
  ''' </summary>
  Friend Shared Sub ClearSystemErrorGroup(ByVal type As String, ByVal group As String)

    Try
      SyncLock m_SystemErrors
        SyncLock m_SystemErrorCounts
          SyncLock m_SystemGroupErrorCounts
            If m_SystemErrors.ContainsKey(type) Then
              Dim TypeErrors As Dictionary(Of String, Dictionary(Of String, ClassSystemError)) = m_SystemErrors(type)
              If TypeErrors.ContainsKey(group) Then
                ' Removes the group's stored categories and takes the group's active count off
                ' the system count.
                TypeErrors.Remove(group)
                ' The count entry for the group is kept at 0 rather than removed, so
                ' GetServiceErrors still finds it with TryGetValue.
                If m_SystemGroupErrorCounts.ContainsKey(type) AndAlso m_SystemGroupErrorCounts(type).ContainsKey(group) Then
                  Dim GroupCount As Integer = m_SystemGroupErrorCounts(type)(group)
                  m_SystemGroupErrorCounts(type)(group) = 0
                  If m_SystemErrorCounts.ContainsKey(type) Then
                    ' Math.Max keeps the system count from going negative if the two counters have
                    ' drifted apart.
                    m_SystemErrorCounts(type) = Math.Max(0, m_SystemErrorCounts(type) - GroupCount)
                  End If
                  ' Runs only when the group had a count entry; a group stored without one does
                  ' not re-check SystemErrorExists here.
                  ClearSystemErrorExistsIfNoneOutstanding()
                End If
              End If
            End If
          End SyncLock
        End SyncLock
      End SyncLock
    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Clears SystemErrorExists when no system has an active error count left.
  ''' </summary>
  Private Shared Sub ClearSystemErrorExistsIfNoneOutstanding()
    ' Reads m_SystemErrorCounts without locking it, so callers must already hold that lock, as
    ' ClearSystemErrorGroup and ProcessLogs do; SystemErrorExists is left alone while any system
    ' count is above zero.
    For Each intCount As Integer In m_SystemErrorCounts.Values
      If intCount > 0 Then Return
    Next
    SystemErrorExists = False
  End Sub

  ''' <summary>
  ''' Builds display names in this fixed order for each enabled transaction log; with nothing
  ''' enabled the list is empty.
  ''' </summary>
  Friend Shared Function GetEnabledTransactionLogs() As List(Of String)

    Dim TransactionLogs As New List(Of String)

    Try

      If m_LogTransactionsDriverInterface Then TransactionLogs.Add("Driver Interface")
      If m_LogTransactionsModbus Then TransactionLogs.Add("Modbus")
      If Not String.IsNullOrEmpty(m_LogTransactionsModbus_DriverInterface) Then TransactionLogs.Add("Modbus Driver Interface")
      If m_LogTransactionsABandSiemens Then TransactionLogs.Add("AB and Siemens")
      If m_LogTransactionsMQTT Then TransactionLogs.Add("MQTT")
      If m_LogTransactionsKafka Then TransactionLogs.Add("Kafka")
      If m_LogTransactionsSnowflake Then TransactionLogs.Add("Snowflake")
      If m_LogTransactionsNorbeTecGateway Then TransactionLogs.Add("NorbeTec Gateway")
      If m_LogTransactionsoBIX Then TransactionLogs.Add("oBIX")
      If m_LogTransactionsoBIXServer Then TransactionLogs.Add("oBIX Server")
      If m_LogTransactionsOPC Then TransactionLogs.Add("OPC")
      If m_LogTransactionsOPCUA Then TransactionLogs.Add("OPC UA")
      If m_LogTransactionsOPCUABrowse Then TransactionLogs.Add("OPC UA Browse")
      If m_LogTransactionsOPCUAE Then TransactionLogs.Add("OPC UA A&E")
      If m_LogTransactionsDatabase Then TransactionLogs.Add("Database")
      If m_LogTransactionsDataLog Then TransactionLogs.Add("Data Logging")
      If Not String.IsNullOrEmpty(m_LogTransactionsDataLog_Group) Then TransactionLogs.Add("Data Logging Group")
      If m_LogTransactionsReadDB Then TransactionLogs.Add("Read Database")
      If m_LogTransactionsDataRoute Then TransactionLogs.Add("Data Route")
      If m_LogTransactionsAlarmLog Then TransactionLogs.Add("Alarm Logging")
      If m_LogTransactionsAlarmNotification Then TransactionLogs.Add("Alarm Notification")
      If m_LogTransactionsAlarming Then TransactionLogs.Add("Alarming")
      If m_LogTransactionsCalcs Then TransactionLogs.Add("Calculations")
      If m_LogTransactionsTrending Then TransactionLogs.Add("Trending")
      If m_LogTransactionsReports Then TransactionLogs.Add("Reports")
      If m_LogTransactionsAWS Then TransactionLogs.Add("AWS IoT")
      If m_LogTransactionsAzureIoT Then TransactionLogs.Add("Azure IoT")
      If m_LogTransactionsMTConnect Then TransactionLogs.Add("MTConnect")
      If m_LogTransactionsBACnet Then TransactionLogs.Add("BACnet")
      If m_LogTransactionsGPIO Then TransactionLogs.Add("GPIO")
      If m_LogTransactionsCANBus Then TransactionLogs.Add("CANBus")
      If m_LogTransactionsUDP Then TransactionLogs.Add("UDP")
      If m_LogTransactionsNetworking Then TransactionLogs.Add("Networking")
      If m_LogTransactionsRESTAPI Then TransactionLogs.Add("REST API")
      If m_LogTransactionsConfig Then TransactionLogs.Add("Config")
      If m_LogTransactionsTagConfig Then TransactionLogs.Add("Tag Config")
      If m_LogTransactionsOptionsConfig Then TransactionLogs.Add("Options Config")
      If m_LogTransactionsSystemStartup Then TransactionLogs.Add("System Startup")
      If m_LogTransactionsSystemRuntime Then TransactionLogs.Add("System Runtime")
    Catch ex As Exception

    End Try

    Return TransactionLogs

  End Function

  ' function to return the OAS Errors by System type, or all OAS errors or OAS error count
  Friend Shared Function GetServiceErrors(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal SystemType As String, ByVal Group As String, ByVal Category As String, ByVal Version As Integer, ByVal UseProtobuf As Boolean) As Object

    ' Non-protobuf answers are a flat array read by position: "Success", then a count where one is
    ' given, then fixed-size records; errors come back as a two-element array of "Error" and a
    ' reason.
    Dim returnArray(1) As Object
    Dim ErrorString As String = ""
    Dim TempError As ClassSystemError

    Try

      ' A refused caller gets only ErrorString set in the protobuf result, with Success left at
      ' its default.
      If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSystemStatus", ErrorString, False) = False Then
        'return Error indicating security error
        If UseProtobuf Then
          Return New BrilaRel.System_Errors_Result With {.ErrorString = "Invalid Security Access for System Errors" & vbCrLf & vbCrLf & ErrorString}
        End If
        returnArray(0) = "Error"
        returnArray(1) = "Invalid Security Access for System Errors" & vbCrLf & vbCrLf & ErrorString
        Return returnArray
      End If

      Dim TypeErrors As Dictionary(Of String, Dictionary(Of String, ClassSystemError))
      Dim GroupErrors As Dictionary(Of String, ClassSystemError)

      Dim returnValues As New List(Of Object)
      Dim returnSystemErrorValues As New List(Of BrilaRel.System_Error_Data)
      ' Protobuf results carry no "Success" marker in the list; success is reported through the
      ' Success property at the end.
      If Not UseProtobuf Then
        returnValues.Add("Success")
      End If

      SyncLock m_SystemErrors
        SyncLock m_SystemErrorCounts
          SyncLock m_SystemGroupErrorCounts
            ' Three levels of query: type, group and category all given returns one category with
            ' history; type and group lists a group's categories; type alone lists its groups; an
            ' empty type lists all systems.
            If SystemType <> "" Then
              ' get the system errors by system type
              If m_SystemErrors.ContainsKey(SystemType) = True Then
                TypeErrors = m_SystemErrors(SystemType)

                If Group <> "" Then
                  ' get the system errors by system group
                  If Category <> "" Then

                    ' A Category given without a Group is not looked up; that case falls through
                    ' to the type-level group listing below.
                    If TypeErrors.ContainsKey(Group) = True Then

                      GroupErrors = TypeErrors(Group)

                      If GroupErrors.ContainsKey(Category) = True Then
                        TempError = GroupErrors(Category)
                        If UseProtobuf Then
                          Dim ers As New BrilaRel.System_Error_Data
                          ers.IsError = TempError.IsError
                          ers.ErrorTime = TempError.ErrorTime
                          ers.Message = TempError.Message
                          returnSystemErrorValues.Add(ers)
                        Else
                          returnValues.Add(TempError.IsError)
                          returnValues.Add(TempError.ErrorTime)
                          returnValues.Add(TempError.Message)
                        End If

                        ' The history is read as alternating time and message entries, so an array
                        ' of length 2n holds n earlier messages; IsError of the current entry is
                        ' passed in.
                        Dim PreviousMessages As Object() = CType(TempError.GetPreviousMessages(TempError.IsError), Object())

                        If UseProtobuf Then
                          If PreviousMessages IsNot Nothing Then
                            ' Each earlier message becomes its own record that reuses the current
                            ' IsError, following the current entry as the first record.
                            For index As Integer = 0 To CInt(PreviousMessages.Length / 2) - 1
                              Dim ers As New BrilaRel.System_Error_Data
                              ers.IsError = TempError.IsError
                              Dim ErrorTime As Date = CDate(PreviousMessages(index * 2))
                              Dim Message As String = CStr(PreviousMessages(index * 2 + 1))
                              ers.ErrorTime = ErrorTime
                              ers.Message = Message
                              returnSystemErrorValues.Add(ers)
                            Next
                          End If
                        Else
                          ' Example: a history of 4 entries adds the count 2 (a Double, from "/")
                          ' and then the 4 entries, giving "Success", IsError, ErrorTime, Message,
                          ' 2, t1, m1, t2, m2.
                          If PreviousMessages Is Nothing Then
                            ' return 0 array indicating no previous history
                            returnValues.Add(0)
                          Else
                            ' return number of entries in the returned array
                            returnValues.Add(PreviousMessages.GetLength(0) / 2)
                            ' add returned error history data to group of returned array
                            returnValues.AddRange(PreviousMessages)
                          End If
                        End If

                      Else
                        ' this error category does not exist
                        If UseProtobuf Then
                          Return New BrilaRel.System_Errors_Result() With {.ErrorString = "Does Not Exist"}
                        End If
                        returnArray(0) = "Error"
                        returnArray(1) = "Does Not Exist"
                        Return returnArray
                      End If
                    Else
                      ' this error group does not exist
                      If UseProtobuf Then
                        Return New BrilaRel.System_Errors_Result() With {.ErrorString = "Does Not Exist"}
                      End If
                      returnArray(0) = "Error"
                      returnArray(1) = "Does Not Exist"
                      Return returnArray
                    End If
                  Else
                    ' return all error categories within the specified system type and group
                    If TypeErrors.ContainsKey(Group) Then

                      GroupErrors = TypeErrors(Group)

                      ' Non-protobuf layout is a count and then key, IsError, ErrorTime per
                      ' category, sorted by key; categories "B" and "A" give "Success", 2, "A", …,
                      ' "B", ….
                      If UseProtobuf = False Then
                        'add the number of returned values for responding application to loop through
                        returnValues.Add(GroupErrors.Count)
                      End If

                      Dim keysSL As New List(Of String)
                      keysSL.AddRange(GroupErrors.Keys)
                      keysSL.Sort()

                      For Each key As String In keysSL
                        If UseProtobuf = False Then
                          returnValues.Add(key)
                        End If
                        TempError = GroupErrors(key)
                        If UseProtobuf Then
                          Dim ers As New BrilaRel.System_Error_Data
                          ers.IsError = TempError.IsError
                          ers.ErrorTime = TempError.ErrorTime
                          ' In this listing the record's Message field holds the category name,
                          ' not the stored message text.
                          ers.Message = key
                          returnSystemErrorValues.Add(ers)
                        Else
                          returnValues.Add(TempError.IsError)
                          returnValues.Add(TempError.ErrorTime)
                        End If
                      Next
                    Else
                      ' this error group does not exist
                      If UseProtobuf Then
                        Return New BrilaRel.System_Errors_Result() With {.ErrorString = "Does Not Exist"}
                      End If
                      returnArray(0) = "Error"
                      returnArray(1) = "Does Not Exist"
                      Return returnArray
                    End If
                  End If
                Else
                  ' return all groups within the specified system type
                  Dim keysGroupsSL As New List(Of String)
                  Dim tempDic As Dictionary(Of String, Integer)
                  If m_SystemGroupErrorCounts.ContainsKey(SystemType) Then
                    tempDic = m_SystemGroupErrorCounts(SystemType)
                  Else
                    tempDic = New Dictionary(Of String, Integer)
                  End If

                  keysGroupsSL.AddRange(TypeErrors.Keys)
                  keysGroupsSL.Sort()

                  If UseProtobuf Then
                    For Each key As String In keysGroupsSL
                      Dim ers As New BrilaRel.System_Error_Data
                      ers.Message = key
                      Dim TempVal As Integer
                      ' TryGetValue sets TempVal to 0 when the group has no count entry, so such a
                      ' group reads as not in error.
                      tempDic.TryGetValue(key, TempVal)
                      If TempVal > 0 Then ers.IsError = True
                      returnSystemErrorValues.Add(ers)
                    Next
                  Else
                    'add the number of returned values for responding application to loop through
                    returnValues.Add(keysGroupsSL.Count)

                    For Each key As String In keysGroupsSL
                      returnValues.Add(key)
                      Dim TempVal As Integer
                      tempDic.TryGetValue(key, TempVal)
                      If TempVal > 0 Then
                        returnValues.Add(True)
                      Else
                        returnValues.Add(False)
                      End If
                    Next
                  End If
                End If
              Else
                ' this error type does not exist
                If UseProtobuf Then
                  Return New BrilaRel.System_Errors_Result() With {.ErrorString = "Does Not Exist"}
                End If
                returnArray(0) = "Error"
                returnArray(1) = "Does Not Exist"
                Return returnArray
              End If

            Else

              ' return all errors by type
              SystemErrorHasOccurredAndNotRead = False

              Dim keysSL As New List(Of String)
              keysSL.AddRange(m_SystemErrors.Keys)
              keysSL.Sort()

              ' Each system is flagged as in error when its count in m_SystemErrorCounts is above
              ' zero; Message holds the system type name.
              If UseProtobuf Then
                For Each key As String In keysSL
                  Dim ers As New BrilaRel.System_Error_Data
                  ers.Message = key
                  Dim TempVal As Integer
                  m_SystemErrorCounts.TryGetValue(key, TempVal)
                  If TempVal > 0 Then ers.IsError = True
                  returnSystemErrorValues.Add(ers)
                Next
              Else
                'add the number of returned values for responding application to loop through
                returnValues.Add(keysSL.Count)

                For Each key As String In keysSL
                  returnValues.Add(key)
                  Dim TempVal As Integer
                  m_SystemErrorCounts.TryGetValue(key, TempVal)
                  If TempVal > 0 Then
                    returnValues.Add(True)
                  Else
                    returnValues.Add(False)
                  End If
                Next
              End If
            End If
          End SyncLock
        End SyncLock
      End SyncLock
      ' Protobuf replies pack all gathered records into one result with Success set; otherwise the
      ' flat list becomes an Object array.
      If UseProtobuf Then
        Return New BrilaRel.System_Errors_Result With {.SystemErrors = returnSystemErrorValues.ToArray, .Success = True}
      Else
        Return returnValues.ToArray
      End If
    Catch ex As Exception
      If m_LogErrors Then LogError("ModuleCommon: GetServiceErrors: Main Exception: " & ex.Message)
      If UseProtobuf Then
        Return New BrilaRel.System_Errors_Result With {.ErrorString = "Error Getting System Errors"}
      End If
      returnArray(0) = "Error"
      returnArray(1) = "Error Getting System Errors"
      Return returnArray
    End Try

  End Function

  ''' <summary>
  ''' Returns the full paths of all ".txt" files in the directory holding the error logs, which can
  ''' include files that are not error logs.
  ''' </summary>
  Friend Shared Function GetErrorLogFileList(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String) As Object()

    Dim returnArray(1) As Object
    Dim ErrorString As String = ""

    Try

      If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSystemStatus", ErrorString, False) = False Then
        'return Error indicating security error
        returnArray(0) = "Error"
        returnArray(1) = "Invalid Security Access for System Errors" & vbCrLf & vbCrLf & ErrorString
        Return returnArray
      End If

      ' get the Error Log Path
      ' if errors are logged to the console there are no files to return

      Dim LogPath As String = m_LogErrorsPath

      ' With console output no files exist to list, so the call reports an error instead of an
      ' empty list.
      If LogPath.ToLower = "console" Then
        returnArray(0) = "Error"
        returnArray(1) = "Error Log path set to console output, no way to obtain files as they are not logged."
        Return returnArray
      End If

      ' A single leading backslash means relative to OASSystem.baseDir; "\\" paths are left
      ' untouched.
      If LogPath.StartsWith("\") AndAlso Not LogPath.StartsWith("\\") Then
        LogPath = OASSystem.baseDir & LogPath.Remove(0, 1)
      End If

      ' Cuts off the file prefix after the last separator, so "…\Log\OASErrors" becomes the
      ' "…\Log" directory to list.
      Dim Index As Integer = LogPath.LastIndexOf(System.IO.Path.DirectorySeparatorChar)

      If Index > 0 Then
        LogPath = LogPath.Remove(Index, LogPath.Count - Index)
      End If

      ' get list of files in Error Log Path

      Try
        Dim ErrorLogDir As New IO.DirectoryInfo(LogPath)
        Dim ErrorLogFileList() As IO.FileInfo = ErrorLogDir.GetFiles("*.txt")
        ' With no matching files the bound is -1, which gives a zero-length array, so an empty
        ' directory returns "Success" with an empty list.
        Dim ReturnList(ErrorLogFileList.GetLength(0) - 1) As String

        ' add name of each file (with path) to return array
        If ErrorLogFileList.GetLength(0) > 0 Then
          For Index = 0 To ErrorLogFileList.GetLength(0) - 1
            Dim ErrorLogFile As IO.FileInfo = ErrorLogFileList(Index)
            ReturnList(Index) = ErrorLogFile.FullName
          Next
        End If

        ' return array
        returnArray(0) = "Success"
        returnArray(1) = ReturnList
        Return returnArray

      Catch ex As Exception
        returnArray(0) = "Error"
        returnArray(1) = "Error Getting Error Log File List"
        Return returnArray
      End Try

    Catch ex As Exception
      If m_LogErrors Then LogError("ModuleCommon: GetErrorLogFileList: Main Exception: " & ex.Message)
      returnArray(0) = "Error"
      returnArray(1) = "Error Getting Error Log File List"
      Return returnArray
    End Try

  End Function

  ''' <summary>
  ''' Returns the lines of one log file, but only for a path that resolves inside the error log
  ''' directory.
  ''' </summary>
  Friend Shared Function GetErrorLogFileContents(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal FullFilePath As String) As Object()

    Dim returnArray(1) As Object
    Dim ErrorString As String = ""

    Try

      If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSystemStatus", ErrorString, False) = False Then
        'return Error indicating security error
        returnArray(0) = "Error"
        returnArray(1) = "Invalid Security Access for System Errors" & vbCrLf & vbCrLf & ErrorString
        Return returnArray
      End If

      'read file pointed to by FullFilePath

      Dim Errorfile As StreamReader = Nothing

      Try

        ' The path check runs before any file is opened, and a refused path gets the same reply
        ' text as a read failure.
        If Not IsWithinErrorLogDirectory(FullFilePath) Then
          returnArray(0) = "Error"
          returnArray(1) = "Error Getting Error Log File Contents"
          Return returnArray
        End If

        Dim LogLines As New List(Of String)
        ' GetFullPath resolves ".." segments and relative parts the same way the directory check
        ' did, so the file opened is the one that was checked.
        Errorfile = New StreamReader(Path.GetFullPath(FullFilePath))
        If Errorfile IsNot Nothing Then
          Try
            ' A read error partway through is swallowed, and the lines read so far are still
            ' returned.
            While Not Errorfile.EndOfStream
              LogLines.Add(Errorfile.ReadLine)
            End While
          Catch ex As Exception

          End Try

          Errorfile.Close()

          ' An empty file is reported as an error rather than as success with no lines.
          If LogLines.Count > 0 Then
            'return array of contents of log
            returnArray(0) = "Success"
            returnArray(1) = LogLines.ToArray
            Return returnArray
          Else
            returnArray(0) = "Error"
            returnArray(1) = "Error Getting Error Log File Contents"
            Return returnArray
          End If
        Else
          returnArray(0) = "Error"
          returnArray(1) = "Error Getting Error Log File Contents"
          Return returnArray
        End If

      Catch ex As Exception
        Try
          If Errorfile IsNot Nothing Then
            Errorfile.Close()
          End If
        Catch ex2 As Exception
        End Try
        returnArray(0) = "Error"
        returnArray(1) = "Error Getting Error Log File Contents"
        Return returnArray
      End Try

    Catch ex As Exception
      If m_LogErrors Then LogError("ModuleCommon: GetErrorLogFileContents: Main Exception: " & ex.Message)
      returnArray(0) = "Error"
      returnArray(1) = "Error Getting Error Log File Contents"
      Return returnArray
    End Try

  End Function

  ''' <summary>
  ''' Accepts a path only if, after resolution, it lies under the directory of m_LogErrorsPath taken
  ''' as written or taken relative to OASSystem.baseDir.
  ''' </summary>
  Private Shared Function IsWithinErrorLogDirectory(ByVal FilePath As String) As Boolean

    ' An empty path, no configured error path or console output means there is no directory to
    ' compare against, so the answer is False.
    If String.IsNullOrEmpty(FilePath) OrElse String.IsNullOrEmpty(m_LogErrorsPath) OrElse m_LogErrorsPath.ToLower = "console" Then Return False

    ' Windows paths are compared without regard to case; other systems compare them exactly.
    Dim Comparison As StringComparison = If(OperatingSystem.IsWindows(), StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
    Dim FullFile As String = Path.GetFullPath(FilePath)

    Dim Candidates As New List(Of String)
    Candidates.Add(m_LogErrorsPath)
    ' A single-backslash path is tried both as written and under baseDir, since which one applies
    ' depends on how the path is later resolved.
    If m_LogErrorsPath.StartsWith("\") AndAlso Not m_LogErrorsPath.StartsWith("\\") Then
      Candidates.Add(OASSystem.baseDir & m_LogErrorsPath.Remove(0, 1))
    End If

    For Each Candidate As String In Candidates
      ' Strips the file prefix, so "\Log\OASErrors" yields the candidate directory "\Log"; a
      ' separator only at position 0 is kept.
      Dim Index As Integer = Candidate.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
      If Index > 0 Then
        Candidate = Candidate.Remove(Index)
      End If
      If Candidate = "" Then Continue For
      ' The trailing separator stops a sibling such as "…\Log2" from matching "…\Log", since
      ' "…\Log2\x.txt" does not start with "…\Log\".
      Dim FullDir As String = Path.GetFullPath(Candidate).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
      ' A request such as "…\Log\..\other.txt" resolves to a path outside the directory and fails
      ' this prefix test.
      If FullFile.StartsWith(FullDir, Comparison) Then Return True
    Next

    Return False

  End Function

  ''' <summary>
  ''' Writes the two counters to the error log through LogError, so nothing is written when error
  ''' logging is off.
  ''' </summary>
  Friend Shared Sub LogSystemStatus()

    If m_LogErrors Then
      LogError("LogSystemStatus: LastIndexInProcessValues: " & m_LastIndexInProcessValuesMaster.ToString)
      LogError("LogSystemStatus: m_ProcessValuesMasterCount: " & m_ProcessValuesMasterCount.ToString)
    End If

  End Sub

  ''' <summary>
  ''' Only clears the in-process flag held in ModuleCommon; no counters are reset.
  ''' </summary>
  Friend Shared Sub ResetSystemStatus()

    m_InProcessValuesMaster = False

  End Sub

  ''' <summary>
  ''' Recipe lines are queued as given, with no timestamp and no enabled check, and ProcessLogs
  ''' writes them under the transaction path with "-Recipes-" in the name.
  ''' </summary>
  Friend Shared Sub LogRawRecipes(ByVal LogStrings() As String)

    For Each LocalString As String In LogStrings
      m_RecipeLogQueue.Enqueue(LocalString)
    Next

  End Sub

  ''' <summary>
  ''' Lines are queued as given, with no timestamp and no m_LogErrors check, and are written on the
  ''' next tick.
  ''' </summary>
  Friend Shared Sub LogRawErrors(ByVal LogStrings() As String)

    For Each LocalString As String In LogStrings
      m_ErrorLogQueue.Enqueue(LocalString)
    Next

  End Sub

  ''' <summary>
  ''' Same as LogRawErrors but for the OPC communication log queue, bypassing m_LogOPCErrors.
  ''' </summary>
  Friend Shared Sub LogRawOPCErrors(ByVal LogStrings() As String)

    For Each LocalString As String In LogStrings
      m_OPCErrorLogQueue.Enqueue(LocalString)
    Next

  End Sub

  ''' <summary>
  ''' The array is read as records of 9 values each: IsError, SystemType, Group, Category, Message,
  ''' MessageID, ForcePrevMessage, KeepInstance, KeepInstanceID.
  ''' </summary>
  Friend Shared Sub LogRawSystemErrors(LogType As Integer, ByVal localRawValues As Object())

    If localRawValues IsNot Nothing Then
      ' The record count is length/9 rounded by CInt, so 18 values give 2 records starting at
      ' indexes 0 and 9.
      For Index As Integer = 0 To CInt(localRawValues.GetLength(0) / 9) - 1
        m_SystemErrorQueue.Enqueue(New ClassSystemErrorData(LogType,
                                                            CBool(localRawValues(Index * 9)),
                                                            CStr(localRawValues(Index * 9 + 1)),
                                                            CStr(localRawValues(Index * 9 + 2)),
                                                            CStr(localRawValues(Index * 9 + 3)),
                                                            CStr(localRawValues(Index * 9 + 4)),
                                                            CInt(localRawValues(Index * 9 + 5)),
                                                            CBool(localRawValues(Index * 9 + 6)),
                                                            CBool(localRawValues(Index * 9 + 7)),
                                                            CStr(localRawValues(Index * 9 + 8))))
      Next
    End If

  End Sub

  ''' <summary>
  ''' Protobuf form of LogRawSystemErrors; each incoming record maps field for field onto a queued
  ''' ClassSystemErrorData with the given LogType.
  ''' </summary>
  Friend Shared Sub LogRawSystemErrors_Protobuf(ByVal LogType As Integer, ByVal localRawSystemErrors As BrilaRel.System_Error())

    If localRawSystemErrors IsNot Nothing Then
      For Each ers As BrilaRel.System_Error In localRawSystemErrors
        m_SystemErrorQueue.Enqueue(New ClassSystemErrorData(LogType,
                                                            ers.IsError,
                                                            ers.SystemType,
                                                            ers.Group,
                                                            ers.Category,
                                                            ers.Message,
                                                            ers.MessageID,
                                                            ers.ForcePrevMessage,
                                                            ers.KeepInstance,
                                                            ers.KeepInstanceID))
      Next
    End If

  End Sub

  ''' <summary>
  ''' One switch covers all kinds: the line is queued when any transaction log is enabled and a
  ''' transaction path is set, without checking which kind the caller is.
  ''' </summary>
  Friend Shared Sub LogTransaction(ByVal LogString As String)

    'used to log transactions
    If ModuleCommon_Utils.OneOrMoreTransactionLogsEnabled() Then
      If m_LogTransactionsPath <> "" Then
        If TimeStampIsUTC Then
          m_TransactionLogQueue.Enqueue(Date.UtcNow.ToString("HH:mm:ss.fff") & " " & LogString)
        Else
          m_TransactionLogQueue.Enqueue(Date.Now.ToString("HH:mm:ss.fff") & " " & LogString)
        End If
      End If
    End If

  End Sub

  ''' <summary>
  ''' Gated by its own flag and path; its lines go to a separate queue and file from the general
  ''' transaction log.
  ''' </summary>
  Friend Shared Sub LogUDITransaction(ByVal LogString As String)

    If m_LogUDITransactions Then
      If m_LogUDITransactionsPath <> "" Then
        If TimeStampIsUTC Then
          m_UDITransactionLogQueue.Enqueue(Date.UtcNow.ToString("HH:mm:ss.fff") & " " & LogString)
        Else
          m_UDITransactionLogQueue.Enqueue(Date.Now.ToString("HH:mm:ss.fff") & " " & LogString)
        End If
      End If
    End If

  End Sub

  ''' <summary>
  ''' Lines are queued as given, with no timestamp and no enabled check.
  ''' </summary>
  Friend Shared Sub LogRawTransactions(ByVal LogStrings() As String)

    For Each LocalString As String In LogStrings
      m_TransactionLogQueue.Enqueue(LocalString)
    Next

  End Sub

  ''' <summary>
  ''' Named custom log entry built from an exception when LogString is empty; the stack trace is cut
  ''' after its first directory separator, unlike the other overloads that cut after the last.
  ''' </summary>
  Friend Shared Sub LogCustomString(ByVal FileName As String, ByVal ex As Exception, ByVal LogString As String)

    'used to log string without LogString turned On
    If FileName <> "" Then

      If String.IsNullOrEmpty(LogString) Then
        LogString = ex.Message & " - " & ex.StackTrace.Substring(ex.StackTrace.IndexOf(System.IO.Path.DirectorySeparatorChar) + 1)
      End If

      ' A new name gets its own queue on first use; both the lookup and the add happen under the
      ' lock, so two callers cannot add the same name twice.
      SyncLock m_CustomLogHastable
        Dim TempLogCustomQueue As ConcurrentQueue(Of String)
        If m_CustomLogHastable.ContainsKey(FileName) Then
          TempLogCustomQueue = m_CustomLogHastable(FileName)
        Else
          TempLogCustomQueue = New ConcurrentQueue(Of String)
          m_CustomLogHastable.Add(FileName, TempLogCustomQueue)
        End If
        If TimeStampIsUTC Then
          TempLogCustomQueue.Enqueue(Date.UtcNow.ToString("HH:mm:ss.fff") & " " & LogString)
        Else
          TempLogCustomQueue.Enqueue(Date.Now.ToString("HH:mm:ss.fff") & " " & LogString)
        End If
      End SyncLock
    End If

  End Sub

  ''' <summary>
  ''' Appends the exception message and the stack trace tail after the last separator to LogString;
  ''' with no text and no exception the call is ignored.
  ''' </summary>
  Friend Shared Sub LogCustomString(ByVal FileName As String, ByVal LogString As String, ByVal ex As Exception)

    'used to log string without LogString turned On
    If FileName <> "" Then

      If String.IsNullOrEmpty(LogString) And ex Is Nothing Then Exit Sub

      If ex IsNot Nothing Then
        LogString += " - " & ex.Message & " - " & ex.StackTrace.Substring(ex.StackTrace.LastIndexOf(System.IO.Path.DirectorySeparatorChar) + 1)
      End If

      SyncLock m_CustomLogHastable
        Dim TempLogCustomQueue As ConcurrentQueue(Of String)
        If m_CustomLogHastable.ContainsKey(FileName) Then
          TempLogCustomQueue = m_CustomLogHastable(FileName)
        Else
          TempLogCustomQueue = New ConcurrentQueue(Of String)
          m_CustomLogHastable.Add(FileName, TempLogCustomQueue)
        End If
        If TimeStampIsUTC Then
          TempLogCustomQueue.Enqueue(Date.UtcNow.ToString("HH:mm:ss.fff") & " " & LogString)
        Else
          TempLogCustomQueue.Enqueue(Date.Now.ToString("HH:mm:ss.fff") & " " & LogString)
        End If
      End SyncLock
    End If

  End Sub

  ''' <summary>
  ''' The only custom overload that honours the name filter: when EnableCustomLoggingWithName is
  ''' set, any other name is dropped.
  ''' </summary>
  Friend Shared Sub LogCustomString(ByVal FileName As String, ByVal LogString As String)

    'used to log string without LogString turned On
    If FileName <> "" Then
      If EnableCustomLoggingWithName Then
        If FileName <> CustomLoggingName Then
          Exit Sub
        End If
      End If
      SyncLock m_CustomLogHastable
        Dim TempLogCustomQueue As ConcurrentQueue(Of String)
        If m_CustomLogHastable.ContainsKey(FileName) Then
          TempLogCustomQueue = m_CustomLogHastable(FileName)
        Else
          TempLogCustomQueue = New ConcurrentQueue(Of String)
          m_CustomLogHastable.Add(FileName, TempLogCustomQueue)
        End If
        If TimeStampIsUTC Then
          TempLogCustomQueue.Enqueue(Date.UtcNow.ToString("HH:mm:ss.fff") & " " & LogString)
        Else
          TempLogCustomQueue.Enqueue(Date.Now.ToString("HH:mm:ss.fff") & " " & LogString)
        End If
      End SyncLock
    End If

  End Sub

  ''' <summary>
  ''' Like the overload above but with no name filter, so the entry is queued whatever
  ''' EnableCustomLoggingWithName says.
  ''' </summary>
  Friend Shared Sub LogCustom(ByVal FileName As String, ByVal LogString As String)

    'used to log string without LogString turned On
    If FileName <> "" Then


      SyncLock m_CustomLogHastable
        Dim TempLogCustomQueue As ConcurrentQueue(Of String)
        If m_CustomLogHastable.ContainsKey(FileName) Then
          TempLogCustomQueue = m_CustomLogHastable(FileName)
        Else
          TempLogCustomQueue = New ConcurrentQueue(Of String)
          m_CustomLogHastable.Add(FileName, TempLogCustomQueue)
        End If
        If TimeStampIsUTC Then
          TempLogCustomQueue.Enqueue(Date.UtcNow.ToString("HH:mm:ss.fff") & " " & LogString)
        Else
          TempLogCustomQueue.Enqueue(Date.Now.ToString("HH:mm:ss.fff") & " " & LogString)
        End If
      End SyncLock
    End If

  End Sub

  Friend Shared Sub LogRawCustomStrings(ByVal LogStrings() As String)

    Try

      ' The array is read as name and text pairs; the pair count is length/2 converted by CType,
      ' e.g. 6 entries give 3 pairs.
      Dim loopEnd As Integer = CType((LogStrings.GetLength(0) / 2), Integer)
      Dim Index As Integer
      Dim LogStringsIndex As Integer = 0

      SyncLock m_CustomLogHastable
        For Index = 0 To loopEnd - 1
          ' Example {"Pump","a","","x","Valve","b"}: Pump gets "a", the empty name skips "x",
          ' Valve gets "b"; the texts are queued with no timestamp.
          If LogStrings(LogStringsIndex) <> "" Then
            Dim TempLogCustomQueue As ConcurrentQueue(Of String)
            If EnableCustomLoggingWithName Then
              ' With the filter on, a pair whose name differs still advances past its text, so the
              ' pairing stays aligned.
              If LogStrings(LogStringsIndex) = CustomLoggingName Then
                If m_CustomLogHastable.ContainsKey(LogStrings(LogStringsIndex)) Then
                  TempLogCustomQueue = m_CustomLogHastable(LogStrings(LogStringsIndex))
                Else
                  TempLogCustomQueue = New ConcurrentQueue(Of String)
                  m_CustomLogHastable.Add(LogStrings(LogStringsIndex), TempLogCustomQueue)
                End If
                LogStringsIndex += 1
                TempLogCustomQueue.Enqueue(LogStrings(LogStringsIndex))
              Else
                LogStringsIndex += 1
              End If
            Else
              If m_CustomLogHastable.ContainsKey(LogStrings(LogStringsIndex)) Then
                TempLogCustomQueue = m_CustomLogHastable(LogStrings(LogStringsIndex))
              Else
                TempLogCustomQueue = New ConcurrentQueue(Of String)
                m_CustomLogHastable.Add(LogStrings(LogStringsIndex), TempLogCustomQueue)
              End If
              LogStringsIndex += 1
              TempLogCustomQueue.Enqueue(LogStrings(LogStringsIndex))
            End If
          Else
            LogStringsIndex += 1
          End If
          ' Moves from the text of this pair to the name of the next; every branch above advances
          ' by exactly one before this.
          LogStringsIndex += 1
        Next
      End SyncLock

    Catch ex As Exception
      If m_LogErrors Then LogError("Logs: LogRawCustomStrings: Main Exception: " & ex.Message)
    End Try

  End Sub

    ''' <summary>
    ''' One pass of the one-second timer: folds queued system errors into the store and counts, then
    ''' drains every text queue and writes each batch to its hour-stamped file or the console.
    ''' </summary>
    Friend Shared Sub ProcessLogs(ByVal state As Object)

        If m_InProcessLogs = True Then
            Exit Sub
        Else
            m_InProcessLogs = True
            ' Counts each run that gets past the guard.
            OASProcess.ThreadCountProcessLogs += 1
        End If

        Try

            ' Entries are cast to ClassSystemErrorData, so this queue must hold only that type;
            ' once moved they are handled in this same tick.
            If OASOptions.m_OptionsTracking AndAlso OASOptions.m_OptionsTrackingQueue.Count > 0 Then
                'create sync lock so options are processed together within the log message
                SyncLock OASOptions.m_OptionsTrackingQueue
                    While OASOptions.m_OptionsTrackingQueue.Count > 0
                        Dim qObj As Object
                        OASOptions.m_OptionsTrackingQueue.TryDequeue(qObj)
                        m_SystemErrorQueue.Enqueue(CType(qObj, ClassSystemErrorData))
                    End While
                End SyncLock
            End If

            Dim localSystemErrors As New List(Of ClassSystemErrorData)
            Dim sysError As ClassSystemErrorData
            ' Takes a snapshot of the queue; records added while this tick runs wait for the next
            ' one.
            While m_SystemErrorQueue.TryDequeue(sysError)
                localSystemErrors.Add(sysError)
            End While

            Dim localRawValues() As ClassSystemErrorData = localSystemErrors.ToArray

            If localRawValues.GetLength(0) > 0 Then

                Dim TypeErrors As Dictionary(Of String, Dictionary(Of String, ClassSystemError))
                Dim GroupErrors As Dictionary(Of String, ClassSystemError)
                Dim IsOldError As Boolean = False
                Dim IsNewError As Boolean = False
                Dim ProcessStoreError As Boolean
                SyncLock m_SystemErrors
                    SyncLock m_SystemErrorCounts
                        SyncLock m_SystemGroupErrorCounts
                            For Each localSystemError As ClassSystemErrorData In localRawValues

                                IsNewError = False
                                IsOldError = False
                                ProcessStoreError = True

                                ' see if there are already System Errors by type

                                If m_SystemErrors.ContainsKey(localSystemError.SystemType) = True Then
                                    TypeErrors = m_SystemErrors(localSystemError.SystemType)
                                Else
                                    ' no
                                    If localSystemError.IsError Or localSystemError.ForcePrevMessage Then
                                        TypeErrors = New Dictionary(Of String, Dictionary(Of String, ClassSystemError))
                                        m_SystemErrors.Add(localSystemError.SystemType, TypeErrors)
                                    Else
                                        ProcessStoreError = False
                                    End If
                                End If

                                ' is there already the system error by group?
                                If ProcessStoreError Then
                                    ' Same rule one level down: only an error or a forced message
                                    ' creates the group.
                                    If TypeErrors.ContainsKey(localSystemError.Group) = True Then
                                        GroupErrors = TypeErrors(localSystemError.Group)
                                    Else
                                        ' no
                                        If localSystemError.IsError Or localSystemError.ForcePrevMessage Then
                                            GroupErrors = New Dictionary(Of String, ClassSystemError)
                                            TypeErrors.Add(localSystemError.Group, GroupErrors)
                                        Else
                                            ProcessStoreError = False
                                        End If
                                    End If
                                End If

                                ' Is there already the System Error Category within Group?
                                If ProcessStoreError Then
                                    ' An existing category may change state; the two checks below
                                    ' look only at the stored state and the new state, so repeated
                                    ' errors or repeated clears leave the counts unchanged.
                                    If GroupErrors.ContainsKey(localSystemError.Category) = True Then
                                        'yes, check to see if the category error is fromthe same message
                                        ' create system error object based upon local values
                                        Dim TempError As ClassSystemError = GroupErrors(localSystemError.Category)
                                        If TempError.IsError And localSystemError.IsError = False Then
                                            ' there is already a system error, check to see if the error exists and if the error is flipping it's status indicating system error transitioned from Error to not Error
                                            IsOldError = True
                                        End If
                                        If TempError.IsError = False And localSystemError.IsError Then
                                            ' there is not an existing current sysetm error, check to see if the error exists and if the error is flipping it's status indicating system error transitioned from not Error to Error
                                            IsNewError = True
                                        End If
                                        ' The stored entry is updated through NewMessage with the
                                        ' record's values whether or not the state changed.
                                        TempError.NewMessage(localSystemError.IsError, localSystemError.ErrorTime, localSystemError.Message, localSystemError.MessageID, localSystemError.ForcePrevMessage, localSystemError.KeepInstance, localSystemError.KeepInstanceID)
                                    Else
                                        ' no, add it
                                        If localSystemError.IsError Or localSystemError.ForcePrevMessage Then
                                            Dim TempError As New ClassSystemError(localSystemError.IsError, localSystemError.ErrorTime, localSystemError.SystemType, localSystemError.Group, localSystemError.Category, localSystemError.Message, localSystemError.MessageID, localSystemError.ForcePrevMessage, localSystemError.KeepInstance, localSystemError.KeepInstanceID)
                                            GroupErrors.Add(localSystemError.Category, TempError)
                                            If localSystemError.IsError Then IsNewError = True
                                        End If
                                    End If

                                    ' Counting example: category A errors (system 1, group 1), B
                                    ' errors (2, 2), A clears (1, 1), B clears (0, 0), and
                                    ' SystemErrorExists is then cleared if no other system has a
                                    ' count.
                                    If IsNewError Or IsOldError Then
                                        If IsNewError Then
                                            ' up the error count for the system
                                            If m_SystemErrorCounts.ContainsKey(localSystemError.SystemType) Then
                                                Dim ErrorCount As Integer = m_SystemErrorCounts.Item(localSystemError.SystemType)
                                                ' increment count and reset it in the Dic
                                                ErrorCount += 1
                                                m_SystemErrorCounts.Item(localSystemError.SystemType) = ErrorCount
                                            Else
                                                m_SystemErrorCounts.Add(localSystemError.SystemType, 1)
                                            End If

                                            ' up the error count for the group within the system
                                            If m_SystemGroupErrorCounts.ContainsKey(localSystemError.SystemType) Then

                                                Dim tempDic As Dictionary(Of String, Integer) = m_SystemGroupErrorCounts.Item(localSystemError.SystemType)
                                                If tempDic.ContainsKey(localSystemError.Group) Then
                                                    Dim ErrorCount As Integer = tempDic.Item(localSystemError.Group)
                                                    ErrorCount += 1
                                                    tempDic.Item(localSystemError.Group) = ErrorCount
                                                Else
                                                    tempDic.Add(localSystemError.Group, 1)
                                                End If

                                            Else
                                                Dim tempDic As New Dictionary(Of String, Integer)
                                                tempDic.Add(localSystemError.Group, 1)
                                                m_SystemGroupErrorCounts.Add(localSystemError.SystemType, tempDic)
                                            End If
                                        End If

                                        If IsOldError Then
                                            ' follow same logic, opposite direction, by downing counts of errors
                                            If m_SystemErrorCounts.ContainsKey(localSystemError.SystemType) Then
                                                Dim ErrorCount As Integer = m_SystemErrorCounts.Item(localSystemError.SystemType)
                                                ' decrement count and reset it in the Dic
                                                ErrorCount -= 1
                                                ' Counts never go below zero, even when a clear
                                                ' arrives for an entry counted before a group was
                                                ' cleared.
                                                If ErrorCount < 0 Then ErrorCount = 0
                                                m_SystemErrorCounts.Item(localSystemError.SystemType) = ErrorCount
                                                ' SystemErrorExists is re-checked only when this
                                                ' system reaches zero, because any count still above
                                                ' zero keeps it set.
                                                If ErrorCount = 0 Then
                                                    ' check to see if there are no other errors outstanding, and reset the overall macine error if they have
                                                    ClearSystemErrorExistsIfNoneOutstanding()
                                                End If
                                            End If

                                            ' down the error count for the group within the system
                                            If m_SystemGroupErrorCounts.ContainsKey(localSystemError.SystemType) Then
                                                Dim tempDic As Dictionary(Of String, Integer) = m_SystemGroupErrorCounts.Item(localSystemError.SystemType)
                                                Dim ErrorCount As Integer = tempDic.Item(localSystemError.Group)
                                                ErrorCount -= 1
                                                If ErrorCount < 0 Then ErrorCount = 0
                                                tempDic.Item(localSystemError.Group) = ErrorCount
                                            End If
                                        End If
                                    End If

                                    ' Set for every error record, including repeats of an existing
                                    ' error; GetServiceErrors clears the unread flag when the
                                    ' top-level list is read.
                                    If localSystemError.IsError Then
                                        ' set systen error status to debug view of error status is aware of system error
                                        SystemErrorHasOccurredAndNotRead = True
                                        SystemErrorExists = True
                                    End If

                                    ' Only errors and forced messages produce a log line, stamped
                                    ' with the record's own ErrorTime; these lines land in queues
                                    ' drained below, so they are written in this same tick.
                                    If localSystemError.IsError Or localSystemError.ForcePrevMessage Then
                                        ' LogType 1 goes to the OPC communication log; every other
                                        ' value goes to the OAS error log.
                                        If localSystemError.LogType = 1 Then ' Log OPC

                                            If m_LogOPCErrors Then
                                                If m_LogOPCErrorsPath <> "" Then
                                                    m_OPCErrorLogQueue.Enqueue(localSystemError.ErrorTime.ToString("HH:mm:ss.fff") & " " & localSystemError.SystemType & " - " & localSystemError.Group & " - " & localSystemError.Category & " - " & localSystemError.Message)
                                                End If
                                            End If
                                        Else
                                            If m_LogErrors Then
                                                If m_LogErrorsPath <> "" Then
                                                    m_ErrorLogQueue.Enqueue(localSystemError.ErrorTime.ToString("HH:mm:ss.fff") & " " & localSystemError.SystemType & " - " & localSystemError.Group & " - " & localSystemError.Category & " - " & localSystemError.Message)
                                                End If
                                            End If
                                        End If
                                    End If

                                End If
                            Next
                        End SyncLock
                    End SyncLock
                End SyncLock
            End If

            Dim errorArray() As String = {}
            Dim errorsFound As Boolean = False
            Dim opcErrorArray() As String = {}
            Dim opcErrorsFound As Boolean = False
            Dim transactionArray() As String = {}
            Dim transactionsFound As Boolean = False
            Dim custTransactionArray() As String = {}
            Dim custTransactionsFound As Boolean = False
            Dim recipeArray() As String = {}
            Dim recipesFound As Boolean = False

            Dim logStringSL As New List(Of String)
            Dim localString As String

            ' The same list is reused for each queue and cleared before each drain.
            logStringSL.Clear()

            'Error log
            While m_ErrorLogQueue.TryDequeue(localString)
                logStringSL.Add(localString)
            End While
            errorArray = logStringSL.ToArray

            If errorArray.Length > 0 Then
                errorsFound = True
            Else
                errorsFound = False
            End If

            'opc error log
            logStringSL.Clear()
            While m_OPCErrorLogQueue.TryDequeue(localString)
                logStringSL.Add(localString)
            End While
            opcErrorArray = logStringSL.ToArray

            If opcErrorArray.Length > 0 Then
                opcErrorsFound = True
            Else
                opcErrorsFound = False
            End If

            'transaction log
            logStringSL.Clear()
            While m_TransactionLogQueue.TryDequeue(localString)
                logStringSL.Add(localString)
            End While
            transactionArray = logStringSL.ToArray

            If transactionArray.Length > 0 Then
                transactionsFound = True
            Else
                transactionsFound = False
            End If

            'customer transaction log
            logStringSL.Clear()
            While m_UDITransactionLogQueue.TryDequeue(localString)
                logStringSL.Add(localString)
            End While
            custTransactionArray = logStringSL.ToArray

            If custTransactionArray.Length > 0 Then
                custTransactionsFound = True
            Else
                custTransactionsFound = False
            End If

            'recipe log
            logStringSL.Clear()
            While m_RecipeLogQueue.TryDequeue(localString)
                logStringSL.Add(localString)
            End While
            recipeArray = logStringSL.ToArray

            If recipeArray.Length > 0 Then
                recipesFound = True
            Else
                recipesFound = False
            End If

            ' One clock reading names all files in this tick, so a line stamped 14:59:59.900 and
            ' written after 15:00 goes into the "-15" file.
            Dim LogDateTimeNow As DateTime
            If TimeStampIsUTC Then
                LogDateTimeNow = Date.UtcNow
            Else
                LogDateTimeNow = Date.Now
            End If

            '############ Begin Writing Logs
            'Write log data - always attempt to open the log file each time it needs to be written to
            Dim traceFile As StreamWriter = Nothing

            'Write Errors to file
            If errorsFound = True Then
                Dim LogToConsole As Boolean = False
                Try

                    Dim logFilePath As String

                    ' The test ignores case, so "Console" also selects console output.
                    If m_LogErrorsPath.ToLower = "console" Then
                        LogToConsole = True
                    Else

                        ' Example: "\Log\OASErrors" at hour 14 becomes OASSystem.baseDir &
                        ' "Log\OASErrors-yyyy-MM-dd-14.txt"; a new file starts each hour because
                        ' the name changes.
                        If m_LogErrorsPath.StartsWith("\") AndAlso Not m_LogErrorsPath.StartsWith("\\") Then
                            logFilePath = OASSystem.baseDir & m_LogErrorsPath.Remove(0, 1) & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        Else
                            logFilePath = m_LogErrorsPath & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        End If

                        ' Append mode creates the file if it is missing and adds to it otherwise.
                        traceFile = New StreamWriter(logFilePath, True)

                    End If

                    For Each LocalString In errorArray
                        If LogToConsole Then
                            Console.WriteLine(LocalString)
                        Else
                            traceFile.WriteLine(LocalString)
                        End If
                    Next

                    'close the file
                    If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                        ' traceFile is shared by all the write sections; each closes its own
                        ' writer before the next one opens.
                        traceFile.Close()
                    End If
                Catch ex As Exception
                    'Try to close file if error
                    Try
                        ' The drained lines are not queued again, so a batch whose open or write
                        ' fails is dropped.
                        If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                            traceFile.Close()
                        End If
                    Catch ex2 As Exception
                    End Try
                End Try
            End If

            'Write OPC Communication Errors to file
            If opcErrorsFound = True Then
                Dim LogToConsole As Boolean = False
                Try
                    Dim logFilePath As String

                    If m_LogOPCErrorsPath.ToLower = "console" Then
                        LogToConsole = True
                    Else

                        ' Same path rules as the error log, applied to m_LogOPCErrorsPath.
                        If m_LogOPCErrorsPath.StartsWith("\") AndAlso Not m_LogOPCErrorsPath.StartsWith("\\") Then
                            logFilePath = OASSystem.baseDir & m_LogOPCErrorsPath.Remove(0, 1) & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        Else
                            logFilePath = m_LogOPCErrorsPath & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        End If

                        traceFile = New StreamWriter(logFilePath, True)

                    End If

                    For Each LocalString In opcErrorArray
                        If LogToConsole Then
                            Console.WriteLine(LocalString)
                        Else
                            traceFile.WriteLine(LocalString)
                        End If
                    Next

                    'close the file
                    If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                        traceFile.Close()
                    End If
                Catch ex As Exception
                    'Try to close file if error
                    Try
                        If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                            traceFile.Close()
                        End If
                    Catch ex2 As Exception
                    End Try
                End Try
            End If

            'Write Transactions
            If transactionsFound = True Then
                Dim LogToConsole As Boolean = False
                Try
                    Dim logFilePath As String

                    ' Transaction lines go to the console only when the transaction path itself is
                    ' "console".
                    If m_LogTransactionsPath.ToLower = "console" Then
                        LogToConsole = True
                    Else

                        If m_LogTransactionsPath.StartsWith("\") AndAlso Not m_LogTransactionsPath.StartsWith("\\") Then
                            logFilePath = OASSystem.baseDir & m_LogTransactionsPath.Remove(0, 1) & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        Else
                            logFilePath = m_LogTransactionsPath & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        End If

                        traceFile = New StreamWriter(logFilePath, True)

                    End If

                    For Each LocalString In transactionArray
                        If LogToConsole Then
                            Console.WriteLine(LocalString)
                        Else
                            traceFile.WriteLine(LocalString)
                        End If
                    Next

                    'close the file
                    If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                        traceFile.Close()
                    End If
                Catch ex As Exception
                    'Try to close file if error
                    Try
                        If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                            traceFile.Close()
                        End If
                    Catch ex2 As Exception
                    End Try
                End Try
            End If

            'Write Customer Transactions
            If custTransactionsFound = True Then
                Dim LogToConsole As Boolean = False
                Try
                    Dim logFilePath As String

                    ' The UDI transaction log follows its own path setting, both for the console
                    ' test and for the file name.
                    If m_LogUDITransactionsPath.ToLower = "console" Then
                        LogToConsole = True
                    Else

                        If m_LogUDITransactionsPath.StartsWith("\") AndAlso Not m_LogUDITransactionsPath.StartsWith("\\") Then
                            logFilePath = OASSystem.baseDir & m_LogUDITransactionsPath.Remove(0, 1) & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        Else
                            logFilePath = m_LogUDITransactionsPath & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        End If

                        traceFile = New StreamWriter(logFilePath, True)

                    End If

                    For Each LocalString In custTransactionArray
                        If LogToConsole Then
                            Console.WriteLine(LocalString)
                        Else
                            traceFile.WriteLine(LocalString)
                        End If
                    Next

                    'close the file
                    If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                        traceFile.Close()
                    End If
                Catch ex As Exception
                    'Try to close file if error
                    Try
                        If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                            traceFile.Close()
                        End If
                    Catch ex2 As Exception
                    End Try
                End Try
            End If


            'Write Recipes
            If recipesFound = True Then
                Dim LogToConsole As Boolean = False
                Try
                    Dim logFilePath As String

                    ' Recipes follow m_LogErrorsPath for the console decision but
                    ' m_LogTransactionsPath for the file, named "<transactions
                    ' prefix>-Recipes-yyyy-MM-dd-HH.txt".
                    If m_LogErrorsPath.ToLower = "console" Then
                        LogToConsole = True
                    Else

                        If m_LogTransactionsPath.StartsWith("\") AndAlso Not m_LogTransactionsPath.StartsWith("\\") Then
                            logFilePath = OASSystem.baseDir & m_LogTransactionsPath.Remove(0, 1) & "-Recipes-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        Else
                            logFilePath = m_LogTransactionsPath & "-Recipes-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                        End If

                        traceFile = New StreamWriter(logFilePath, True)

                    End If

                    For Each LocalString In recipeArray
                        If LogToConsole Then
                            Console.WriteLine(LocalString)
                        Else
                            traceFile.WriteLine(LocalString)
                        End If
                    Next

                    'close the file
                    If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                        traceFile.Close()
                    End If
                Catch ex As Exception
                    'Try to close file if error
                    Try
                        If Not LogToConsole AndAlso traceFile IsNot Nothing Then
                            traceFile.Close()
                        End If
                    Catch ex2 As Exception
                    End Try
                End Try
            End If


            ' Held for the whole custom write, so custom logging calls wait here and no name is
            ' added while the dictionary is enumerated.
            SyncLock m_CustomLogHastable
                ' Write Custom logs to disk based on stored logging path if paths and strings exist, or to the Console
                Dim LogCustomToConsole As Boolean = False

                ' Custom logs go to the console when the error log path is "console", not when the
                ' transaction path is.
                If m_LogErrorsPath.ToLower = "console" Then
                    LogCustomToConsole = True
                End If

                For Each kvp As KeyValuePair(Of String, ConcurrentQueue(Of String)) In m_CustomLogHastable
                    Dim TempLogCustomQueue As ConcurrentQueue(Of String) = kvp.Value
                    If TempLogCustomQueue.Count > 0 Then
                        Dim TempName As String = kvp.Key
                        ' Example: transaction path "\Log\T" and name "Pump" at hour 9 give
                        ' OASSystem.baseDir & "Log\T-Pump-yyyy-MM-dd-09.txt".
                        Dim TempFileBasePath As String = m_LogTransactionsPath & "-"
                        Try
                            Dim logFilePath As String

                            If LogCustomToConsole Then
                                'do nothing as we are already setup to log to the console
                            Else

                                If TempFileBasePath.StartsWith("\") AndAlso Not TempFileBasePath.StartsWith("\\") Then
                                    logFilePath = OASSystem.baseDir & TempFileBasePath.Remove(0, 1) & TempName & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                                Else
                                    logFilePath = TempFileBasePath & TempName & "-" & LogDateTimeNow.ToString("yyyy-MM-dd-HH") & ".txt"
                                End If

                                traceFile = New StreamWriter(logFilePath, True)

                            End If

                            ' Dequeues directly from the name's queue until it is empty; console
                            ' lines are prefixed with the name so different logs can be told
                            ' apart.
                            While TempLogCustomQueue.TryDequeue(LocalString)
                                If LogCustomToConsole Then
                                    Console.WriteLine(TempName & " - " & LocalString)
                                Else
                                    traceFile.WriteLine(LocalString)
                                End If

                            End While

                            'close the file
                            If Not LogCustomToConsole AndAlso traceFile IsNot Nothing Then
                                traceFile.Close()
                            End If

                        Catch ex As Exception
                            'Try to close file if error
                            Try
                                If Not LogCustomToConsole AndAlso traceFile IsNot Nothing Then
                                    traceFile.Close()
                                End If
                            Catch ex2 As Exception
                            End Try
                        End Try
                    End If
                Next
            End SyncLock

        Catch ex As Exception

        End Try

        ' Reached even after an exception, since the outer Try swallows everything, so one bad
        ' tick does not stop later ones.
        m_InProcessLogs = False

    End Sub

  ''' <summary>
  ''' Skips a run while the previous one is still deleting files.
  ''' </summary>
  Private Shared Sub ProcessErrorLogDelete(ByVal state As Object)

    If m_InProcessErrorLogDelete = True Then
      Exit Sub
    Else
      m_InProcessErrorLogDelete = True
    End If

    CheckForDeleteErrorLogs()

    m_InProcessErrorLogDelete = False

  End Sub

  ' once per hour, delete log files that are older than the configured number of days
  Private Shared Sub CheckForDeleteErrorLogs()

    Try
      Dim LocalNow As DateTime = Date.Now

      ' The body runs at most once per clock hour: day 5 at 13:59 after a run at 13:00 does
      ' nothing, and 14:00 runs; the day test also catches the same hour on a later day.
      If LocalNow.Day <> m_LastCheckForDeleteErrorLogsDay Or LocalNow.Hour <> m_LastCheckForDeleteErrorLogsHour Then

        m_LastCheckForDeleteErrorLogsDay = LocalNow.Day
        m_LastCheckForDeleteErrorLogsHour = LocalNow.Hour

        ' Needs both the delete switch and a configured path; console output has no files to
        ' delete.
        If DeleteLogErrors And m_LogErrorsPath <> "" Then
          If m_LogErrorsPath.ToLower <> "console" Then

            Dim tempErrorLogPath As String

            If m_LogErrorsPath.StartsWith("\") AndAlso Not m_LogErrorsPath.StartsWith("\\") Then
              tempErrorLogPath = OASSystem.baseDir & m_LogErrorsPath.Remove(0, 1)
            Else
              tempErrorLogPath = m_LogErrorsPath
            End If

            ' Splits "…\Log\OASErrors" into the directory "…\Log" to list and the full prefix used
            ' to pick files.
            Dim tempErrorLogPath_directory As String = tempErrorLogPath
            Dim lastIndex As Integer = tempErrorLogPath_directory.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
            If lastIndex > 0 Then
              tempErrorLogPath_directory = tempErrorLogPath_directory.Remove(lastIndex)
            End If

            Try
              ' The cutoff is the local time now minus the day count, e.g. 7 days; files are
              ' judged by creation time, not last write.
              Dim oldestErrorLogDate As Date = LocalNow.AddDays(-DeleteLogErrorsDays)
              Dim files As String() = System.IO.Directory.GetFiles(tempErrorLogPath_directory, "*")
              If files IsNot Nothing Then
                For Each filePath As String In files
                  ' Only files whose full path starts with the prefix are deleted, so
                  ' "…\Log\OASCommErrors-…" survives a purge of "…\Log\OASErrors".
                  If filePath.StartsWith(tempErrorLogPath) Then
                    If System.IO.File.GetCreationTime(filePath) < oldestErrorLogDate Then
                      Try
                        ' A file that cannot be deleted, such as the current hour's file still in
                        ' use, is skipped and tried again next hour.
                        System.IO.File.Delete(filePath)
                      Catch ex As Exception

                      End Try
                    End If
                  End If
                Next
              End If

            Catch ex As Exception
              ' A failure listing the directory returns here, so the remaining log kinds are not
              ' purged until the next hour.
              Return
            End Try

          End If
        End If

        ' Same purge for the OPC communication logs with DeleteLogOPCErrorsDays; a listing failure
        ' likewise ends this run.
        If DeleteLogOPCErrors And m_LogOPCErrorsPath <> "" And m_LogOPCErrorsPath.ToLower <> "console" Then
          Dim tempOPCErrorLogPath As String

          If m_LogOPCErrorsPath.StartsWith("\") AndAlso Not m_LogOPCErrorsPath.StartsWith("\\") Then
            tempOPCErrorLogPath = OASSystem.baseDir & m_LogOPCErrorsPath.Remove(0, 1)
          Else
            tempOPCErrorLogPath = m_LogOPCErrorsPath
          End If

          Dim tempOPCErrorLogPath_directory As String = tempOPCErrorLogPath
          Dim lastIndex As Integer = tempOPCErrorLogPath_directory.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
          If lastIndex > 0 Then
            tempOPCErrorLogPath_directory = tempOPCErrorLogPath_directory.Remove(lastIndex)
          End If

          Try
            Dim oldestOPCErrorLogDate As Date = LocalNow.AddDays(-DeleteLogOPCErrorsDays)
            Dim files As String() = System.IO.Directory.GetFiles(tempOPCErrorLogPath_directory, "*")
            For Each filePath As String In files
              If filePath.StartsWith(tempOPCErrorLogPath) Then
                If System.IO.File.GetCreationTime(filePath) < oldestOPCErrorLogDate Then
                  Try
                    System.IO.File.Delete(filePath)
                  Catch ex As Exception

                  End Try
                End If
              End If
            Next

          Catch ex As Exception
            Return
          End Try
        End If

        ' Same purge for transaction logs; recipe and custom files share the transaction prefix,
        ' so files older than DeleteLogTransactionsDays are removed here too.
        If DeleteLogTransactions And m_LogTransactionsPath <> "" And m_LogTransactionsPath.ToLower <> "console" Then
          Dim tempTransactionsLogPath As String

          If m_LogTransactionsPath.StartsWith("\") AndAlso Not m_LogTransactionsPath.StartsWith("\\") Then
            tempTransactionsLogPath = OASSystem.baseDir & m_LogTransactionsPath.Remove(0, 1)
          Else
            tempTransactionsLogPath = m_LogTransactionsPath
          End If

          Dim tempTransactionsLogPath_directory As String = tempTransactionsLogPath
          Dim lastIndex As Integer = tempTransactionsLogPath_directory.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
          If lastIndex > 0 Then
            tempTransactionsLogPath_directory = tempTransactionsLogPath_directory.Remove(lastIndex)
          End If

          Try
            Dim oldestTransactionsLogDate As Date = LocalNow.AddDays(-DeleteLogTransactionsDays)
            Dim files As String() = System.IO.Directory.GetFiles(tempTransactionsLogPath_directory, "*")
            For Each filePath As String In files
              If filePath.StartsWith(tempTransactionsLogPath) Then
                If System.IO.File.GetCreationTime(filePath) < oldestTransactionsLogDate Then
                  Try
                    System.IO.File.Delete(filePath)
                  Catch ex As Exception

                  End Try
                End If
              End If
            Next

          Catch ex As Exception
            Return
          End Try
        End If


        ' Same purge for the UDI transaction logs, using DeleteLogUDITransactionsDays.
        If DeleteLogUDITransactions And m_LogUDITransactionsPath <> "" Then
          Dim tempUDITransactionsLogPath As String

          If m_LogUDITransactionsPath.StartsWith("\") AndAlso Not m_LogUDITransactionsPath.StartsWith("\\") Then
            tempUDITransactionsLogPath = OASSystem.baseDir & m_LogUDITransactionsPath.Remove(0, 1)
          Else
            tempUDITransactionsLogPath = m_LogUDITransactionsPath
          End If

          Dim tempUDITransactionsLogPath_directory As String = tempUDITransactionsLogPath
          Dim lastIndex As Integer = tempUDITransactionsLogPath_directory.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
          If lastIndex > 0 Then
            tempUDITransactionsLogPath_directory = tempUDITransactionsLogPath_directory.Remove(lastIndex)
          End If

          Try
            Dim oldestUDITransactionsLogDate As Date = LocalNow.AddDays(-DeleteLogUDITransactionsDays)
            Dim files As String() = System.IO.Directory.GetFiles(tempUDITransactionsLogPath_directory, "*")
            For Each filePath As String In files
              If filePath.StartsWith(tempUDITransactionsLogPath) Then
                If System.IO.File.GetCreationTime(filePath) < oldestUDITransactionsLogDate Then
                  Try
                    System.IO.File.Delete(filePath)
                  Catch ex As Exception

                  End Try
                End If
              End If
            Next

          Catch ex As Exception
            Return
          End Try
        End If

      End If

    Catch ex As Exception
      ' Errors from the purge are written to the error log itself, which is then written on a
      ' later ProcessLogs tick.
      If m_LogErrors Then LogError("ModuleCommon: CheckForDeleteErrorLogs: Main Exception: " & ex.Message)
    End Try

  End Sub

End Class
