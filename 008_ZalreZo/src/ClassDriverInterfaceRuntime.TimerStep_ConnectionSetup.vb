' Prepares one pass of a driver interface's run loop. It stores the settings for this pass in the
' shared DriverRuntimeState: Modbus transaction logging, the framing type, the Enron flag, the
' primary or failover address and port, and the update timestamp. It then merges pending tag
' removals, dynamic additions and ordinary additions into m_TagConfigAll under locks. When
' m_NeedsUpdateTags is set and the interface may run, it pushes the full tag set to the channel
' object that matches m_Driver, creating that channel on first use. The merging has to come before
' the push so that each channel receives the final tag set.
Option Strict Off
Option Explicit On

Imports AutomatedSolutions.Driver.ABLogix_EIP
Imports NormeTra.UaBase
Imports System.Text.Json

Imports System.Text
Imports System.Net.Mail
Imports System.Composition
Imports MongoDB.Bson.Serialization.Serializers
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json.Serialization
Imports AutomatedSolutions
Imports NormeTra.UaClient
Imports EvviRen
Imports BrateRa
Imports MongoDB.Driver
Imports System.Net.Sockets
Imports System.ServiceModel.Channels
Imports M2Mqtt.Messages
Imports SparkplugB

Partial Public Class ClassDriverInterfaceRuntime


    ''' <summary>
    ''' This routine only ever sets LocalIsEnron and LogModbus to True. If the caller reuses a state
    ''' object, True values from an earlier pass carry over into this one.
    ''' </summary>
    Private Sub TimerStep_ConnectionSetup(state As DriverRuntimeState)
        ' Step 1 : Setup the Run Loop
        If FENREVELLogs.m_LogTransactionsModbus = True AndAlso m_Driver = DriverTypes.Modbus Then
            ' Logging is turned on when the filter is blank or matches this interface's name. Each
            ' time it applies, a new StringBuilder replaces the log text for this pass.
            If FENREVELLogs.m_LogTransactionsModbus_DriverInterface = "" Or FENREVELLogs.m_LogTransactionsModbus_DriverInterface = m_Name Then
                state.LogModbusString = New StringBuilder
                state.LogModbus = True
            End If
        End If

        ' Ethernet connections take the framing type from m_ModbusEthernetType and all other
        ' connections take it from m_SerialType. Both are compared against the same SerialTypes
        ' values below.
        If m_Connection = ConnectionTypes.Ethernet Then
            state.LocalSerialType = m_ModbusEthernetType
        Else
            state.LocalSerialType = m_SerialType
        End If

        ' Any of the three Enron variants sets LocalIsEnron. That flag is later passed to the
        ' Modbus and CANBus TagConfigChange calls.
        If state.LocalSerialType = SerialTypes.ENRON_ASCII Or state.LocalSerialType = SerialTypes.ENRON_RTU Or state.LocalSerialType = SerialTypes.ENRON_TCP Then
            state.LocalIsEnron = True
        End If

        ' When failover is active, the failover address and port replace the primary pair as one
        ' unit, so the two values never come from different settings.
        If m_UseFailOverSettings = True Then
            state.LocalIPAddressToUse = m_Failover_IPAddress
            state.LocalPortToUse = m_Failover_TCPPortNumber
        Else
            state.LocalIPAddressToUse = m_IPAddress
            state.LocalPortToUse = m_TCPPortNumber
        End If

        ' Optimization Move Timestamping out of the Loop only do if needed
        If TimeStampIsUTC = True Then
            ' In UTC mode this reuses the CurrentTime already held in state. Otherwise it reads
            ' the local clock once, so later steps of the pass can share one timestamp.
            state.CurrentTimeForUpdates = state.CurrentTime
        Else
            state.CurrentTimeForUpdates = DateTime.Now
        End If

        ' Step 2 : Update any Tag Configuration Changes

        state.StepNumber = 2
        state.StepNumber = 5
        ' The flag is cleared before the work starts. If an exception interrupts the pass, it is
        ' not set again here.
        If m_TagsHaveBeenRemoved Then
            state.StepNumber = 6
            Dim key As String
            Dim TimeNowForUpdates As DateTime
            m_TagsHaveBeenRemoved = False

            If state.LogModbus Then state.LogModbusString.AppendLine("Tags Removed: ")

            Try
                If TimeStampIsUTC = True Then
                    TimeNowForUpdates = DateTime.UtcNow
                Else
                    TimeNowForUpdates = DateTime.Now
                End If
                ' Only keys still present in m_TagConfigAll are acted on. Unknown keys are dropped
                ' by the Clear after the loop. Each removed tag gets a final delegate call, leaves
                ' the config, and is queued once in m_TagsToRemoveFromUDI. It also sets
                ' m_NeedsUpdateTags so the push below runs.
                SyncLock m_TagsRemoved
                    For Each key In m_TagsRemoved.Keys
                        If m_TagConfigAll.ContainsKey(key) = True Then
                            If state.LogModbus Then state.LogModbusString.AppendLine(key)
                            Try
                                ' The delegate gets Nothing with two False flags at the pass time.
                                ' Swallowing its exception lets the loop continue with the other
                                ' removals.
                                DirectCast(m_TagConfigAll(key), ClassDriverInterfaceTagAndDelegate).DelegateForValueUpdate.Invoke(Nothing, TimeNowForUpdates, False, False)
                            Catch 'this is only to throw away any exceptions that may occur
                            End Try
                            m_TagConfigAll.Remove(key)
                            If m_TagsToRemoveFromUDI.ContainsKey(key) = False Then m_TagsToRemoveFromUDI.Add(key, key)
                            m_NeedsUpdateTags = True
                        End If
                    Next
                    m_TagsRemoved.Clear()
                End SyncLock

            Catch ex As Exception
                If state.LogModbus Then
                    state.LogModbusString.Append("*** Removing Tags: ")
                    state.LogModbusString.Append("Exception: ")
                    state.LogModbusString.AppendLine(ex.Message)
                End If
                If m_LogErrors = True Then LogError("ClassDriverInterfaceRuntime: RemoveTags: Main Exception: " & ex.Message)
            End Try
        End If

        'resolve any m_TagsDynamic that need to be added  
        If m_DynamicTagsHaveBeenAdded = True Then
            Dim TimeNowForUpdates As DateTime
            Dim Entry As KeyValuePair(Of String, Object)
            Dim ClassDriverInterfaceTagAndDelegate As ClassDriverInterfaceTagAndDelegate
            If TimeStampIsUTC = True Then
                TimeNowForUpdates = DateTime.UtcNow
            Else
                TimeNowForUpdates = DateTime.Now
            End If
            m_DynamicTagsHaveBeenAdded = False

            SyncLock m_DyncamicTagsAdded

                For Each Entry In m_DyncamicTagsAdded
                    If m_TagConfigAll.ContainsKey(Entry.Key) = True Then
                        m_TagConfigAll(Entry.Key) = Entry.Value
                    Else
                        m_TagConfigAll.Add(Entry.Key, Entry.Value)
                    End If

                    If m_DyncamicTagConfig.ContainsKey(Entry.Key) = True Then
                        m_DyncamicTagConfig(Entry.Key) = Entry.Value
                    Else
                        m_DyncamicTagConfig.Add(Entry.Key, Entry.Value)
                    End If

                    ' Example: with m_EnableToUse False and m_GoodQualityWhenDisabled False, every
                    ' newly added tag gets the Nothing/False delegate call at once. If either
                    ' setting is True, no call is made.
                    If m_EnableToUse = False And m_GoodQualityWhenDisabled = False Then
                        ClassDriverInterfaceTagAndDelegate = DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                        Try
                            ClassDriverInterfaceTagAndDelegate.DelegateForValueUpdate.Invoke(Nothing, TimeNowForUpdates, False, False)
                        Catch ex As Exception
                        End Try
                    End If
                Next
                ' The pending set is emptied inside the lock, so each dynamic entry is merged
                ' exactly once.
                m_DyncamicTagsAdded.Clear()
            End SyncLock
            ' This sets the dynamic-update flag, not m_NeedsUpdateTags. In this routine only the
            ' Database driver acts on the dynamic flag.
            m_NeedsUpdateDynamicTags = True
        End If

        ' Ordinary additions follow the same upsert-and-notify pattern as dynamic ones, but they
        ' always request a full push. They also clear m_AddValuesPostedAsBad and set m_Run.
        If m_TagsHaveBeenAdded Then
            state.StepNumber = 7
            Dim Entry As KeyValuePair(Of String, Object)
            Dim TimeNowForUpdates As DateTime

            If state.LogModbus Then state.LogModbusString.AppendLine("Tags Added: ")

            If TimeStampIsUTC = True Then
                TimeNowForUpdates = DateTime.UtcNow
            Else
                TimeNowForUpdates = DateTime.Now
            End If
            m_TagsHaveBeenAdded = False
            SyncLock m_TagsAdded
                For Each Entry In m_TagsAdded
                    If m_TagConfigAll.ContainsKey(Entry.Key) = True Then
                        m_TagConfigAll(Entry.Key) = Entry.Value
                    Else
                        m_TagConfigAll.Add(Entry.Key, Entry.Value)
                    End If

                    If m_EnableToUse = False And m_GoodQualityWhenDisabled = False Then
                        Dim ClassDriverInterfaceTagAndDelegate As ClassDriverInterfaceTagAndDelegate
                        ClassDriverInterfaceTagAndDelegate = DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                        Try
                            ClassDriverInterfaceTagAndDelegate.DelegateForValueUpdate.Invoke(Nothing, TimeNowForUpdates, False, False)
                        Catch ex As Exception
                        End Try
                    End If
                    ' The tag name is logged after the delegate call, so a tag is logged whether
                    ' or not that call threw.
                    If state.LogModbus Then state.LogModbusString.AppendLine(Entry.Key)
                Next
                m_TagsAdded.Clear()
            End SyncLock
            m_AddValuesPostedAsBad = False
            m_NeedsUpdateTags = True
            m_Run = True
            If m_LogTransactionsDriverInterface = True Then LogTransaction("ClassDriverInterfaceRuntime: UpdateTagConfigs Causes m_NeedsUpdateTags = True")
        End If


        ' For the Database driver, the dynamic tags are snapshotted and cleared under the lock and
        ' then sent as a delta. The final argument here is False, where the full push below passes
        ' True. This runs even while the interface is disabled.
        If m_NeedsUpdateDynamicTags Then
            m_NeedsUpdateDynamicTags = False
            If m_Driver = DriverTypes.Database Then
                'Find the DynamicTags that need to be updated, and update the Database Drivers TagConfig
                Dim TagsAdded As List(Of String) = New List(Of String)
                Dim ClassesAdded As List(Of ClassDriverInterfaceTagAndDelegate) = New List(Of ClassDriverInterfaceTagAndDelegate)
                SyncLock m_DyncamicTagConfig
                    For Each Entry In m_DyncamicTagConfig
                        TagsAdded.Add(Entry.Key)
                        ClassesAdded.Add(DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate))
                    Next
                    m_DyncamicTagConfig.Clear()
                End SyncLock
                ' The driver created here on first use is the same instance that the full Database
                ' push later reuses.
                If m_DatabaseDriver Is Nothing Then m_DatabaseDriver = New ClassDatabaseDriver(m_Name)
                m_DatabaseDriver.TagConfigChange(TagsAdded.ToArray, ClassesAdded.ToArray, m_DBProvider, False)
            End If
        End If

        'Handle Licensing restictions
        If m_Driver = DriverTypes.oBIX Then
            Dim Config As Boolean = oBIXLicenseChanged()
            If Config = True Then m_NeedsUpdateTags = True
        End If


        ' Example: a disabled Modbus interface with m_GoodQualityWhenDisabled True still gets a
        ' push. A disabled ABLogix interface with the same setting does not, and its flag stays
        ' True, so the push happens on the first pass after it is enabled.
        If (m_NeedsUpdateTags = True) And (m_EnableToUse = True Or (m_GoodQualityWhenDisabled = True And m_Driver = DriverTypes.Modbus)) Then
            state.StepNumber = 8
            ' The flag is cleared first. Every branch below sends the whole of m_TagConfigAll, not
            ' only what changed.
            m_NeedsUpdateTags = False
            Dim ClassDriverInterfaceTagAndDelegate As ClassDriverInterfaceTagAndDelegate
            Dim Entry As KeyValuePair(Of String, Object)

            ' A tag that is still configured is taken off the UDI removal queue. A tag removed and
            ' then re-added between pushes is therefore only added again, not removed. Removals
            ' are sent before additions.
            If m_Driver = DriverTypes.UDI Then 'this needs to happpen before the update (there is db in Both)
                Dim UDIProperties As List(Of Object) = New List(Of Object)
                Dim UDIPropertiesTags As List(Of String) = New List(Of String)
                state.StepNumber = 9
                For Each Entry In m_TagConfigAll
                    If m_TagsToRemoveFromUDI.ContainsKey(Entry.Key) = True Then
                        m_TagsToRemoveFromUDI.Remove(Entry.Key)
                    End If


                    ClassDriverInterfaceTagAndDelegate = DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                    ' A length above two guarantees that index 2 exists. Tags with two or fewer
                    ' entries are left out of the add list, but they are still dequeued from the
                    ' removals above.
                    If ClassDriverInterfaceTagAndDelegate.DriverInterfaceData.GetLength(0) > 2 Then
                        UDIPropertiesTags.Add(Entry.Key)
                        Dim UDI_Properties = DirectCast(DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate).DriverInterfaceData(2), BrilaRel.UDI_Property())
                        UDIProperties.Add(UDI_Properties) 'cannot just pass this through can be sevral loops here.
                    End If
                Next
                state.StepNumber = 10
                If m_TagsToRemoveFromUDI.Count > 0 Then
                    ' VB array bounds are upper indexes, so Count - 1 gives exactly Count slots.
                    ' The queue is cleared before the call.
                    Dim keys(m_TagsToRemoveFromUDI.Count - 1) As String
                    m_TagsToRemoveFromUDI.Keys.CopyTo(keys, 0)
                    m_TagsToRemoveFromUDI.Clear()
                    OASUDI.SetUDIHolderValue(m_UDIType, m_UDIMachineName, "RemoveTags", keys, False)
                End If
                state.StepNumber = 11
                If UDIProperties.Count > 0 Then
                    state.StepNumber = 42
                    ' The two slots hold parallel arrays: tag names and their property arrays.
                    ' Position i in each refers to the same tag.
                    Dim AddTags(1) As Object
                    AddTags(0) = UDIPropertiesTags.ToArray
                    AddTags(1) = UDIProperties.ToArray
                    OASUDI.SetUDIHolderValue(m_UDIType, m_UDIMachineName, "AddTags", AddTags, False)
                End If
                state.StepNumber = 12
            End If

            If m_Driver = DriverTypes.Modbus Then
                If m_ModbusDriverInterface Is Nothing Then m_ModbusDriverInterface = New ClassDriverInterfaceModbusRuntime
                ' The last argument is True only when m_ModbusType is Slave.
                m_ModbusDriverInterface.TagConfigChange(m_Name, m_TagConfigAll, state.LocalIsEnron, m_ModbusType = ModbusTypes.Slave)
            End If
            If m_Driver = DriverTypes.CANBus Then
                If m_CANBusDriverInterface Is Nothing Then m_CANBusDriverInterface = New ClassDriverInterfaceCANBusRuntime
                m_CANBusDriverInterface.TagConfigChange(m_Name, m_TagConfigAll, state.LocalIsEnron)
            End If

            ' Only tags whose DataSource passes SourceMatchesDriver reach the channel, in two
            ' parallel lists. A newly built channel also sets
            ' m_OneOfTheConnectionPropertiesHasChanged, and the ABSmart and SNMP branches do the
            ' same.
            If m_Driver = DriverTypes.ABLogix Or m_Driver = DriverTypes.ABClassic Or m_Driver = DriverTypes.Siemens Then
                If m_LogTransactionsDriverInterface = True Then LogTransaction("ClassDriverInterfaceRuntime: TimerRoutine: AutomatedSolutions.TagConfigChange")
                Dim TagNames As List(Of String) = New List(Of String)
                Dim TagClasses As List(Of ClassDriverInterfaceTagAndDelegate) = New List(Of ClassDriverInterfaceTagAndDelegate)
                Dim TimeForUpdate As Date
                If TimeStampIsUTC = True Then
                    TimeForUpdate = DateTime.UtcNow
                Else
                    TimeForUpdate = DateTime.Now
                End If
                SyncLock m_TagConfigAll
                    For Each Entry In m_TagConfigAll
                        Dim TagInfo As ClassDriverInterfaceTagAndDelegate = DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                        ' Example: a tag whose DataSource does not match m_Driver gets the
                        ' delegate call with Nothing and two False flags, but it is not among the
                        ' names sent to the channel.
                        If SourceMatchesDriver(TagInfo.DataSource, m_Driver) = True Then
                            TagNames.Add(Entry.Key)
                            TagClasses.Add(TagInfo)
                        Else
                            'Special Case treate this like a deletion
                            Try
                                TagInfo.DelegateForValueUpdate.Invoke(Nothing, TimeForUpdate, False, False)
                            Catch 'this is only to throw away any exceptions that may occur
                            End Try
                        End If
                    Next
                End SyncLock


                If m_AutomatedSolutionsChannel Is Nothing Then
                    If m_LogTransactionsABandSiemens = True Then LogCustomString("Driver-" & m_Name, "Constructing new driver channel from tags changed")
                    m_AutomatedSolutionsChannel = New ClassAutomatedSolutionsChannel(m_Name, Nothing)
                    m_OneOfTheConnectionPropertiesHasChanged = True
                End If
                m_AutomatedSolutionsChannel.TagConfigChange(TagNames.ToArray, TagClasses.ToArray)
            End If


            ' Same filter, notify and lazy-creation pattern as the branch above, using its own
            ' channel field.
            If m_Driver = DriverTypes.ABSmart Then
                If m_LogTransactionsDriverInterface = True Then LogTransaction("ClassDriverInterfaceRuntime: TimerRoutine: ABSmart.TagConfigChange")
                Dim TagNames As List(Of String) = New List(Of String)
                Dim TagClasses As List(Of ClassDriverInterfaceTagAndDelegate) = New List(Of ClassDriverInterfaceTagAndDelegate)
                Dim TimeForUpdate As Date
                If TimeStampIsUTC = True Then
                    TimeForUpdate = DateTime.UtcNow
                Else
                    TimeForUpdate = DateTime.Now
                End If
                SyncLock m_TagConfigAll
                    For Each Entry In m_TagConfigAll
                        Dim TagInfo As ClassDriverInterfaceTagAndDelegate = DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                        If SourceMatchesDriver(TagInfo.DataSource, m_Driver) = True Then
                            TagNames.Add(Entry.Key)
                            TagClasses.Add(TagInfo)
                        Else
                            'Special Case treate this like a deletion
                            Try
                                TagInfo.DelegateForValueUpdate.Invoke(Nothing, TimeForUpdate, False, False)
                            Catch 'this is only to throw away any exceptions that may occur
                            End Try
                        End If
                    Next
                End SyncLock

                If m_ABSmartChannel Is Nothing Then
                    If m_LogTransactionsABandSiemens = True Then LogCustomString("Driver-" & m_Name, "Constructing new driver channel from tags changed")
                    m_ABSmartChannel = New ClassABSmartChannel(m_Name)
                    m_OneOfTheConnectionPropertiesHasChanged = True
                End If
                m_ABSmartChannel.TagConfigChange(TagNames.ToArray, TagClasses.ToArray)
            End If

            ' Same pattern again for SNMP, but without the transaction log line.
            If m_Driver = DriverTypes.SNMP Then
                Dim TagNames As List(Of String) = New List(Of String)
                Dim TagClasses As List(Of ClassDriverInterfaceTagAndDelegate) = New List(Of ClassDriverInterfaceTagAndDelegate)
                Dim TimeForUpdate As Date
                If TimeStampIsUTC = True Then
                    TimeForUpdate = DateTime.UtcNow
                Else
                    TimeForUpdate = DateTime.Now
                End If
                SyncLock m_TagConfigAll
                    For Each Entry In m_TagConfigAll
                        Dim TagInfo As ClassDriverInterfaceTagAndDelegate = DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                        If SourceMatchesDriver(TagInfo.DataSource, m_Driver) = True Then
                            TagNames.Add(Entry.Key)
                            TagClasses.Add(TagInfo)
                        Else
                            'Special Case treate this like a deletion
                            Try
                                TagInfo.DelegateForValueUpdate.Invoke(Nothing, TimeForUpdate, False, False)
                            Catch 'this is only to throw away any exceptions that may occur
                            End Try
                        End If
                    Next
                End SyncLock
                If m_SNMPChannel Is Nothing Then
                    m_SNMPChannel = New ClassSNMPChannel(m_Name)
                    m_OneOfTheConnectionPropertiesHasChanged = True
                End If
                m_SNMPChannel.TagConfigChange(TagNames.ToArray, TagClasses.ToArray)
            End If

            If m_Driver = DriverTypes.oBIX Then
                ' No arguments are passed, so the oBIX change works only from the class's fields.
                TagConfigChange_oBIX()
            End If

            ' The full Database push sends every tag without the source filter, and passes True
            ' where the dynamic delta passes False.
            If m_Driver = DriverTypes.Database Then
                Dim Tags As List(Of String) = New List(Of String)
                Dim Classes As List(Of ClassDriverInterfaceTagAndDelegate) = New List(Of ClassDriverInterfaceTagAndDelegate)
                SyncLock m_TagConfigAll
                    For Each Entry In m_TagConfigAll
                        Tags.Add(Entry.Key)
                        Classes.Add(DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate))
                    Next
                End SyncLock
                If m_DatabaseDriver Is Nothing Then
                    m_DatabaseDriver = New ClassDatabaseDriver(m_Name)
                End If
                m_DatabaseDriver.TagConfigChange(Tags.ToArray, Classes.ToArray, m_DBProvider, True)
            End If

            If m_Driver = DriverTypes.MTConnect Then
                Dim Tags As List(Of String) = New List(Of String)
                Dim Classes As List(Of ClassDriverInterfaceTagAndDelegate) = New List(Of ClassDriverInterfaceTagAndDelegate)
                SyncLock m_TagConfigAll
                    For Each Entry In m_TagConfigAll
                        Tags.Add(Entry.Key)
                        Classes.Add(DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate))
                    Next
                End SyncLock
                If m_MTConnectDriver Is Nothing Then
                    ' The connection settings reach the MTConnect driver only when it is
                    ' constructed. This routine does not pass later changes to those fields on to
                    ' an existing instance.
                    m_MTConnectDriver = New MTConnectDriver.DriverInterface(m_Name, m_MTConnect_LiveDataUrl, m_MTConnect_AddTagsAutomatically, m_MTConnect_Enable, m_EnableFailover, m_Failover_MTConnect_LiveDataUrl, m_CheckToReturnToOnlineRate, m_Interval, m_Timeout)
                End If
                m_MTConnectDriver.TagConfigChange(Tags.ToArray, Classes.ToArray)
            End If

            ' BACnet sends every configured tag, with no source filter.
            If m_Driver = DriverTypes.BACnet Then
                Dim Tags As List(Of String) = New List(Of String)
                Dim Classes As List(Of ClassDriverInterfaceTagAndDelegate) = New List(Of ClassDriverInterfaceTagAndDelegate)
                SyncLock m_TagConfigAll
                    For Each Entry In m_TagConfigAll
                        Tags.Add(Entry.Key)
                        Classes.Add(DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate))
                    Next
                End SyncLock
                If m_BACnetDriver Is Nothing Then
                    m_BACnetDriver = New BACnetDriver.DriverInterface(m_Name)
                End If
                m_BACnetDriver.TagConfigChange(Tags.ToArray, Classes.ToArray)
            End If

            If m_Driver = DriverTypes.MQTT Then
                Dim tagblocklist As New List(Of Object)

                For Each Entry In m_TagConfigAll
                    Dim tagname As String = Entry.Key
                    Dim cdita As ClassDriverInterfaceTagAndDelegate = CType(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                    Dim driverinterfacedata() As Object = cdita.DriverInterfaceData
                    ' Each tag becomes an 11-element array: name, DriverInterface, DataSource as
                    ' Integer, PollingRate, then DriverInterfaceData items 2, 1 (as Integer) and 4
                    ' through 8. DriverInterfaceData must have at least nine elements, or indexing
                    ' throws. Items 0 and 3 are not sent.
                    Dim tagarray() As Object = {tagname, cdita.DriverInterface, CInt(cdita.DataSource), cdita.PollingRate, driverinterfacedata(2), CInt(driverinterfacedata(1)), driverinterfacedata(4), driverinterfacedata(5), driverinterfacedata(6), driverinterfacedata(7), driverinterfacedata(8)}
                    tagblocklist.Add(tagarray)
                Next

                If m_MQTTChannel Is Nothing Then
                    m_MQTTChannel = New ClassMQTTChannel_45(m_Name, Me)
                End If

                m_MQTTChannel.TagConfigChange(tagblocklist.ToArray)
            End If

            'SPB
            If m_Driver = DriverTypes.SparkplugB Then
                Dim tagblocklist As New List(Of Object)

                For Each Entry In m_TagConfigAll
                    Dim tagname As String = Entry.Key
                    Dim cdita As ClassDriverInterfaceTagAndDelegate = CType(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                    Dim driverinterfacedata() As Object = cdita.DriverInterfaceData
                    ' Same layout as MQTT plus items 9 and 10, giving 13 elements, so at least
                    ' eleven data elements are needed. SparkplugB shares the m_MQTTChannel field
                    ' with MQTT.
                    Dim tagarray() As Object = {tagname, cdita.DriverInterface, CInt(cdita.DataSource), cdita.PollingRate, driverinterfacedata(2), CInt(driverinterfacedata(1)), driverinterfacedata(4), driverinterfacedata(5), driverinterfacedata(6), driverinterfacedata(7), driverinterfacedata(8), driverinterfacedata(9), driverinterfacedata(10)}
                    tagblocklist.Add(tagarray)
                Next

                If m_MQTTChannel Is Nothing Then
                    m_MQTTChannel = New ClassMQTTChannel_45(m_Name, Me)
                End If

                m_MQTTChannel.TagConfigChange(tagblocklist.ToArray)
            End If

            If m_Driver = DriverTypes.Kafka Then
                Dim tagblocklist As New List(Of Object)

                For Each Entry In m_TagConfigAll
                    Dim tagname As String = Entry.Key
                    Dim cdita As ClassDriverInterfaceTagAndDelegate = CType(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                    Dim driverinterfacedata() As Object = cdita.DriverInterfaceData
                    ' Kafka arrays have six elements: name, DriverInterface, DataSource as
                    ' Integer, and data items 1 to 3 unconverted. They are not sent to a channel
                    ' here; they are stored in the shared KafkaTagConfigAll under this interface's
                    ' name.
                    Dim tagarray() As Object = {tagname, cdita.DriverInterface, CInt(cdita.DataSource), driverinterfacedata(1), driverinterfacedata(2), driverinterfacedata(3)}
                    tagblocklist.Add(tagarray)
                Next
                SyncLock KafkaTagConfigAll
                    If KafkaTagConfigAll.ContainsKey(m_Name) Then
                        KafkaTagConfigAll(m_Name) = tagblocklist.ToArray
                    Else
                        KafkaTagConfigAll.Add(m_Name, tagblocklist.ToArray)
                    End If
                End SyncLock
            End If

            If m_Driver = DriverTypes.AWSIoTGateway Then
                Dim tagblocklist As New List(Of Object)

                For Each Entry In m_TagConfigAll
                    Dim tagname As String = Entry.Key
                    Dim cdita As ClassDriverInterfaceTagAndDelegate = CType(Entry.Value, ClassDriverInterfaceTagAndDelegate)
                    Dim driverinterfacedata() As Object = cdita.DriverInterfaceData
                    ' Uses the MQTT 11-element layout, stored in the shared
                    ' AWSIoTGatewayTagConfigAll by name. Assigning under the same name replaces
                    ' the previous tag block.
                    Dim tagarray() As Object = {tagname, cdita.DriverInterface, CInt(cdita.DataSource), cdita.PollingRate, driverinterfacedata(2), CInt(driverinterfacedata(1)), driverinterfacedata(4), driverinterfacedata(5), driverinterfacedata(6), driverinterfacedata(7), driverinterfacedata(8)}
                    tagblocklist.Add(tagarray)
                Next
                SyncLock AWSIoTGatewayTagConfigAll
                    If AWSIoTGatewayTagConfigAll.ContainsKey(m_Name) Then
                        AWSIoTGatewayTagConfigAll(m_Name) = tagblocklist.ToArray
                    Else
                        AWSIoTGatewayTagConfigAll.Add(m_Name, tagblocklist.ToArray)
                    End If
                End SyncLock
            End If

            If m_Driver = DriverTypes.OPCUA Then
                If m_LogTransactionsDriverInterface = True Then LogTransaction("ClassDriverInterfaceRuntime: TimerRoutine: OPCUAMaster.TagConfigChange")
                ' The live dictionary itself is passed, not an array snapshot as in most other
                ' branches.
                OPCUAMaster.TagConfigChange(m_Name, m_TagConfigAll)
            End If

            If m_Driver = DriverTypes.GPIO Then
                Dim TagNames As List(Of String) = New List(Of String)
                Dim TagClasses As List(Of ClassDriverInterfaceTagAndDelegate) = New List(Of ClassDriverInterfaceTagAndDelegate)
                SyncLock m_TagConfigAll
                    For Each Entry In m_TagConfigAll
                        TagNames.Add(Entry.Key)
                        TagClasses.Add(DirectCast(Entry.Value, ClassDriverInterfaceTagAndDelegate))
                    Next
                End SyncLock
                If m_GPIODriver Is Nothing Then
                    m_GPIODriver = New PiInterface
                End If
                ' The GPIO interface is created on first use and then gets the full tag list as
                ' parallel arrays.
                m_GPIODriver.TagConfigChange(TagNames.ToArray, TagClasses.ToArray)
            End If

        End If
        ' This sits outside the push block, so the oBIX connection step runs on every pass,
        ' whether or not tags changed or the interface is enabled.
        If m_Driver = DriverTypes.oBIX Then
            ConnectionStep_oBIX()
        End If


        ' Setting StepNumber to 13 marks that setup for this pass has finished.
        state.StepNumber = 13


    End Sub


End Class
