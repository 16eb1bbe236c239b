' Applies a batch of option changes to the class's shared settings and returns one status string
' per option name, in the same order as the names. The input is a packed array of a client number,
' an array of option names and a parallel array of values. Each name is first offered to the oBIX
' option mapping. Names that map to nothing fall through to a Select Case that assigns, clamps or
' normalises the value into the matching shared field. Instead of restarting anything itself, the
' method raises shared flags such as NeedTCPRestart, NeedRESTWebRestart, NeedsOPCUAServerRestart,
' NeedsMQTTBrokerRestart and NeedsOBIXServerRestart. Failures are isolated per option, so one bad
' value does not stop the others.
Partial Friend Class OASOptions

    ''' <summary>
    ''' Expects element 0 to convert to Integer, element 1 to be a String array and element 2 an
    ''' Object array at least as long as the names. If unpacking fails, or the names array is
    ''' Nothing, the outer Catch returns Nothing rather than a status array.
    ''' </summary>
    Friend Shared Function SetOptions(ByVal SetOptionsArray() As Object) As String()
        ' A missing argument gives Nothing, not an empty array, so callers must check for Nothing
        ' before reading statuses.
        If SetOptionsArray Is Nothing Then Return Nothing
        Try
            ' These are implicit conversions from Object. An element of the wrong runtime type
            ' throws here and ends in the outer Catch, before any option is touched.
            Dim ClientUID As Integer = SetOptionsArray(0)
            Dim OptionsNames() As String = SetOptionsArray(1)
            Dim Values() As Object = SetOptionsArray(2)
            ' The array is sized to the number of names, so an empty names array gives a
            ' zero-length result and the loop body never runs. A name that matches no branch below
            ' leaves its slot as Nothing, not "Success".
            Dim StatusArray(OptionsNames.GetLength(0) - 1) As String

            '*******************************************************************************************
            '*******************************************************************************************
            'Set Options

            'Set user options based on what was entered in Edit Options UI
            Dim i As Integer
            ' These three locals gather restart needs across the whole loop and are never reset to
            ' False. Once one option sets them, every later iteration copies them into the shared
            ' flags again.
            Dim NeedsRESTWebRestart As Boolean = False
            Dim OPCUAServerRestartNeeded As Boolean = False
            Dim MQTTBrokerRestartNeeded As Boolean = False
            ' Values is indexed by the same i as the names. If Values is shorter, reading
            ' Values(i) throws inside the inner Try, and that name gets an exception status
            ' instead of aborting the batch.
            For i = 0 To OptionsNames.GetLength(0) - 1
                Try
                    ' A non-empty collection name means the option belongs to the oBIX settings.
                    ' Such options are handled entirely by SetoBIXServerOption and never reach the
                    ' Select Case.
                    Dim CollectionName As String = oBIXServerOptionName(OptionsNames(i))
                    If CollectionName <> "" Then
                        Dim IsField As Boolean = False
                        ' The full names and values arrays are passed along with the single value.
                        ' IsField is read right after the call, so the code relies on the call to
                        ' set it.
                        Dim Results As String = SetoBIXServerOption(CollectionName, Values(i), OptionsNames, Values, IsField)
                        If IsField Then
                            ' Unlike the REST, OPC UA and MQTT cases, the oBIX restart flag is
                            ' written straight to shared state without a local accumulator.
                            NeedsOBIXServerRestart = True
                        End If
                        ' SetoBIXServerOption reports success with an empty string and failure
                        ' with an error text, which is folded into the status message.
                        If Results = "" Then
                            StatusArray(i) = "Success"
                        Else
                            StatusArray(i) = "Error setting " & OptionsNames(i) & ": " & Results
                        End If
                        ' Skipping the rest of the iteration also skips the flag copy at the
                        ' bottom of the loop. A REST, OPC UA or MQTT need raised earlier is still
                        ' copied on the next option that reaches the Select Case.
                        Continue For
                    End If

                    ' Each branch assigns the value through implicit conversion to the field's
                    ' type. A value that cannot convert throws and ends in the inner Catch with an
                    ' exception status.
                    Select Case OptionsNames(i)
                        Case "WriteFrequencyWhenBad"
                            WriteFrequencyWhenBad = Values(i)
                            StatusArray(i) = "Success"
                        Case "RemoveAlarmsWithCommentContaining"
                            RemoveAlarmsWithCommentContaining = Values(i)
                            StatusArray(i) = "Success"
                        Case "CSVDelimiter"
                            Dim m_CSVDelimiter As String = Values(i)
                            ' An empty value, or Nothing, which VB compares as equal to "", keeps
                            ' the previous delimiter and still reports Success. A longer value is
                            ' cut to its first character, so ";;" stores ";".
                            If m_CSVDelimiter <> "" Then
                                If m_CSVDelimiter.Length > 1 Then m_CSVDelimiter = m_CSVDelimiter.Substring(0, 1)
                                CSVDelimiter = m_CSVDelimiter
                            End If
                            StatusArray(i) = "Success"
                        Case "ArrayDelimiter"
                            Dim m_ArrayDelimiter As String = Values(i)
                            ' The same rule applies as for the CSV delimiter: empty keeps the old
                            ' value, and "||" is stored as "|".
                            If m_ArrayDelimiter <> "" Then
                                If m_ArrayDelimiter.Length > 1 Then m_ArrayDelimiter = m_ArrayDelimiter.Substring(0, 1)
                                ArrayDelimiter = m_ArrayDelimiter
                            End If
                            StatusArray(i) = "Success"
                        Case "WebHMI_WCF_HTTP_MaxRequestSize"
                            WebHMI_WCF_HTTP_MaxRequestSize = Values(i)
                            ' Any size below 256 is replaced with 65535, so 100 becomes 65535
                            ' while 256 is kept as given. The field briefly holds the small value
                            ' between these two lines.
                            If WebHMI_WCF_HTTP_MaxRequestSize < 256 Then WebHMI_WCF_HTTP_MaxRequestSize = 65535
                            StatusArray(i) = "Success"
                        Case "HoldLastGoodValueOnNetworkTags"
                            HoldLastGoodValueOnNetworkTags = Values(i)
                            StatusArray(i) = "Success"
                        Case "WebHMISessionTimeout"
                            WebHMISessionTimeout = Values(i)
                            StatusArray(i) = "Success"
                        Case "RESTAPISessionTimeout"
                            RESTAPISessionTimeout = Values(i)
                            StatusArray(i) = "Success"
                        Case "WebRESTRemoteTagTimeout"
                            WebRESTRemoteTagTimeout = Values(i)
                            StatusArray(i) = "Success"
                        Case "RESTAPINewTagsTimeout"
                            StatusArray(i) = "Success"
                        Case "MaxDriverInterfaceThreads"
                            ' The thread count is clamped to the range 1 to 200. For example, 0
                            ' becomes 1 and 500 becomes 200.
                            Dim v As Integer = Values(i)
                            If v < 1 Then v = 1
                            If v > 200 Then v = 200
                            MaxDriverInterfaceThreads = v
                            StatusArray(i) = "Success"
                        Case "FENREVELFramework45ServiceCommRate"
                            StatusArray(i) = "Success"
                        ' Both names set the same rate. The value is clamped to 10 to 1000, so 5
                        ' becomes 10 and 2000 becomes 1000. The update flag is raised even when
                        ' the rate is unchanged.
                        Case "FENREVELDataServiceCommRate", "OASDataServiceCommRate"
                            Dim updateRate As Integer = Values(i)
                            If updateRate < 10 Then updateRate = 10
                            If updateRate > 1000 Then updateRate = 1000
                            OASDataServiceCommRate = updateRate
                            NeedOASDataServiceCommRateUpdate = True
                            StatusArray(i) = "Success"
                        ' This uses the same two-name acceptance and 10 to 1000 clamp as the data
                        ' service rate, with its own update flag.
                        Case "FENREVELDatabaseServiceCommRate", "OASDatabaseServiceCommRate"
                            Dim updateRate As Integer = Values(i)
                            If updateRate < 10 Then updateRate = 10
                            If updateRate > 1000 Then updateRate = 1000
                            OASDatabaseServiceCommRate = updateRate
                            NeedOASDatabaseServiceCommRateUpdate = True
                            StatusArray(i) = "Success"
                        Case "UTCDateTimeStringAsISO8601"
                            UTCDateTimeStringAsISO8601 = Values(i)
                            StatusArray(i) = "Success"
                        Case "CustomTimestampString"
                            CustomTimestampString = Values(i)
                            StatusArray(i) = "Success"
                        Case "TimestampStringFormat"
                            TimestampStringFormat = Values(i)
                            StatusArray(i) = "Success"
                        Case "CustomDateTimeString"
                            CustomDateTimeString = Values(i)
                            StatusArray(i) = "Success"
                        Case "DateTimeStringFormat"
                            DateTimeStringFormat = Values(i)
                            StatusArray(i) = "Success"
                        Case "SetAlarmDateAndTimeWithTimeDelay"
                            SetAlarmDateAndTimeWithTimeDelay = Values(i)
                            StatusArray(i) = "Success"
                        Case "ResetASCOMMOnChannelError"
                            ResetASCOMMOnChannelError = Values(i)
                            StatusArray(i) = "Success"
                        Case "ResetASCOMMOnDeviceError"
                            ResetASCOMMOnDeviceError = Values(i)
                            StatusArray(i) = "Success"
                        Case "RetryASCOMMTime"
                            ' The retry time is clamped to 10 to 600. For example, 3 becomes 10
                            ' and 900 becomes 600.
                            Dim RetryASCOMMTimeValue As Integer = Values(i)
                            If RetryASCOMMTimeValue < 10 Then RetryASCOMMTimeValue = 10
                            If RetryASCOMMTimeValue > 600 Then RetryASCOMMTimeValue = 600
                            RetryASCOMMTime = RetryASCOMMTimeValue
                            StatusArray(i) = "Success"
                        Case "MaxWebAlarmRecords"
                            MaxWebAlarmRecords = Values(i)
                            StatusArray(i) = "Success"
                        Case "SiemensOptimizedPolling"
                            SiemensOptimizedPolling = Values(i)
                            StatusArray(i) = "Success"
                        Case "UDIFilePath"
                            StatusArray(i) = "Success"
                        Case "TCPPortNumber"
                            ' The old port is kept so that the restart flag and the file write
                            ' happen only on a real change. Re-sending the current port just
                            ' reassigns it.
                            Dim prevTCPPortNumber As Integer = TCPPortNumber
                            TCPPortNumber = Values(i) 'UDI Client Port Number
                            If prevTCPPortNumber <> TCPPortNumber Then
                                NeedTCPRestart = True
                                ' The write runs after the assignment, so the file receives the
                                ' new port number.
                                WriteTCPPortNumberToFile()
                            End If
                            StatusArray(i) = "Success"
                        Case "BackupPortNumber"
                            ' A changed backup port only raises NeedBackupRestart; unlike the
                            ' primary port, nothing is written to a file.
                            Dim PrevBackupPortNumber As Integer = BackupPortNumber
                            BackupPortNumber = Values(i) 'UDI Client Backup Port Number
                            If PrevBackupPortNumber <> BackupPortNumber Then
                                NeedBackupRestart = True
                            End If
                            StatusArray(i) = "Success"
                        Case "ClientTCPPortNumber"
                            ClientTCPPortNumber = Values(i) 'UDI Client Port Number
                            StatusArray(i) = "Success"
                        Case "ClientBackupPortNumber"
                            ClientBackupPortNumber = Values(i) 'UDI Client Backup Port Number
                            StatusArray(i) = "Success"
                        Case "LogUDITransactions"
                            m_LogUDITransactions = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogUDITransactionsPath"
                            ' The path is normalised in steps. A leading "\\" is remembered, each
                            ' "\\" pair is collapsed to "\", the lost UNC backslash is put back,
                            ' and then "//" pairs collapse to "/". For example, \\srv\\logs
                            ' becomes \srv\logs and then \\srv\logs. A Nothing value throws at
                            ' StartsWith and ends in the exception status.
                            m_LogUDITransactionsPath = Values(i)
                            Dim HasUNCPath As Boolean = False
                            If m_LogUDITransactionsPath.StartsWith("\\") Then HasUNCPath = True
                            m_LogUDITransactionsPath = m_LogUDITransactionsPath.Replace("\\", "\")
                            If HasUNCPath Then m_LogUDITransactionsPath = "\" & m_LogUDITransactionsPath
                            m_LogUDITransactionsPath = m_LogUDITransactionsPath.Replace("//", "/")
                            StatusArray(i) = "Success"
                        Case "DeleteLogUDITransactions"
                            DeleteLogUDITransactions = Values(i)
                            StatusArray(i) = "Success"
                        Case "DeleteLogUDITransactionsDays"
                            DeleteLogUDITransactionsDays = Values(i)
                            StatusArray(i) = "Success"

                        Case "LogTransactionsDriverInterface"
                            m_LogTransactionsDriverInterface = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsOPC"
                            m_LogTransactionsOPC = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsOPCUA"
                            m_LogTransactionsOPCUA = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsOPCUABrowse"
                            m_LogTransactionsOPCUABrowse = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsOPCUAE"
                            m_LogTransactionsOPCUAE = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsABandSiemens"
                            m_LogTransactionsABandSiemens = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsDatabase"
                            m_LogTransactionsDatabase = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsCalcs"
                            m_LogTransactionsCalcs = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsCANBus"
                            m_LogTransactionsCANBus = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsDataRoute"
                            m_LogTransactionsDataRoute = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsMQTT"
                            m_LogTransactionsMQTT = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsKafka"
                            m_LogTransactionsKafka = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsSnowflake"
                            m_LogTransactionsSnowflake = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsNorbeTecGateway"
                            m_LogTransactionsNorbeTecGateway = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsoBIX"
                            m_LogTransactionsoBIX = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsAWS"
                            m_LogTransactionsAWS = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsAzureIoT"
                            m_LogTransactionsAzureIoT = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsMTConnect"
                            m_LogTransactionsMTConnect = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsBACnet"
                            m_LogTransactionsBACnet = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsGPIO"
                            m_LogTransactionsGPIO = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsRESTAPI"
                            m_LogTransactionsRESTAPI = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsConfig"
                            m_LogTransactionsConfig = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsDataLog"
                            m_LogTransactionsDataLog = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsDataLog_Group"
                            m_LogTransactionsDataLog_Group = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsAlarmLog"
                            m_LogTransactionsAlarmLog = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsReports"
                            m_LogTransactionsReports = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsAlarmNotification"
                            m_LogTransactionsAlarmNotification = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsAlarming"
                            m_LogTransactionsAlarming = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsTrending"
                            m_LogTransactionsTrending = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsTagConfig"
                            m_LogTransactionsTagConfig = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsOptionsConfig"
                            m_LogTransactionsOptionsConfig = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsSystemStartup"
                            m_LogTransactionsSystemStartup = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsSystemRuntime"
                            m_LogTransactionsSystemRuntime = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsNetworking"
                            m_LogTransactionsNetworking = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsUDP"
                            m_LogTransactionsUDP = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsReadDB"
                            m_LogTransactionsReadDB = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsModbus"
                            m_LogTransactionsModbus = Values(i)
                            StatusArray(i) = "Success"
                        Case "LogTransactionsModbus_DriverInterface"
                            m_LogTransactionsModbus_DriverInterface = Values(i)
                            StatusArray(i) = "Success"
                        Case "RESTWebPortNumber"
                            ' The new value is converted to Double and compared before the
                            ' assignment, so only a different port raises the REST restart need. A
                            ' value that fails to convert throws before the field is changed.
                            If RESTWebPortNumber <> CType(Values(i), Double) Then 'UDI Client Port Number
                                NeedsRESTWebRestart = True
                            End If
                            RESTWebPortNumber = Values(i)
                            StatusArray(i) = "Success"
                        Case "RESTWebConfigSecurePort"
                            ' The secure REST port follows the same compare-then-assign rule,
                            ' sharing the REST restart flag with the plain port.
                            If RESTWebConfigSecurePort <> CType(Values(i), Double) Then
                                NeedsRESTWebRestart = True
                            End If
                            RESTWebConfigSecurePort = Values(i)
                            StatusArray(i) = "Success"
                        Case "SecureBinaryEnabled"
                            SecureBinaryEnabled = Values(i)
                            StatusArray(i) = "Success"
                        Case "SecureBinaryPort"
                            SecureTCPPortNumber = Values(i)
                            StatusArray(i) = "Success"
                        Case "SecureBinaryBackupPort"
                            SecureBackupPortNumber = Values(i)
                            StatusArray(i) = "Success"
                        Case "SecureBinaryRequireMTLS"
                            SecureBinaryMTLS = Values(i)
                            StatusArray(i) = "Success"
                        Case "RequireSecureBinary"
                            RequireSecureBinary = Values(i)
                            StatusArray(i) = "Success"
                        Case "SecureMcpEnabled"
                            SecureMcpEnabled = Values(i)
                            StatusArray(i) = "Success"
                        Case "SecureMcpPort"
                            SecureMcpPort = Values(i)
                            StatusArray(i) = "Success"
                        Case "RequireSecureMCP"
                            RequireSecureMCP = Values(i)
                            StatusArray(i) = "Success"
                        Case "RequireSecureREST"
                            RequireSecureREST = Values(i)
                            StatusArray(i) = "Success"
                        Case "OPCUAServerPortNumber"
                            ' The OPC UA port uses the compare-then-assign pattern, and only a
                            ' change raises the OPC UA restart need.
                            If OPCUAServerPortNumber <> CType(Values(i), Double) Then
                                OPCUAServerRestartNeeded = True
                            End If
                            OPCUAServerPortNumber = Values(i)
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerEnable", "FENREVEL MQTT Broker Enable"
                            ' Two names are accepted for the broker switch. Only a flip of the
                            ' Boolean value raises the MQTT restart need.
                            If OASMQTTBrokerEnable <> CType(Values(i), Boolean) Then
                                MQTTBrokerRestartNeeded = True
                            End If
                            OASMQTTBrokerEnable = Values(i)
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerEnableTags", "FENREVEL MQTT Broker Enable Tags"
                            OASMQTTBrokerEnableTags = Values(i)
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerPortNumber"
                            ' The plain and SSL broker ports each raise the MQTT restart need only
                            ' when their value actually changes.
                            If OASMQTTBrokerPortNumber <> CType(Values(i), Double) Then
                                MQTTBrokerRestartNeeded = True
                            End If
                            OASMQTTBrokerPortNumber = Values(i)
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerSSLPortNumber"
                            If OASMQTTBrokerSSLPortNumber <> CType(Values(i), Double) Then
                                MQTTBrokerRestartNeeded = True
                            End If
                            OASMQTTBrokerSSLPortNumber = Values(i)
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerEnableSSL"
                            If OASMQTTBrokerEnableSSL <> CType(Values(i), Boolean) Then
                                MQTTBrokerRestartNeeded = True
                            End If
                            OASMQTTBrokerEnableSSL = Values(i)
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerRetain"
                            OASMQTTBrokerRetain = Values(i)
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerDisableRetain"
                            OASMQTTBrokerDisableRetain = Values(i)
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerMaxPendingMessages"
                            ' The limit is stored first, then the running broker, if any, is asked
                            ' to apply it. The null-conditional call means that with no server
                            ' object the value is only stored.
                            OASMQTTBrokerMaxPendingMessages = CInt(Values(i))
                            OASMQTT.m_Server?.ApplyPendingLimit()
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerAutoSizePendingMessages"
                            OASMQTTBrokerAutoSizePendingMessages = CType(Values(i), Boolean)
                            ' Changing auto-sizing also triggers an immediate apply on a running
                            ' broker, the same way as the explicit limit does.
                            OASMQTT.m_Server?.ApplyPendingLimit()
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerGroupMaxTagsPerMessage"
                            ' Negative values are stored as 0, so -5 becomes 0 while 10 stays 10.
                            OASMQTTBrokerGroupMaxTagsPerMessage = Math.Max(0, CInt(Values(i)))
                            StatusArray(i) = "Success"
                        Case "RESTWebUseSSL"
                            ' SSL on or off, the Windows certificate name and the certificate file
                            ' all use compare-then-assign against the REST restart flag.
                            If RESTWebUseSSL <> CType(Values(i), Boolean) Then
                                NeedsRESTWebRestart = True
                            End If
                            RESTWebUseSSL = Values(i)
                            StatusArray(i) = "Success"
                        Case "RESTWebCertWin"
                            ' VB string comparison treats Nothing and "" as equal, so switching
                            ' between them does not raise a restart.
                            If RESTWebCertWin <> CType(Values(i), String) Then
                                NeedsRESTWebRestart = True
                            End If
                            RESTWebCertWin = Values(i)
                            StatusArray(i) = "Success"
                        Case "RESTWebCertFile"
                            If RESTWebCertFile <> CType(Values(i), String) Then
                                NeedsRESTWebRestart = True
                            End If
                            RESTWebCertFile = Values(i)
                            StatusArray(i) = "Success"
                        Case "MQTTCertWin"
                            StatusArray(i) = "Success"
                        Case "MQTTCertFile"
                            ' A changed certificate file raises the MQTT broker restart need.
                            If MQTTCertFile <> CType(Values(i), String) Then
                                MQTTBrokerRestartNeeded = True
                            End If
                            MQTTCertFile = Values(i)
                            StatusArray(i) = "Success"
                        Case "OASMQTTBrokerID"
                            ' The comparison uses the raw value before the empty-ID fallback. If
                            ' the stored ID is already "FENREVELBroker" and "" is sent, a restart
                            ' is still flagged although the final ID is unchanged.
                            If OASMQTTBrokerID <> CType(Values(i), String) Then
                                MQTTBrokerRestartNeeded = True
                            End If
                            OASMQTTBrokerID = Values(i)
                            ' An empty broker ID falls back to "FENREVELBroker", so the stored ID
                            ' is never left empty.
                            If OASMQTTBrokerID = "" Then OASMQTTBrokerID = "FENREVELBroker"
                            StatusArray(i) = "Success"
                        Case "MQTTClientUsername"
                            ' The client credentials and key password use compare-then-assign, and
                            ' any change raises the MQTT restart need.
                            If MQTTClientUsername <> CType(Values(i), String) Then
                                MQTTBrokerRestartNeeded = True
                            End If
                            MQTTClientUsername = Values(i)
                            StatusArray(i) = "Success"
                        Case "MQTTClientPassword"
                            If MQTTClientPassword <> CType(Values(i), String) Then
                                MQTTBrokerRestartNeeded = True
                            End If
                            MQTTClientPassword = Values(i)
                            StatusArray(i) = "Success"
                        Case "MQTTPrivateKeyPassword"
                            If MQTTPrivateKeyPassword <> CType(Values(i), String) Then
                                MQTTBrokerRestartNeeded = True
                            End If
                            MQTTPrivateKeyPassword = Values(i)
                            StatusArray(i) = "Success"
                        Case "PCLPortNumber"
                            StatusArray(i) = "Success"
                        Case "TimeStampFromABandSiemens"
                            TimeStampFromABandSiemens = Values(i)
                            StatusArray(i) = "Success"
                    End Select
                    ' Locals are copied into the shared flags after every option that reaches the
                    ' Select Case. The shared flags are only ever set to True here and never
                    ' cleared by this method.
                    If NeedsRESTWebRestart Then NeedRESTWebRestart = True
                    If OPCUAServerRestartNeeded Then NeedsOPCUAServerRestart = True
                    If MQTTBrokerRestartNeeded Then NeedsMQTTBrokerRestart = True
                Catch ex As Exception
                    ' The per-option catch records the option name and exception text, then the
                    ' loop continues with the next name. Settings already applied by earlier
                    ' iterations stay in effect.
                    StatusArray(i) = "Error setting " & OptionsNames(i) & " Exception: " & ex.Message
                End Try
            Next i

            ' Index i of the result describes OptionsNames(i). A slot is Nothing when its name
            ' matched no branch.
            Return StatusArray
        Catch ex As Exception
            ' Only failures outside the per-option Try arrive here, such as unpacking the input.
            ' They are logged when m_LogErrors is on, and the caller gets Nothing.
            If m_LogErrors Then LogError("ModuleCommon: " & "SetOptions: Main Exception: " & ex.Message)
            Return Nothing
        End Try

    End Function

End Class
