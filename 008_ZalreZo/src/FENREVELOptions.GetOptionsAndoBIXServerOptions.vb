' Gathers the engine's option settings into one reply, and holds the helpers that read, reset and
' check the oBIX server settings. GetOptions builds two parallel lists, one of option names and
' one of current values. It adds the local-machine certificate list, then each oBIX server option
' through GetoBIXServerOption, and returns a three-element array, or Nothing on failure. The oBIX
' helpers map between the name and label arrays by shared index, so those two arrays must keep the
' same length and order. oBIXServerPortError checks a port against the ports listed by
' oBIXServerEnginePorts. oBIXServerPendingPort, oBIXServerWhole and oBIXServerSwitch turn incoming
' values into ports, whole numbers and switches.
Imports System.Security.Cryptography.X509Certificates

Partial Friend Class OASOptions

    ''' <summary>
    ''' Returns {1, names(), values()}, where element i of names labels element i of values. It
    ''' returns Nothing when the argument is Nothing or when anything inside the Try throws, so one
    ''' failure drops the whole reply.
    ''' </summary>
    Friend Shared Function GetOptions(ByVal GetOptionsArray() As Object) As Object()

        If GetOptionsArray Is Nothing Then Return Nothing

        Try


            ' The first element is converted to Integer implicitly. An empty array or a
            ' non-numeric first element throws, the Catch below handles it, and the call returns
            ' Nothing.
            Dim NumberOfTrends As Integer = GetOptionsArray(0) 'First array index is number of options lists to retrieve
            ' The two lists grow in lockstep, one Add each per option on the same line, so a
            ' name's position always matches its value's. Adding to only one list would shift
            ' every later pair.
            Dim OptionsNameList As New List(Of String)
            Dim OptionsValueList As New List(Of Object)

            'Add all Options to List 
            OptionsNameList.Add("WriteFrequencyWhenBad") : OptionsValueList.Add(WriteFrequencyWhenBad)
            OptionsNameList.Add("RemoveAlarmsWithCommentContaining") : OptionsValueList.Add(RemoveAlarmsWithCommentContaining)
            OptionsNameList.Add("CSVDelimiter") : OptionsValueList.Add(CSVDelimiter)
            OptionsNameList.Add("ArrayDelimiter") : OptionsValueList.Add(ArrayDelimiter)
            OptionsNameList.Add("WebHMI_WCF_HTTP_MaxRequestSize") : OptionsValueList.Add(WebHMI_WCF_HTTP_MaxRequestSize)
            OptionsNameList.Add("HoldLastGoodValueOnNetworkTags") : OptionsValueList.Add(HoldLastGoodValueOnNetworkTags)
            OptionsNameList.Add("WebHMISessionTimeout") : OptionsValueList.Add(WebHMISessionTimeout)
            OptionsNameList.Add("RESTAPISessionTimeout") : OptionsValueList.Add(RESTAPISessionTimeout)
            OptionsNameList.Add("WebRESTRemoteTagTimeout") : OptionsValueList.Add(WebRESTRemoteTagTimeout)
            OptionsNameList.Add("MaxDriverInterfaceThreads") : OptionsValueList.Add(MaxDriverInterfaceThreads)
            ' These published names start with FENREVEL while the fields they read start with OAS,
            ' so a lookup by name must use the published string.
            OptionsNameList.Add("FENREVELDataServiceCommRate") : OptionsValueList.Add(OASDataServiceCommRate)
            OptionsNameList.Add("FENREVELDatabaseServiceCommRate") : OptionsValueList.Add(OASDatabaseServiceCommRate)
            OptionsNameList.Add("UTCDateTimeStringAsISO8601") : OptionsValueList.Add(UTCDateTimeStringAsISO8601)
            OptionsNameList.Add("CustomTimestampString") : OptionsValueList.Add(CustomTimestampString)
            OptionsNameList.Add("TimestampStringFormat") : OptionsValueList.Add(TimestampStringFormat)
            OptionsNameList.Add("CustomDateTimeString") : OptionsValueList.Add(CustomDateTimeString)
            OptionsNameList.Add("DateTimeStringFormat") : OptionsValueList.Add(DateTimeStringFormat)
            OptionsNameList.Add("SetAlarmDateAndTimeWithTimeDelay") : OptionsValueList.Add(SetAlarmDateAndTimeWithTimeDelay)
            OptionsNameList.Add("ResetASCOMMOnChannelError") : OptionsValueList.Add(ResetASCOMMOnChannelError)
            OptionsNameList.Add("ResetASCOMMOnDeviceError") : OptionsValueList.Add(ResetASCOMMOnDeviceError)
            OptionsNameList.Add("RetryASCOMMTime") : OptionsValueList.Add(RetryASCOMMTime)
            OptionsNameList.Add("MaxWebAlarmRecords") : OptionsValueList.Add(MaxWebAlarmRecords)
            OptionsNameList.Add("SiemensOptimizedPolling") : OptionsValueList.Add(SiemensOptimizedPolling)
            ' These two ports are read from FENREVELNetwork, unlike the client ports just below,
            ' which come from this class.
            OptionsNameList.Add("TCPPortNumber") : OptionsValueList.Add(FENREVELNetwork.TCPPortNumber)
            OptionsNameList.Add("BackupPortNumber") : OptionsValueList.Add(FENREVELNetwork.BackupPortNumber)
            OptionsNameList.Add("ClientTCPPortNumber") : OptionsValueList.Add(ClientTCPPortNumber)
            OptionsNameList.Add("ClientBackupPortNumber") : OptionsValueList.Add(ClientBackupPortNumber)
            ' From here the log switches are read straight from m_ fields, most of them in
            ' FENREVELLogs.
            OptionsNameList.Add("LogUDITransactions") : OptionsValueList.Add(m_LogUDITransactions)
            OptionsNameList.Add("LogUDITransactionsPath") : OptionsValueList.Add(m_LogUDITransactionsPath)
            OptionsNameList.Add("DeleteLogUDITransactions") : OptionsValueList.Add(DeleteLogUDITransactions)
            OptionsNameList.Add("DeleteLogUDITransactionsDays") : OptionsValueList.Add(DeleteLogUDITransactionsDays)
            OptionsNameList.Add("LogTransactionsDriverInterface") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsDriverInterface)
            OptionsNameList.Add("LogTransactionsOPC") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsOPC)
            OptionsNameList.Add("LogTransactionsOPCUA") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsOPCUA)
            OptionsNameList.Add("LogTransactionsOPCUABrowse") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsOPCUABrowse)
            OptionsNameList.Add("LogTransactionsOPCUAE") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsOPCUAE)
            OptionsNameList.Add("LogTransactionsABandSiemens") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsABandSiemens)
            OptionsNameList.Add("LogTransactionsCalcs") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsCalcs)
            OptionsNameList.Add("LogTransactionsCANBus") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsCANBus)
            OptionsNameList.Add("LogTransactionsDatabase") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsDatabase)
            OptionsNameList.Add("LogTransactionsDataRoute") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsDataRoute)
            OptionsNameList.Add("LogTransactionsMQTT") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsMQTT)
            OptionsNameList.Add("LogTransactionsKafka") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsKafka)
            OptionsNameList.Add("LogTransactionsSnowflake") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsSnowflake)
            OptionsNameList.Add("LogTransactionsNorbeTecGateway") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsNorbeTecGateway)
            OptionsNameList.Add("LogTransactionsoBIX") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsoBIX)
            OptionsNameList.Add("LogTransactionsoBIXServer") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsoBIXServer)
            OptionsNameList.Add("LogTransactionsAWS") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsAWS)
            OptionsNameList.Add("LogTransactionsAzureIoT") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsAzureIoT)
            OptionsNameList.Add("LogTransactionsMTConnect") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsMTConnect)
            OptionsNameList.Add("LogTransactionsBACnet") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsBACnet)
            OptionsNameList.Add("LogTransactionsGPIO") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsGPIO)
            OptionsNameList.Add("LogTransactionsRESTAPI") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsRESTAPI)
            OptionsNameList.Add("LogTransactionsConfig") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsConfig)
            OptionsNameList.Add("LogTransactionsDataLog") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsDataLog)
            OptionsNameList.Add("LogTransactionsDataLog_Group") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsDataLog_Group)
            OptionsNameList.Add("LogTransactionsAlarmLog") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsAlarmLog)
            OptionsNameList.Add("LogTransactionsReports") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsReports)
            OptionsNameList.Add("LogTransactionsAlarmNotification") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsAlarmNotification)
            OptionsNameList.Add("LogTransactionsAlarming") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsAlarming)
            OptionsNameList.Add("LogTransactionsTrending") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsTrending)
            OptionsNameList.Add("LogTransactionsTagConfig") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsTagConfig)
            OptionsNameList.Add("LogTransactionsOptionsConfig") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsOptionsConfig)
            OptionsNameList.Add("LogTransactionsSystemStartup") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsSystemStartup)
            OptionsNameList.Add("LogTransactionsSystemRuntime") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsSystemRuntime)
            OptionsNameList.Add("LogTransactionsNetworking") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsNetworking)
            OptionsNameList.Add("LogTransactionsUDP") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsUDP)
            OptionsNameList.Add("LogTransactionsReadDB") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsReadDB)
            OptionsNameList.Add("LogTransactionsModbus") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsModbus)
            OptionsNameList.Add("LogTransactionsModbus_DriverInterface") : OptionsValueList.Add(FENREVELLogs.m_LogTransactionsModbus_DriverInterface)
            OptionsNameList.Add("RESTWebPortNumber") : OptionsValueList.Add(RESTWebPortNumber)
            OptionsNameList.Add("RESTWebConfigSecurePort") : OptionsValueList.Add(RESTWebConfigSecurePort)
            OptionsNameList.Add("SecureBinaryEnabled") : OptionsValueList.Add(FENREVELNetwork.SecureBinaryEnabled)
            ' The published names SecureBinaryPort and SecureBinaryBackupPort map to the
            ' SecureTCPPortNumber and SecureBackupPortNumber fields of FENREVELNetwork.
            OptionsNameList.Add("SecureBinaryPort") : OptionsValueList.Add(FENREVELNetwork.SecureTCPPortNumber)
            OptionsNameList.Add("SecureBinaryBackupPort") : OptionsValueList.Add(FENREVELNetwork.SecureBackupPortNumber)
            OptionsNameList.Add("SecureBinaryRequireMTLS") : OptionsValueList.Add(FENREVELNetwork.SecureBinaryMTLS)
            OptionsNameList.Add("RequireSecureBinary") : OptionsValueList.Add(FENREVELNetwork.RequireSecureBinary)
            OptionsNameList.Add("SecureMcpEnabled") : OptionsValueList.Add(FENREVELNetwork.SecureMcpEnabled)
            OptionsNameList.Add("SecureMcpPort") : OptionsValueList.Add(SecureMcpPort)
            OptionsNameList.Add("RequireSecureMCP") : OptionsValueList.Add(FENREVELNetwork.RequireSecureMCP)
            OptionsNameList.Add("RequireSecureREST") : OptionsValueList.Add(FENREVELNetwork.RequireSecureREST)
            OptionsNameList.Add("RESTWebUseSSL") : OptionsValueList.Add(RESTWebUseSSL)

            Dim paths As New List(Of X509Store)
            ' This constructor opens the personal ("My") store of the local machine. If either
            ' store fails to open, the outer Catch makes GetOptions return Nothing. These stores
            ' are Windows ones, so elsewhere the list stays empty.
            paths.Add(New X509Store(StoreLocation.LocalMachine))
            paths.Add(New X509Store("WebHosting", StoreLocation.LocalMachine))
            Dim ThumbprintList As New List(Of String)()
            For Each Path As X509Store In paths
                ' The two stores built above never fail the Nothing test, since New never yields
                ' Nothing. The WinOS test is what keeps Open from being called on other systems.
                If Path IsNot Nothing AndAlso OASSystem.WinOS Then
                    ' ReadOnly is enough because the certificates are only listed, never added or
                    ' removed.
                    Path.Open(OpenFlags.ReadOnly)
                    For Each Cert In Path.Certificates
                        ' A certificate whose fields can't be read is skipped on its own, so one
                        ' bad entry doesn't empty the list or make GetOptions return Nothing.
                        Try
                            ' Every "CN=" is removed, not only a leading one. Example: subject
                            ' "CN=host", issuer "CN=root" and thumbprint "AB12" give
                            ' "host||root||AB12". Other parts of a subject, such as ", O=...",
                            ' stay in place.
                            Dim ThumbprintString As String = $"{Cert.Subject.Replace("CN=", "")}||{Cert.Issuer.Replace("CN=", "")}||{Cert.Thumbprint}"
                            ThumbprintList.Add(ThumbprintString)
                        Catch ex As Exception
                        End Try
                    Next
                    ' Close runs only if listing finished. An exception in Open or during
                    ' enumeration skips it and goes straight to the outer Catch.
                    Path.Close()
                End If
            Next
            ' Each entry is "subject||issuer||thumbprint", the thumbprint being what RESTWebCertWin holds.
            OptionsNameList.Add("RESTWebCertWinList") : OptionsValueList.Add(ThumbprintList.ToArray)

            OptionsNameList.Add("RESTWebCertWin") : OptionsValueList.Add(RESTWebCertWin)
            OptionsNameList.Add("RESTWebCertFile") : OptionsValueList.Add(RESTWebCertFile)
            OptionsNameList.Add("MCPPortNumber") : OptionsValueList.Add(MCPPortNumber)
            OptionsNameList.Add("MQTTCertFile") : OptionsValueList.Add(MQTTCertFile)
            OptionsNameList.Add("OASMQTTBrokerID") : OptionsValueList.Add(OASMQTTBrokerID)
            OptionsNameList.Add("MQTTClientUsername") : OptionsValueList.Add(MQTTClientUsername)
            OptionsNameList.Add("MQTTClientPassword") : OptionsValueList.Add(MQTTClientPassword)
            OptionsNameList.Add("MQTTPrivateKeyPassword") : OptionsValueList.Add(MQTTPrivateKeyPassword)
            ' This port is a fixed number, not a field, so it can't be changed through the options
            ' and reads the same on every call.
            OptionsNameList.Add("PCLPortNumber") : OptionsValueList.Add(58725)
            OptionsNameList.Add("TimeStampFromABandSiemens") : OptionsValueList.Add(TimeStampFromABandSiemens)
            OptionsNameList.Add("OASMQTTBrokerEnable") : OptionsValueList.Add(OASMQTTBrokerEnable)
            OptionsNameList.Add("OASMQTTBrokerEnableTags") : OptionsValueList.Add(OASMQTTBrokerEnableTags)
            OptionsNameList.Add("OPCUAServerPortNumber") : OptionsValueList.Add(OPCUAServerPortNumber)
            OptionsNameList.Add("OASMQTTBrokerPortNumber") : OptionsValueList.Add(OASMQTTBrokerPortNumber)
            OptionsNameList.Add("OASMQTTBrokerSSLPortNumber") : OptionsValueList.Add(OASMQTTBrokerSSLPortNumber)
            OptionsNameList.Add("OASMQTTBrokerEnableSSL") : OptionsValueList.Add(OASMQTTBrokerEnableSSL)
            OptionsNameList.Add("OASMQTTBrokerRetain") : OptionsValueList.Add(OASMQTTBrokerRetain)
            OptionsNameList.Add("OASMQTTBrokerDisableRetain") : OptionsValueList.Add(OASMQTTBrokerDisableRetain)
            OptionsNameList.Add("OASMQTTBrokerMaxPendingMessages") : OptionsValueList.Add(OASMQTTBrokerMaxPendingMessages)
            OptionsNameList.Add("OASMQTTBrokerAutoSizePendingMessages") : OptionsValueList.Add(OASMQTTBrokerAutoSizePendingMessages)
            OptionsNameList.Add("OASMQTTBrokerGroupMaxTagsPerMessage") : OptionsValueList.Add(OASMQTTBrokerGroupMaxTagsPerMessage)

            ' The loop stops at Length - 2, so the last entry of oBIXServerOptionNames is not
            ' added here, and an array of length 0 or 1 adds nothing. Each name it reaches needs a
            ' case in GetoBIXServerOption. Otherwise that ArgumentException reaches the Catch and
            ' the whole reply becomes Nothing.
            For i As Integer = 0 To oBIXServerOptionNames.Length - 2
                OptionsNameList.Add(oBIXServerOptionNames(i))
                OptionsValueList.Add(GetoBIXServerOption(oBIXServerOptionNames(i)))
            Next

            ' The leading 1 sits before the two arrays. A caller reads names at index 1 and values
            ' at index 2, and both have the same length.
            Return New Object() {1, OptionsNameList.ToArray, OptionsValueList.ToArray}

        Catch ex As Exception

            ' The error is logged only when FENREVELLogs.m_LogErrors is set. Either way the caller
            ' sees only Nothing.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: GetOptions: Main Exception: " & ex.Message)
            Return Nothing

        End Try

    End Function

#Region " oBIX Server "

    ''' <summary>
    ''' Lists the ports that other engine services hold, each with a label used in
    ''' oBIXServerPortError's message. The two fixed numbers come first, then the current settings,
    ''' which are read on each call, so a port changed elsewhere is checked at its new value. A
    ''' check against this list reports the first match in this order.
    ''' </summary>
    Friend Shared Function oBIXServerEnginePorts() As List(Of KeyValuePair(Of String, Integer))

        Dim ports As New List(Of KeyValuePair(Of String, Integer))()
        ' The lambda captures the ports list and only appends one name and port pair, which keeps
        ' each following line short.
        Dim addEnginePort = Sub(name As String, port As Integer)
            ports.Add(New KeyValuePair(Of String, Integer)(name, port))
        End Sub

        addEnginePort("WCF port", 58724)
        addEnginePort("reserved engine port", 58726)
        addEnginePort("TCP port", FENREVELNetwork.TCPPortNumber)
        addEnginePort("Backup port", FENREVELNetwork.BackupPortNumber)
        addEnginePort("Secure Binary port", FENREVELNetwork.SecureTCPPortNumber)
        addEnginePort("Secure Binary Backup port", FENREVELNetwork.SecureBackupPortNumber)
        addEnginePort("REST API and Web port", RESTWebPortNumber)
        addEnginePort("Web Config Secure port", RESTWebConfigSecurePort)
        addEnginePort("OPC UA Server port", OPCUAServerPortNumber)
        addEnginePort("MQTT Broker port", OASMQTTBrokerPortNumber)
        addEnginePort("MQTT Broker SSL port", OASMQTTBrokerSSLPortNumber)
        addEnginePort("MCP port", MCPPortNumber)
        addEnginePort("Secure MCP port", SecureMcpPort)

        Return ports

    End Function

    ''' <summary>
    ''' Turns either an oBIX server option name or its label into the name. It returns "" for
    ''' Nothing, for an empty string, or for text that is neither. Names are searched first, so text
    ''' that is both a name and a label resolves as a name. Example: a label at index 3 of
    ''' oBIXServerOptionLabels returns oBIXServerOptionNames(3). Array.IndexOf compares exactly, so
    ''' a difference in case or spacing gives "".
    ''' </summary>
    Friend Shared Function oBIXServerOptionName(ByVal NameOrLabel As String) As String

        If String.IsNullOrEmpty(NameOrLabel) Then
            Return ""
        End If

        Dim Index As Integer = Array.IndexOf(oBIXServerOptionNames, NameOrLabel)
        Dim LabelIndex As Boolean = Index < 0

        If LabelIndex Then
            Index = Array.IndexOf(oBIXServerOptionLabels, NameOrLabel)
        End If

        If Index < 0 Then
            Return ""
        Else
            Return oBIXServerOptionNames(Index)
        End If

    End Function

    ''' <summary>
    ''' Reads the label at the name's index, treating the two arrays as parallel. A name missing
    ''' from oBIXServerOptionNames gives index -1, and indexing with -1 throws
    ''' IndexOutOfRangeException, so callers must pass a known name.
    ''' </summary>
    Friend Shared Function oBIXServerOptionLabel(ByVal Name As String) As String
        Return oBIXServerOptionLabels(Array.IndexOf(oBIXServerOptionNames, Name))
    End Function

    ''' <summary>
    ''' Returns the current value of one oBIX server option by name. NameOf keeps each case's text
    ''' equal to its field name when a field is renamed. Labels are not accepted here, so turn them
    ''' into names with oBIXServerOptionName first.
    ''' </summary>
    Friend Shared Function GetoBIXServerOption(ByVal Name As String) As Object

        Select Case Name

            Case NameOf(oBIXServerEnable) : Return oBIXServerEnable
            Case NameOf(oBIXServerPortNumber) : Return oBIXServerPortNumber
            Case NameOf(oBIXServerSSLPortNumber) : Return oBIXServerSSLPortNumber
            Case NameOf(oBIXServerCertFile) : Return oBIXServerCertFile
            Case NameOf(oBIXServerCertPassword) : Return oBIXServerCertPassword
            Case NameOf(oBIXServerAllowAnonymous) : Return oBIXServerAllowAnonymous
            Case NameOf(oBIXServerAllowWrites) : Return oBIXServerAllowWrites
            Case NameOf(oBIXServerRootGroup) : Return oBIXServerRootGroup
            Case NameOf(oBIXServerExposeAlarms) : Return oBIXServerExposeAlarms
            Case NameOf(oBIXServerExposeAlarmLogs) : Return oBIXServerExposeAlarmLogs
            Case NameOf(oBIXServerExposeHistories) : Return oBIXServerExposeHistories
            Case NameOf(oBIXServerMaxWatches) : Return oBIXServerMaxWatches
            Case NameOf(oBIXServerMaxWatchItems) : Return oBIXServerMaxWatchItems
            Case NameOf(oBIXServerMaxLease) : Return oBIXServerMaxLease
            Case NameOf(oBIXServerMaxBatchItems) : Return oBIXServerMaxBatchItems
            Case NameOf(oBIXServerMaxBufferDelay) : Return oBIXServerMaxBufferDelay
            ' This value lives in FENREVELLogs under an m_ name, so the option name is written out.
            Case "LogTransactionsoBIXServer" : Return FENREVELLogs.m_LogTransactionsoBIXServer

            ' Any other name throws. GetOptions turns this into a Nothing reply, and
            ' oBIXServerPendingPort passes it on to its caller.
            Case Else : Throw New ArgumentException("Not an oBIX server option: " + Name)

        End Select

    End Function

    ''' <summary>
    ''' Gives one option's value as CSV text. Booleans become "1" or "0", the form oBIXServerSwitch
    ''' reads back, and other values go through FullConvertForExcel on their ToString text. An
    ''' unknown name throws from GetoBIXServerOption.
    ''' </summary>
    Friend Shared Function oBIXServerOptionCSV(ByVal Name As String) As String

        Dim OptionValue As Object = GetoBIXServerOption(Name)

        If TypeOf OptionValue Is Boolean Then
            Return If(CBool(OptionValue), "1", "0")
        Else
            Return FullConvertForExcel(OptionValue.ToString)
        End If

    End Function

    ''' <summary>
    ''' Sets each option that GetoBIXServerOption knows back to its default, including the
    ''' transaction log switch held in FENREVELLogs, and touches no other option. The two default
    ''' ports differ, so the defaults pass the HTTP and HTTPS difference check in
    ''' oBIXServerPortError.
    ''' </summary>
    Friend Shared Sub ResetoBIXServerOptions()

        oBIXServerEnable = False
        oBIXServerPortNumber = 58740
        oBIXServerSSLPortNumber = 58741
        oBIXServerCertFile = ""
        oBIXServerCertPassword = ""
        oBIXServerAllowAnonymous = False
        oBIXServerAllowWrites = False
        oBIXServerRootGroup = ""
        oBIXServerExposeAlarms = True
        oBIXServerExposeAlarmLogs = True
        oBIXServerExposeHistories = True
        oBIXServerMaxWatches = 100
        oBIXServerMaxWatchItems = 5000
        oBIXServerMaxLease = 3600
        oBIXServerMaxBatchItems = 500
        oBIXServerMaxBufferDelay = 10000
        FENREVELLogs.m_LogTransactionsoBIXServer = False

    End Sub

    ''' <summary>
    ''' Returns "" when Port is acceptable, or one message otherwise. The checks run in order: range
    ''' 0 to 65535; then 0, which means the port is off and skips the rest; then a clash with the
    ''' server's other port; then the engine ports in list order. Example: 70000 fails the range
    ''' test, 0 passes even when OtherPort is 0, and 58724 reports the engine's WCF port. The Long
    ''' parameters let out-of-range input be judged before any narrowing.
    ''' </summary>
    Friend Shared Function oBIXServerPortError(ByVal Name As String, ByVal Port As Long, ByVal OtherPort As Long) As String

        Dim Label As String = oBIXServerOptionLabel(Name)

        If Port < 0 OrElse Port > UShort.MaxValue Then
            Return Label + " " + Port.ToString + " is out of range: a port is 0 to " + UShort.MaxValue.ToString + ", and 0 turns it off."
        ElseIf Port = 0 Then
            Return ""
        ElseIf Port = OtherPort Then
            Return Label + " " + Port.ToString + " is the oBIX server's other port. The HTTP and HTTPS ports must differ."
        End If

        ' Only the first clash is reported, so a port matching several engine entries names the
        ' earliest one in oBIXServerEnginePorts.
        For Each p In oBIXServerEnginePorts()
            If p.Value = Port Then
                Return (Label + " " + Port.ToString) + " is already the engine's " + p.Key + "."
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Accepts 1 to Integer.MaxValue and returns "" for those. Example: 0 or 2147483648 gives the
    ''' out-of-range message. Name must be a known option name, because the label lookup throws
    ''' otherwise.
    ''' </summary>
    Friend Shared Function oBIXServerLimitError(ByVal Name As String, ByVal Value As Long) As String
        If Value < 1 OrElse Value > Integer.MaxValue Then
            Return oBIXServerOptionLabel(Name) + " " + Value.ToString + " is out of range: it must be 1 to " + Integer.MaxValue.ToString + "."
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Finds the value the other oBIX port will have once a pending change is applied. Names may be
    ''' names or labels, and they are matched after passing through oBIXServerOptionName. The scan
    ''' runs from the end, so the last entry for a name wins: Names {SSL, SSL} with Values {"100",
    ''' "200"} gives 200. Entries whose value is Nothing or isn't a whole number are passed over.
    ''' With no usable entry, the stored setting is returned.
    ''' </summary>
    Private Shared Function oBIXServerPendingPort(ByVal OtherName As String, ByVal Names() As String, ByVal Values() As Object) As Long

        If Names IsNot Nothing AndAlso Values IsNot Nothing Then
            ' Using the shorter length keeps mismatched arrays from indexing past either end, and
            ' the extra names or values are ignored.
            For k As Integer = Math.Min(Names.Length, Values.Length) - 1 To 0 Step -1
                If oBIXServerOptionName(Names(k)) = OtherName AndAlso Values(k) IsNot Nothing Then
                    Dim p As Long
                    ' The value's text is trimmed first, so " 58741 " parses as 58741.
                    If Long.TryParse(Values(k).ToString.Trim, p) Then
                        Return p
                    End If
                End If
            Next
        End If

        ' Falls back to CLng of the stored value. An unknown OtherName throws from
        ' GetoBIXServerOption.
        Return CLng(GetoBIXServerOption(OtherName))

    End Function

    ''' <summary>
    ''' Turns a pending value into a whole number. Strings are trimmed and parsed with the invariant
    ''' culture, so " 58740 " works while "5.5" or "58,740" throws FormatException. Other values go
    ''' through CLng, which rounds halves to even, so 2.5 gives 2 and 3.5 gives 4. Nothing throws
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function oBIXServerWhole(ByVal Value As Object) As Long
        If Value Is Nothing Then
            Throw New ArgumentException("no value")
        ElseIf TypeOf Value Is String Then
            Return Long.Parse(CStr(Value).Trim, System.Globalization.CultureInfo.InvariantCulture)
        Else
            Return CLng(Value)
        End If
    End Function

    ''' <summary>
    ''' Turns a pending value into a switch. The strings "1" and "0" are checked first, matching
    ''' oBIXServerOptionCSV's output. Other text goes to Boolean.Parse, which takes "True" or
    ''' "false" in any case and throws FormatException for anything else, such as "yes". Non-strings
    ''' go through CBool, where any nonzero number is True. Nothing throws ArgumentException.
    ''' </summary>
    Private Shared Function oBIXServerSwitch(ByVal Value As Object) As Boolean
        If Value Is Nothing Then
            Throw New ArgumentException("no value")
        ElseIf TypeOf Value Is String Then
            Dim Text As String = CStr(Value).Trim
            If Text = "1" Then
                Return True
            ElseIf Text = "0" Then
                Return False
            Else
                Return Boolean.Parse(Text)
            End If
        Else
            Return CBool(Value)
        End If
    End Function

#End Region

End Class
