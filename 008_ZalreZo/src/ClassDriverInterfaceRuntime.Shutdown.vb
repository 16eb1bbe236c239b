' Holds a driver runtime's configuration checks and its shutdown sequence. ValidateAzureProps,
' GetEnvironmentIssues and the two tag-reference functions each build a list of small string
' arrays and return whatever they gathered if an exception occurs. Shutdown clears m_AllowedToRun,
' runs localShutdown, and only then tells FENREVELDrivers the interface is done. localShutdown
' resets Sparkplug B birth state and sends pending death messages. It then removes event tags,
' stops every channel that exists, queues a {"Remove", name} record for the shared back ends and
' disconnects. Finally it nulls tag values, clears the tag collections, and logs and clears any
' raised error flags before setting IsShutdown.
Imports System.Threading
Imports System.Text

Partial Public Class ClassDriverInterfaceRuntime

       '---------------------------SPARKPLUG B
       '   EDGE NODE

       '==========================================================
       '   New Code 12/15/2022
       '       Started moving properties from DriverIntf
       '       to the runtime class here.
       '----------------------------------------------------------

       ' <=== Was just Friend Variables on DriverIntf Class

       '----------------------------
       '----------------------------

#Region "Code to place constructor loading and module level tags in to."

       '==========================================================

       '       Validate Azure driver properties.
       '       Returns entries of {level, message, propName}: level is
       '       "error" (engine cannot start this driver as configured)
       '       or "warning" (looks suspicious but won't block the engine).
       '       propName is the property key the issue belongs to.
       '----------------------------------------------------------
       Friend Shared Function ValidateAzureProps(getValue As Func(Of String, String)) As List(Of String())
           ' Each entry is {level, message, propName}. The list comes back empty when Driver
           ' cannot be parsed or is not AzureIoT, and any exception ends the checks early,
           ' returning the issues found so far.
           Dim issues As New List(Of String())
           Try
               ' Replace is called on every value read, so getValue must return a non-Nothing
               ' string; a Nothing throws, is swallowed below, and ends validation early.
               Dim read = Function(k As String) getValue(k)
               Dim drv As DriverTypes

               ' Spaces are removed and case is ignored, so "azure iot" becomes "azureiot" and
               ' parses as AzureIoT; an unknown name returns the empty list rather than an error.
               If Not System.Enum.TryParse(read("Driver").Replace(" ", ""), True, drv) Then Return issues
               If drv <> DriverTypes.AzureIoT Then Return issues

               ' "_x_" and spaces are stripped before a case-insensitive compare, so
               ' "Event_x_Hubs" and "event hubs" both select the Event Hubs rules; any other value
               ' uses the IoT Hub rules.
               Dim isEventHubs As Boolean = String.Equals(read("Azure_Type").Replace("_x_", "").Replace(" ", ""), "EventHubs", StringComparison.OrdinalIgnoreCase)

               ' In VB, comparing a Nothing string with "" is true, so a missing connection string
               ' is reported the same as an empty one.
               Dim cs As String = read("AzureIoTConnectionString")
               If cs = "" Then
                   issues.Add({"error", "No Azure IoT connection string is set.", "AzureIoTConnectionString"})
               Else
                   ' Loose structural sanity checks only — not a full parse, just catch typical paste mistakes
                   Dim hasKey As Boolean = (cs.IndexOf("SharedAccessKey=", StringComparison.OrdinalIgnoreCase) >= 0)
                   ' The host marker depends on the type. "HostName=h;SharedAccessKey=k" passes
                   ' for IoT Hub, but with Event Hubs selected it gets a warning because
                   ' "Endpoint=" is absent.
                   Dim hasHost As Boolean = If(isEventHubs, (cs.IndexOf("Endpoint=", StringComparison.OrdinalIgnoreCase) >= 0), (cs.IndexOf("HostName=", StringComparison.OrdinalIgnoreCase) >= 0))
                   If Not hasKey OrElse Not hasHost Then
                       ' This is only a warning, so a string that merely fails these substring
                       ' checks does not stop the driver from starting.
                       issues.Add({"warning", "The Azure IoT connection string doesn't look right — it should contain " & If(isEventHubs, """Endpoint=sb://…""", """HostName=…""") & " and ""SharedAccessKey=…"".", "AzureIoTConnectionString"})
                   End If
               End If

               ' The hub setting is required whichever Azure type is selected.
               If read("AzureIoTHubURL") = "" Then issues.Add({"error", "No Azure IoT Hub is set.", "AzureIoTHubURL"})

               ' Device ID is only required for classic IoT Hub, not Event Hubs namespace
               If Not isEventHubs AndAlso read("AzureIoTDeviceID") = "" Then issues.Add({"error", "No Azure IoT Device ID is set.", "AzureIoTDeviceID"})

           Catch
           End Try
           ' Callers get the list in check order: the connection string first, then the hub, then
           ' the device ID.
           Return issues
       End Function

       '       Environment-level issues, checked on the runtime object.
       Friend Function GetEnvironmentIssues() As List(Of String())
           ' Uses the same {level, message, propName} shape as ValidateAzureProps, but reads this
           ' instance's fields instead of a property lookup.
           Dim issues As New List(Of String())
           Try
               ' A simulated driver touches no hardware, so no environment checks are run.
               If m_Simulate Then Return issues
               ' Serial: configured COM port vs. the ports actually present on this engine
               If m_Driver = DriverTypes.Modbus AndAlso m_Connection = ConnectionTypes.Serial AndAlso Not String.IsNullOrWhiteSpace(m_SerialPortName) Then
                   ' GetPortNames lists the serial ports present on the machine running this
                   ' engine right now.
                   Dim ports As String() = System.IO.Ports.SerialPort.GetPortNames()
                   ' The case-insensitive match makes "com3" in the configuration satisfy a port
                   ' reported as "COM3".
                   If ports IsNot Nothing AndAlso Not ports.Any(Function(p) String.Equals(p, m_SerialPortName, StringComparison.OrdinalIgnoreCase)) Then
                       ' An empty port list is shown as "none" so the message never ends with an
                       ' empty parenthesis.
                       Dim portList As String = If(ports.Length > 0, String.Join(", ", ports), "none")
                       ' Reported as an error because the configured port cannot be opened on this
                       ' machine.
                       issues.Add({"error", "Serial port """ & m_SerialPortName & """ is not present on this engine (available: " & portList & ").", "SerialPortName"})
                   End If
               End If

           Catch
           End Try
           Return issues
       End Function

       ' Active tag references from the runtime object; {tagName, role} for each field currently wired to a tag
       Friend Function GetActiveTagReferences() As List(Of String())
           ' Each entry holds the role text at index 0 and the tag name at index 1, which is the
           ' reverse of GetStatusTagReferences.
           Dim refs As New List(Of String())
           Try
               ' A disabled or simulated driver reports no active references, even if tags are
               ' configured.
               If Not m_EnableToUse Then Return refs
               If m_Simulate Then Return refs
               ' The enable tag counts only when enabling by tag is selected and a non-blank tag
               ' name is set.
               If m_EnableByTag AndAlso Not String.IsNullOrWhiteSpace(m_EnableTag) Then refs.Add({"enable tag", m_EnableTag})
               ' The force-failover tag needs failover enabled, force-by-tag selected and a
               ' non-blank name.
               If m_EnableFailover AndAlso m_ForceFailoverByTag AndAlso Not String.IsNullOrWhiteSpace(m_ForceFailoverTag) Then refs.Add({"force failover tag", m_ForceFailoverTag})
           Catch
           End Try
           ' The result has at most two entries: the enable tag and the force-failover tag.
           Return refs
       End Function

       '       Name-bearing status/command fields regardless of enable state.
       Friend Function GetStatusTagReferences() As List(Of String())
           ' Unlike GetActiveTagReferences, this ignores m_EnableToUse and m_Simulate, and each
           ' entry is {trimmed tag name, role}.
           Dim refs As New List(Of String())
           Try
               ' Each field pairs a wired flag with its tag name; an entry is added only when the
               ' flag is set and the name is not blank, and the name is trimmed first.
               Dim add = Sub(wired As Boolean, tagValue As String, role As String)
                             If wired AndAlso Not String.IsNullOrWhiteSpace(tagValue) Then refs.Add({tagValue.Trim(), role})
                         End Sub

               ' Failover card
               add(m_MonitorFailover, m_FailoverStateTag, "failover state")

               ' Comm Status card
               add(m_Comm_Bad, m_Comm_BadTag, "comm bad")
               ' The status, count and control fields below each go through the same add check, so
               ' a blank tag on a wired field is silently skipped.
               add(m_Comm_Good, m_Comm_GoodTag, "comm good")
               add(m_Comm_Buffering, m_Comm_BufferingTag, "comm buffering")

               ' Comm Count card
               add(m_Comm_BadCount, m_Comm_BadCountTag, "comm bad count")
               ' Each counter field has its own wired flag, so any subset of the count tags can be
               ' reported.
               add(m_Comm_BadReadCount, m_Comm_BadReadCountTag, "comm bad read count")
               add(m_Comm_BadTime, m_Comm_BadTimeTag, "comm bad time")
               add(m_Comm_BadWriteCount, m_Comm_BadWriteCountTag, "comm bad write count")
               add(m_Comm_GoodCount, m_Comm_GoodCountTag, "comm good count")
               add(m_Comm_GoodReadCount, m_Comm_GoodReadCountTag, "comm good read count")
               add(m_Comm_GoodTime, m_Comm_GoodTimeTag, "comm good time")
               add(m_Comm_GoodWriteCount, m_Comm_GoodWriteCountTag, "comm good write count")

               '       Control fields wired regardless of enable state
               add(m_EnableByTag, m_EnableTag, "enable tag")
               ' Uses the same failover condition as GetActiveTagReferences, so both lists agree
               ' on the force-failover tag.
               add(m_EnableFailover AndAlso m_ForceFailoverByTag, m_ForceFailoverTag, "force failover tag")
               ' The count-reset command tag appears only in this list, not in the active
               ' references.
               add(m_Comm_CountReset, m_Comm_CountResetTag, "comm count reset")

           Catch
           End Try
           Return refs
       End Function

       '       Property to return driver enabled status.
       '----------------------------------------------------------
       Friend ReadOnly Property Enabled As Boolean
           Get
               ' The same flag gates GetActiveTagReferences, the value nulling in localShutdown
               ' and CheckDriverDisabledAndQualityOverride.
               Return m_EnableToUse
           End Get

       End Property

#End Region

       '==========================================================
       ' 	START: Moved from class DriverIntf
       '----------------------------------------------------------

       '----------------------------------------------------------
       Friend ReadOnly Property ModbusType As ModbusTypes
           Get
               ' localShutdown reads the Modbus type to decide whether a Modbus driver's tag
               ' values are nulled at shutdown.
               Return m_ModbusType
           End Get
       End Property
       '----------------------------------------------------------
       Friend Sub Shutdown(ShutdownSource As String)
           '--------------------------------
           ' Setup Flag so that driver thread tests false and exits driver.
           '--------------------------------
           m_AllowedToRun = False
           ' The run flag is cleared before cleanup so the driver thread stops its loop while
           ' channels and collections are being torn down.
           localShutdown(ShutdownSource)
           ' Called last, after localShutdown has finished, so the driver interface is reported
           ' done only once its cleanup has run.
           FENREVELDrivers.DriverInterfaceDone(m_Name)
       End Sub

       '----------------------------------------------------------
       Friend Function ModbusStats() As String
           ' Returns a multi-line text block for Modbus drivers and an empty string for every
           ' other driver type.
           Dim stats As StringBuilder
           Dim result As String
           Dim percent As Double
           ' Only a Modbus driver produces statistics; any other type falls through to the empty
           ' result.
           If m_Driver = DriverTypes.Modbus Then
               stats = New StringBuilder
               stats.Append("Driver: ")
               stats.AppendLine(m_Name)
               stats.Append("Connect Tries: ")
               stats.AppendLine(m_ModbusConnectTries.ToString)
               stats.Append("Connect Failures: ")
               stats.AppendLine(m_ModbusConnectFailures.ToString)
               stats.Append("Number of Packet Polls: ")
               stats.AppendLine(m_ModbusPacketPolls.ToString)
               stats.Append("Number of Packet Failures: ")
               stats.AppendLine(m_ModbusPacketFailures.ToString)
               stats.Append("Comm. Efficiency: ")
               ' Both counters must be positive, which keeps the division safe. For example, 200
               ' polls with 10 failures gives (190 / 200) * 100 = 95.
               If m_ModbusConnectTries > 0 AndAlso m_ModbusPacketPolls > 0 Then
                   percent = ((m_ModbusPacketPolls - m_ModbusPacketFailures) / m_ModbusPacketPolls) * 100
                   ' The Double is printed with default formatting, so 2 failures in 3 polls shows
                   ' as 33.3333333333333 with no percent sign.
                   stats.AppendLine(percent.ToString)
               Else
                   stats.AppendLine("N/A")
               End If
               ' Every block ends with an extra empty line after the efficiency line.
               stats.AppendLine("")
               result = stats.ToString
           Else
               result = ""
           End If
           Return result
       End Function

       ''' <summary>
       ''' Zeroes all four counters that ModbusStats reports, so efficiency shows "N/A" until new
       ''' connect tries and packet polls are counted.
       ''' </summary>
       Friend Sub ResetModbusStats()
           m_ModbusConnectTries = 0
           m_ModbusConnectFailures = 0
           m_ModbusPacketPolls = 0
           m_ModbusPacketFailures = 0
       End Sub

       Friend Function PublishTagsFeature() As Boolean
           ' Or does not short-circuit, so all three conditions are evaluated; the result is true
           ' if any one of them holds.
           Return m_Publish_Selected_Tags Or m_SpBMode = ClassFENREVELProperties.SpBModes.Edge_x_Node Or m_Driver = DriverTypes.Snowflake
       End Function

       '----------------------------------------------------------
       ' Returns the value of m_GoodQualityWhenDisabled when driver is disabled. FALSE is returned when the driver is enabled.
       '----------------------------------------------------------
       Friend Function CheckDriverDisabledAndQualityOverride() As Boolean
           ' Evaluates to true only when the driver is disabled and m_GoodQualityWhenDisabled is
           ' set; an enabled driver always yields False.
           Return Not Me.m_EnableToUse And Me.m_GoodQualityWhenDisabled
       End Function

       '----------------------------------------------------------
       ' Perform the shutdown
       '----------------------------------------------------------
       Private Sub localShutdown(ShutdownSource As String)
           ' Becomes the two-element {"Remove", m_Name} record handed to the Kafka, Snowflake, AWS
           ' and OPC UA back ends below. Before the Try, the Sparkplug B birth list is cleared and
           ' death messages are sent, so births go out again on the next start.
           Dim tagDriverDetails() As Object
           Dim timeFromDriver As Date
           Dim vtqout As ClassDriverInterfaceTagAndDelegate
           Dim tagName As String
           Dim ex As Exception

           '2013-09-20 
           '  Clear list of sent node births so it gets reset. 
           '  We want to send node births on startup to start communications with Ignition.
           '  This list gets updated in method SendSPBNodeBirth.  
           '  Intent of this method to is resend node Birth if calculated address cahnges due to tag changes.
           m_SpBNodeBirthsSent.Clear()
           '----------------------------------------------------------

           'Send node deaths if any that have not been sent
           SendSpBDeathMessages(False, True)

           '----------------------------------------------------------
           ' 2017/10/26 This flag is reset every time we have a new configuration and
           ' set when a publish occurs. Make sure it is set false at beginning. Notice it is 
           ' set true at end of DoImport() method as well.
           m_SpBNodeRebirthNeeded = False
           '2017/05/06 Make sure this variable is cleared as well. 
           'SparkplugB Node Births get sent when it is true.
           '  refer to method SendSPBNodeBirth().
           '  It is effectively true if any data has ever changed.
           m_SpBDATASendOK = False
           '----------------------------------------------------------

           m_Run = False		'This needs to be set and cleared when Adding and Removing drivers.
           'This is part of the Ethernet thread startup and shutdown only not tags.

           Try
               ' Event tag names are built as a fixed prefix plus m_Name, so they must match the
               ' names used when the tags were registered.
               If m_OPCSystemsClassDriver_EnableByTagXXXXXXX_Added Then
                   FENREVELEventTags.RemoveEventTag("OPCSystemsClassDriver_EnableByTagXXXXXXX_" & m_Name)
               End If

               ' The stored name is blanked after removal, so a second shutdown does not try to
               ' remove the same event tag again.
               If m_ForceFailoverEventTagName <> "" Then
                   FENREVELEventTags.RemoveEventTag(m_ForceFailoverEventTagName)
                   m_ForceFailoverEventTagName = ""
               End If

               If m_OPCSystemsClassDriver_Comm_CountResetXXX_Added Then
                   FENREVELEventTags.RemoveEventTag("OPCSystemsClassDriver_Comm_CountResetXXX_" & m_Name)
               End If

               If m_OPCSystemsClassDriver_TagForPublishEvent_Added Then
                   FENREVELEventTags.RemoveEventTag("OPCSystemsClassDriver_TagForPublishEvent_" & m_Name)
               End If

               ' ReDim (1) gives the indexes 0 and 1, which hold the action and the driver name.
               ReDim tagDriverDetails(1)
               tagDriverDetails(0) = "Remove"
               tagDriverDetails(1) = m_Name

               '----------------------------------------------------------
               ' Destroy Driver Interface and exit
               '----------------------------------------------------------
               If (Me.m_AutomatedSolutionsChannel IsNot Nothing) Then
                   ' This shutdown reason is logged only when AB and Siemens transaction logging
                   ' is turned on.
                   If FENREVELLogs.m_LogTransactionsABandSiemens Then
                       FENREVELLogs.LogCustomString("Driver-" & m_Name, "Shutting down due to call to localShutdown: " & ShutdownSource)
                   End If
                   ' The channel is shut down and then set to Nothing, so a repeated localShutdown
                   ' skips it; the other channels below follow the same pattern.
                   Me.m_AutomatedSolutionsChannel.Shutdown(False)
                   Me.m_AutomatedSolutionsChannel = Nothing
               End If

               If (Me.m_ABSmartChannel IsNot Nothing) Then
                   If FENREVELLogs.m_LogTransactionsABandSiemens Then
                       FENREVELLogs.LogCustomString("Driver-" & m_Name, "Shutting down AB Smart channel due to call to localShutdown: " & ShutdownSource)
                   End If
                   Me.m_ABSmartChannel.Shutdown()
                   Me.m_ABSmartChannel = Nothing
               End If

               If (Me.m_SNMPChannel IsNot Nothing) Then
                   Me.m_SNMPChannel.Shutdown()
                   Me.m_SNMPChannel = Nothing
               End If

               If (Me.m_DatabaseDriver IsNot Nothing) Then
                   Me.m_DatabaseDriver.Shutdown()
                   Me.m_DatabaseDriver = Nothing
               End If

               ' Only Shutdown is called here; the field keeps its reference.
               If Me.m_AzureIoT_45 IsNot Nothing Then
                   Me.m_AzureIoT_45.Shutdown()
               End If

               If (Me.m_MTConnectDriver IsNot Nothing) Then
                   Me.m_MTConnectDriver.Shutdown(False)
                   Me.m_MTConnectDriver = Nothing
               End If

               If (Me.m_BACnetDriver IsNot Nothing) Then
                   Me.m_BACnetDriver.Shutdown(False)
                   Me.m_BACnetDriver = Nothing
               End If

               ' Each m_Previous flag is cleared before its cleanup runs, so each back end is
               ' cleaned up at most once until the flag is set again.
               If m_PreviousMQTT Then
                   m_PreviousMQTT = False
                   If (Me.m_MQTTChannel IsNot Nothing) Then
                       Me.m_MQTTChannel.Shutdown()
                   End If
               End If

               If m_PreviousKafka Then
                   m_PreviousKafka = False
                   ' The lock guards a dictionary that other threads share. An earlier pending
                   ' record for this driver name is overwritten, so only the latest action per
                   ' driver stays queued.
                   SyncLock KafkaUpdateDriverInterfaceInfo
                       If KafkaUpdateDriverInterfaceInfo.ContainsKey(m_Name) Then
                           KafkaUpdateDriverInterfaceInfo(m_Name) = tagDriverDetails
                       Else
                           KafkaUpdateDriverInterfaceInfo.Add(m_Name, tagDriverDetails)
                       End If
                   End SyncLock
               End If

               If m_PreviousSnowflake Then
                   m_PreviousSnowflake = False
                   ' Queued the same way as the Kafka record: one entry per driver name, replaced
                   ' under the lock.
                   SyncLock SnowflakeUpdateDriverInterfaceInfo
                       If SnowflakeUpdateDriverInterfaceInfo.ContainsKey(m_Name) Then
                           SnowflakeUpdateDriverInterfaceInfo(m_Name) = tagDriverDetails
                       Else
                           SnowflakeUpdateDriverInterfaceInfo.Add(m_Name, tagDriverDetails)
                       End If
                   End SyncLock
               End If

               If m_PreviousAWS Then
                   m_PreviousAWS = False
                   ' Queued the same way as the Kafka record: one entry per driver name, replaced
                   ' under the lock.
                   SyncLock AWSIoTGatewayUpdateDriverInterfaceInfo
                       If AWSIoTGatewayUpdateDriverInterfaceInfo.ContainsKey(m_Name) Then
                           AWSIoTGatewayUpdateDriverInterfaceInfo(m_Name) = tagDriverDetails
                       Else
                           AWSIoTGatewayUpdateDriverInterfaceInfo.Add(m_Name, tagDriverDetails)
                       End If
                   End SyncLock
               End If

               If m_PreviousOPCUA Then
                   m_PreviousOPCUA = False
                   ' The OPC UA master receives the remove record through a direct call instead of
                   ' a queued dictionary entry.
                   OPCUAMaster.UpdateDriverInterfaceInfo(tagDriverDetails)
               End If

               If (Me.m_GPIODriver IsNot Nothing) Then
                   Me.m_GPIODriver.Shutdown(False)
                   Me.m_GPIODriver = Nothing
               End If

               ' The oBIX cleanup gets the same shutdown source text that was passed in to
               ' localShutdown.
               Shutdown_oBIX(ShutdownSource)

               ' Disconnect runs only after every protocol channel above has been shut down.
               Disconnect()

               ' Each flag and its collection are reset together under the collection's own lock,
               ' so a thread that checks the flag never sees it set with an empty list.
               SyncLock m_TagsAdded
                   m_TagsHaveBeenAdded = False
                   m_TagsAdded.Clear()
               End SyncLock
               SyncLock m_TagsRemoved
                   m_TagsHaveBeenRemoved = False
                   '10/06/2014 - Clear Tags removed just in case 
                   ' they are added again to keep collection from growing.
                   m_TagsRemoved.Clear()
               End SyncLock

               ' Clear dynamic tags list
               SyncLock m_DyncamicTagsAdded
                   ' Dynamic tags are reset the same way, so nothing queued before shutdown
                   ' carries over to the next start.
                   m_DynamicTagsHaveBeenAdded = False
                   m_DyncamicTagsAdded.Clear()
               End SyncLock


               '----------------------------------------------------------
               ' Set all tag values that were not set to Nothing to nothing
               ' to indicate to rest of system that server is not updating
               ' any more values for this driver.
               '----------------------------------------------------------
               If (Me.m_Driver <> DriverTypes.Modbus) OrElse (Me.m_ModbusType = ModbusTypes.Master) Then

                   '2021/02/10 Added condition. Wasn't Transferring NOTHING if false above m_GoodQualityWhenDisabled - We want to transfer quality good bad not tested if false.
                   If (Me.m_EnableToUse = True) Or (Me.m_GoodQualityWhenDisabled = False) Then
                       ' Values are nulled only for non-Modbus drivers or Modbus masters, and only
                       ' when the driver is enabled or the good-quality override is off. For
                       ' example, a disabled driver with the override on keeps its last values.
                       ' The timestamp follows TimeStampIsUTC.
                       If TimeStampIsUTC Then
                           timeFromDriver = DateTime.UtcNow
                       Else
                           timeFromDriver = DateTime.Now
                       End If
                       ' This loop must run before m_TagConfigAll is cleared below, because the
                       ' cleared collection holds the delegates being called.
                       For Each vtqout In m_TagConfigAll.Values
                           Try
                               ' An exception from one tag's delegate is swallowed, so the
                               ' remaining tags still receive the Nothing value.
                               vtqout.DelegateForValueUpdate.Invoke(Nothing, timeFromDriver, False, False)
                           Catch ex
                           End Try
                       Next
                   End If

               End If


               '----------------------------------------------------------
               ' Clean up after main loop has been exited. Use tag information from
               ' tags list and remove from SpB Structure and reset Server to null.
               '----------------------------------------------------------
               m_TagConfigAll.Clear()

               '----------------------------------------------------------
               ' Sparkplug B - Log any duplicate metrics found
               '----------------------------------------------------------
               If m_SpBDuplicateMetriceNameList.Count > 0 Then
                   ' Each key in the duplicate-metric name list is logged once, with a count of 1
                   ' and this driver's name in the source text.
                   For Each tagName In m_SpBDuplicateMetriceNameList.Keys
                       FENREVELLogs.LogSystemError(0, False, "Sparkplug B " & m_Name, "Duplicate Metric", CStr(tagName), 1, m_Name & " Shutdown", False, False, "")
                   Next
               End If

               ' Duplicate metric names that differ only in case are logged the same way as the
               ' exact duplicates above.
               If m_SpBDuplicateMetriceCaseList.Count > 0 Then
                   For Each tagName In m_SpBDuplicateMetriceCaseList.Keys
                       FENREVELLogs.LogSystemError(0, False, "Sparkplug B " & m_Name, "Duplicate Metric Case", CStr(tagName), 1, m_Name & " Shutdown", False, False, "")
                   Next
               End If
               ' Duplicate topics are logged the same way; this method does not clear any of these
               ' three lists.
               If m_SpBDuplicateTopicList.Count > 0 Then
                   For Each tagName In m_SpBDuplicateTopicList.Keys
                       FENREVELLogs.LogSystemError(0, False, "Sparkplug B " & m_Name, "Duplicate Topic", CStr(tagName), 1, m_Name & " Shutdown", False, False, "")
                   Next
               End If


               '----------------------------------------------------------
               ' Clear all error and alarms for this driver
               '----------------------------------------------------------
               ' DriverInterface Configuration Errors
               '----------------------------------------------------------
               If (Me.m_SystemError02 = True) Then
                   ' Each block runs only when its flag is set and resets that flag, so a second
                   ' shutdown does not log or post again. The alarm name combines m_Name with the
                   ' error code.
                   m_SystemError02 = False
                   FENREVELLogs.LogSystemError(0, False, "DriverInterface", Me.m_Name, "System - 002", 2, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-Config-002", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If
               If (Me.m_SystemError03 = True) Then
                   m_SystemError03 = False
                   FENREVELLogs.LogSystemError(0, False, "DriverInterface", Me.m_Name, "System - 003", 3, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-Config-003", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If
               If (Me.m_SystemError04 = True) Then
                   m_SystemError04 = False
                   FENREVELLogs.LogSystemError(0, False, "DriverInterface", Me.m_Name, "System - 004", 4, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-Config-004", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If
               If (Me.m_SystemError05 = True) Then
                   m_SystemError05 = False
                   FENREVELLogs.LogSystemError(0, False, "DriverInterface", Me.m_Name, "System - 005", 5, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-Config-005", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If

               '----------------------------------------------------------
               ' Modbus License Errors
               '----------------------------------------------------------
               If (Me.m_SystemErrorModbusLicense01 = True) Then
                   m_SystemErrorModbusLicense01 = False
                   FENREVELLogs.LogSystemError(0, False, "Modbus", Me.m_Name, "License - 001", 1, "Shutdown", False, False, "")
                   ' The license alarm name has no numeric suffix, so a single license alarm name
                   ' exists per driver.
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-License", "OPC", "Communications", 0, "" & "Modbus Driver " & Me.m_Name & "Shutdown", False, 0)
               End If

               '----------------------------------------------------------
               ' Modbus Communications Errors
               '----------------------------------------------------------
               If (Me.m_SystemErrorModbusComm01 = True) Then
                   m_SystemErrorModbusComm01 = False
                   FENREVELLogs.LogSystemError(0, False, "Modbus", Me.m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-001", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If
               If (Me.m_SystemErrorModbusComm02 = True) Then
                   m_SystemErrorModbusComm02 = False
                   FENREVELLogs.LogSystemError(0, False, "Modbus", Me.m_Name, "Communications - 002", 2, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-002", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If
               If (Me.m_SystemErrorModbusComm03 = True) Then
                   m_SystemErrorModbusComm03 = False
                   FENREVELLogs.LogSystemError(0, False, "Modbus", Me.m_Name, "Communications - 003", 3, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-003", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If
               If (Me.m_SystemErrorModbusComm04 = True) Then
                   m_SystemErrorModbusComm04 = False
                   FENREVELLogs.LogSystemError(0, False, "Modbus", Me.m_Name, "Communications - 004", 4, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-004", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If
               If (Me.m_SystemErrorModbusComm05 = True) Then
                   m_SystemErrorModbusComm05 = False
                   FENREVELLogs.LogSystemError(0, False, "Modbus", Me.m_Name, "Communications - 005", 5, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-005", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If
               '2020/12/07 Clear Modbus Slave Enable/disable errors.
               '  Note: Using comm 001 for test since they are linked and will log an event when cleared as if it was comm 001 since not used.
               If (Me.m_SystemErrorModbusComm06 = True) Then
                   m_SystemErrorModbusComm06 = False
                   ' Comm 006 and 007 pass 1 as the number argument rather than their own code, as
                   ' the note above explains.
                   FENREVELLogs.LogSystemError(0, False, "Modbus", Me.m_Name, "Communications - 006", 1, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-006", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If
               If (Me.m_SystemErrorModbusComm07 = True) Then
                   m_SystemErrorModbusComm07 = False
                   FENREVELLogs.LogSystemError(0, False, "Modbus", Me.m_Name, "Communications - 007", 1, "Shutdown", False, False, "")
                   FENREVELAlarms.PostAlarm("Modbus-" & Me.m_Name & "-007", "OPC", "Communications", 0, "" & Me.m_Name & " Shutdown", False, 0)
               End If

               '----------------------------------------------------------
               ' CAN Bus Communications Errors
               '----------------------------------------------------------
               If (Me.m_SystemErrorCANBusComm01 = True) Then
                   m_SystemErrorCANBusComm01 = False
                   ' The CAN bus errors are only logged; no alarm is posted for them.
                   FENREVELLogs.LogSystemError(0, False, "CANBus", Me.m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
               End If
               If (Me.m_SystemErrorCANBusComm03 = True) Then
                   m_SystemErrorCANBusComm03 = False
                   FENREVELLogs.LogSystemError(0, False, "CANBus", Me.m_Name, "Communications - 003", 1, "Shutdown", False, False, "")
               End If

               '----------------------------------------------------------
               ' SPARKPLUG B Errors
               '----------------------------------------------------------
               If (Me.m_SystemErrorInvalidPublish_SpB_Group_ID_Filter = True) Then
                   ' The Sparkplug B filter errors are logged before their flag is cleared, and no
                   ' alarm is posted for them.
                   FENREVELLogs.LogSystemError(0, False, "Sparkplug B", Me.m_Name, "Invalid Group ID", 2, "Shutdown", False, False, "")
                   m_SystemErrorInvalidPublish_SpB_Group_ID_Filter = False
               End If
               If (Me.m_SystemErrorInvalidPublish_SpB_Edge_Node_ID_Filter = True) Then
                   FENREVELLogs.LogSystemError(0, False, "Sparkplug B", Me.m_Name, "Invalid Edge Node ID", 2, "Shutdown", False, False, "")
                   m_SystemErrorInvalidPublish_SpB_Edge_Node_ID_Filter = False
               End If

               '----------------------------------------------------------
               ' UDI Errors
               '----------------------------------------------------------
               OASUDI.ClearUDISystemErrors(Me.m_UDIType & "-" & Me.m_UDIMachineName)
               '----------------------------------------------------------

           Catch ex
               ' An exception skips every remaining step in the Try, so any error flags that were
               ' not reached stay set; it is logged only when m_LogErrors is on.
               If FENREVELLogs.m_LogErrors Then
                   FENREVELLogs.LogError("ClassDriverInterfaceRuntime: Shutdown: " & "Main Exception: " & ex.Message)
               End If
           End Try

           ' This line sits outside the Try, so IsShutdown is set even when cleanup stopped on an
           ' exception.
           IsShutdown = True
       End Sub

       '----------------------------------------------------------
       ' 	DONE: Moved from class DriverIntf
       '==========================================================

   End Class
