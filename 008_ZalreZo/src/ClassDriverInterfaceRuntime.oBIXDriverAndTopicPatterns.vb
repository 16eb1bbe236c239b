' Runs the oBIX driver side of the interface runtime and builds publish topics from topic patterns
' for MQTT and Kafka. Property sets and tag configuration changes fill fields that are read back
' into fresh settings and mapping objects. ConnectionStep_oBIX creates or stops the client session
' under m_oBIX_ClientLock, and ChannelStep_oBIX pushes tags, settings and alarm mapping to that
' session on each pass while tracking its online state for read quality. Writes complete through
' callbacks that update counters, the write log, OPC UA callbacks and quality. The alarm tracker
' and queue are created lazily under the same lock and are cleared, finished or closed on setting
' changes and shutdown.
Imports System.Text
Imports ZalreZo.oBIXDriver
Imports NormeTra.UaServer

Partial Public Class ClassDriverInterfaceRuntime


#Region "oBIX Driver"


#Region "Update Methods"
  ''' <summary>
  ''' Settings above the 'No Diff' mark go through ApplyConnProp or oBIXAlarmSettingsSet. Those
  ''' below are copied straight into fields and reach a running session only through the settings
  ''' that ChannelStep_oBIX applies on each pass.
  ''' </summary>
  Private Sub ApplyPropertySet_oBIX(ByVal ps As DriverPropertySet)
    ApplyConnProp(m_oBIX_LobbyUrl, ps.oBIX_LobbyUrl)
    ApplyConnProp(m_Failover_oBIX_LobbyUrl, ps.Failover_oBIX_LobbyUrl)
    ' Each enum setting is passed to oBIXEnumValue together with the field's current value.
    ApplyConnProp(m_oBIX_Version, ClassDriverInterface.oBIXEnumValue(ps.oBIX_Version, m_oBIX_Version))
    ApplyConnProp(m_oBIX_Binding, ClassDriverInterface.oBIXEnumValue(ps.oBIX_Binding, m_oBIX_Binding))
    ApplyConnProp(m_oBIX_Encoding, ClassDriverInterface.oBIXEnumValue(ps.oBIX_Encoding, m_oBIX_Encoding))
    ApplyConnProp(m_oBIX_ReadMode, ClassDriverInterface.oBIXEnumValue(ps.oBIX_ReadMode, m_oBIX_ReadMode))
    'Diff
    If oBIXAlarmSettingsSet(ps.oBIX_ImportAlarms, ClassDriverInterface.oBIXEnumValue(ps.oBIX_AlarmType, m_oBIX_AlarmType)) Then
      m_OneOfTheConnectionPropertiesHasChanged = True
    End If
    ApplyConnProp(m_oBIX_AlarmSubjectHref, ps.oBIX_AlarmSubjectHref)
    ApplyConnProp(m_ServerCertificateFilePath, ps.ServerCertificateFilePath)
    'No Diff
    m_oBIX_WatchLease = ps.oBIX_WatchLease
    m_oBIX_MaxItemsPerRequest = ps.oBIX_MaxItemsPerRequest
    m_oBIX_AlarmGroupSource = ClassDriverInterface.oBIXEnumValue(ps.oBIX_AlarmGroupSource, m_oBIX_AlarmGroupSource)
    ' Null texts become "" so the alarm mapping built from these fields never carries Nothing for
    ' these three names.
    m_oBIX_AlarmGroup = If(ps.oBIX_AlarmGroup, "")
    m_oBIX_AlarmGroupChild = If(ps.oBIX_AlarmGroupChild, "")
    m_oBIX_AlarmPriorityChild = If(ps.oBIX_AlarmPriorityChild, "")
    m_oBIX_AlarmDefaultPriority = ps.oBIX_AlarmDefaultPriority
    m_oBIX_AlarmAckRemote = ps.oBIX_AlarmAckRemote
  End Sub
#End Region
#Region "oBIX update by tag config settings"
  ''' <summary>
  ''' The gate is made once per runtime. The license value is stored in m_oBIX_RoutedLicensed so
  ''' that oBIXLicenseChanged and ConnectionStep_oBIX work from the value the tags were routed with.
  ''' </summary>
  Private Sub TagConfigChange_oBIX()
    If m_oBIX_LicenseGate Is Nothing Then
      m_oBIX_LicenseGate = New ObixLicenseGate(m_Name)
    End If
    m_oBIX_RoutedLicensed = FENREVELLicense.oBIX_License
    Dim mayConnect = m_oBIX_LicenseGate.MayConnect(m_oBIX_RoutedLicensed)
    Dim list As New List(Of ClassDriverInterfaceTagAndDelegate)
    ' The tag entries are copied under the lock so that routing runs without holding
    ' m_TagConfigAll.
    SyncLock m_TagConfigAll
      For Each Item As KeyValuePair(Of String, Object) In m_TagConfigAll
        list.Add(CType(Item.Value, ClassDriverInterfaceTagAndDelegate))
      Next
    End SyncLock
    ' Setting m_oBIX_TagsChanged makes the next ChannelStep_oBIX hand the new routed tags to the
    ' session.
    m_oBIX_Tags = ObixTagRouting.Route(list, mayConnect, If(ModuleCommon.TimeStampIsUTC, DateTime.UtcNow, DateTime.Now))
    m_oBIX_TagsChanged = True
  End Sub
#End Region
#Region "Update Methods From DriverInterfaceRuntime"
  ''' <summary>
  ''' Returns True when routing has never run (no gate yet) or when the current license differs from
  ''' the one the tags were routed with.
  ''' </summary>
  Private Function oBIXLicenseChanged() As Boolean
    If m_oBIX_LicenseGate Is Nothing Then
      Return True
    End If
    Return FENREVELLicense.oBIX_License <> m_oBIX_RoutedLicensed
  End Function
#End Region
#Region "Connection Settings"
  ''' <summary>
  ''' A new snapshot is built on every call and applied each pass. AlarmTracker comes from
  ''' oBIXAlarmTracker, so this call may create the tracker, and it gives Nothing while import is
  ''' off.
  ''' </summary>
  Friend Function oBIXClientSettings() As ObixClientSettings
    Return New ObixClientSettings With {
      .InterfaceName = m_Name,
      .LobbyUrl = m_oBIX_LobbyUrl,
      .UserName = m_UserName,
      .Password = m_Password,
      .FailoverEnabled = m_EnableFailover,
      .FailoverLobbyUrl = m_Failover_oBIX_LobbyUrl,
      .FailoverUserName = m_Failover_UserName,
      .FailoverPassword = m_Failover_Password,
      .ConnectionTimeoutMs = m_ConnectionTimeout,
      .ServerCertificateFilePath = m_ServerCertificateFilePath,
      .AllowInvalidCertificate = m_AllowInvalidCertificate,
      .Version = m_oBIX_Version,
      .Encoding = m_oBIX_Encoding,
      .Binding = m_oBIX_Binding,
      .ReadMode = m_oBIX_ReadMode,
      .ImportAlarms = m_oBIX_ImportAlarms,
      .AlarmSubjectHref = m_oBIX_AlarmSubjectHref,
      .AlarmType = m_oBIX_AlarmType,
      .AlarmTracker = oBIXAlarmTracker(),
      .TimeoutMs = m_Timeout,
      .NumberOfRetries = m_NumberOfRetries,
      .ReturnToOnlineSeconds = m_CheckToReturnToOnlineRate,
      .LeaseSeconds = m_oBIX_WatchLease,
      .MaxItemsPerRequest = m_oBIX_MaxItemsPerRequest,
      .ReadAfterWrite = m_ReadAfterWrite,
      .SingleWrite = m_SingleWrite,
      .WriteLatestValueOnly = m_WriteLatestValueOnly
    }
  End Function
#End Region
#Region "Alarms Settings"
  ''' <summary>
  ''' Rebuilt from the current fields on each call, and ChannelStep_oBIX reassigns it to a live
  ''' tracker on every pass. IsObixInterface lets the mapping test other interface names.
  ''' </summary>
  Friend Function oBIXAlarmMapping() As ObixAlarmMapping
    Return New ObixAlarmMapping With {
      .InterfaceName = m_Name,
      .AlarmType = m_oBIX_AlarmType,
      .GroupSource = m_oBIX_AlarmGroupSource,
      .Group = m_oBIX_AlarmGroup,
      .GroupChild = m_oBIX_AlarmGroupChild,
      .PriorityChild = m_oBIX_AlarmPriorityChild,
      .DefaultPriority = m_oBIX_AlarmDefaultPriority,
      .NodeName = Environment.MachineName,
      .IsObixInterface = AddressOf IsObixInterface_oBIX
    }
  End Function

  ''' <summary>
  ''' Looks the name up among all driver runtimes. It is True only when the runtime exists and its
  ''' driver is oBIX.
  ''' </summary>
  Private Shared Function IsObixInterface_oBIX(ByVal name As String) As Boolean
    Dim interfaceRuntime = FENREVELDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(name)
    Return interfaceRuntime IsNot Nothing AndAlso interfaceRuntime.m_Driver = DriverTypes.oBIX
  End Function
#End Region
#Region "AlarmTracker"
  ''' <summary>
  ''' Returns Nothing while import is off, even if a tracker is still held. The nested call to
  ''' oBIXAlarmQueue takes the same lock again on the same thread, which SyncLock allows. The
  ''' tracker posts to the engine and reports posted acks through the queue's PostedAcked.
  ''' </summary>
  Friend Function oBIXAlarmTracker() As ObixAlarmTracker
    SyncLock m_oBIX_ClientLock
      If Not m_oBIX_ImportAlarms Then Return Nothing
      If m_oBIX_AlarmTracker Is Nothing Then
        Dim queue = oBIXAlarmQueue()
        Dim publise As New ObixAlarmPosting(AddressOf ObixAlarmPosting.ToEngine, AddressOf queue.PostedAcked, Function() ModuleCommon.TimeStampIsUTC)
        m_oBIX_AlarmTracker = New ObixAlarmTracker(publise, oBIXAlarmMapping(), ObixSessionLog.Engine, m_oBIX_Counters, m_oBIX_WriteLog)
      End If
      Return m_oBIX_AlarmTracker
    End SyncLock
  End Function

  ''' <summary>
  ''' Created once and kept for the runtime's life. It uses m_oBIX_AlarmQueueEngine when one is set
  ''' and a new engine otherwise. Acks from the queue come back through oBIXAckedInFenrevel.
  ''' </summary>
  Private Function oBIXAlarmQueue() As ObixAlarmQueue
    SyncLock m_oBIX_ClientLock
      If m_oBIX_AlarmQueue Is Nothing Then
        m_oBIX_AlarmQueue = New ObixAlarmQueue(If(m_oBIX_AlarmQueueEngine, New ObixAlarmQueueEngine()), AddressOf oBIXAckedInFenrevel, ObixSessionLog.Engine)
      End If
      Return m_oBIX_AlarmQueue
    End SyncLock
  End Function
#End Region
#Region "Current Credentials"
  Friend Function oBIXSavedCredentials() As ObixSavedCredentials
    Return New ObixSavedCredentials With {
      .LobbyUrl = m_oBIX_LobbyUrl,
      .Password = m_Password,
      .FailoverLobbyUrl = m_Failover_oBIX_LobbyUrl,
      .FailoverPassword = m_Failover_Password
    }
  End Function
#End Region
#Region "Client Execute Browse"
  ''' <summary>
  ''' The result may be Nothing when the interface is disabled, unlicensed or shut down.
  ''' </summary>
  Friend Function oBIXBrowseClient() As ObixClientSession
    SyncLock m_oBIX_ClientLock
      Return m_oBIX_Client
    End SyncLock
  End Function
#End Region
#Region "Set Alarm Setting"
  ''' <summary>
  ''' timeChange drops the tracker and restart reports a connection change. Import on to off, same
  ''' type: both are True. Off to on: only restart. Type changed: both. Nothing changed: neither.
  ''' </summary>
  Private Function oBIXAlarmSettingsSet(ByVal importAlarms As Boolean, ByVal alarmType As ClassFENREVELProperties.AEAlarmTypes) As Boolean
    SyncLock m_oBIX_ClientLock
      Dim timeChange = (m_oBIX_ImportAlarms AndAlso Not importAlarms) OrElse alarmType <> m_oBIX_AlarmType
      Dim restart = (importAlarms <> m_oBIX_ImportAlarms) OrElse alarmType <> m_oBIX_AlarmType
      m_oBIX_ImportAlarms = importAlarms
      m_oBIX_AlarmType = alarmType
      If timeChange Then oBIXClearAlarms()
      Return restart
    End SyncLock
  End Function

  ''' <summary>
  ''' The field is cleared before Close so that oBIXAlarmTracker builds a new tracker on its next
  ''' call. Both callers already hold m_oBIX_ClientLock.
  ''' </summary>
  Private Sub oBIXClearAlarms()
    Dim tracker = m_oBIX_AlarmTracker
    m_oBIX_AlarmTracker = Nothing
    If tracker IsNot Nothing Then tracker.Close(If(ModuleCommon.TimeStampIsUTC, DateTimeOffset.UtcNow, DateTimeOffset.Now))
  End Sub
#End Region
#Region "Client Connection IO"
  ''' <summary>
  ''' Does nothing after shutdown. The session runs only while use is enabled and the tags were
  ''' routed with a license.
  ''' </summary>
  Friend Sub ConnectionStep_oBIX()
    SyncLock m_oBIX_ClientLock
      If m_oBIX_ShutDown Then Return
      Dim enabled = m_EnableToUse AndAlso m_oBIX_RoutedLicensed
      If enabled Then
        If m_oBIX_Client Is Nothing Then
          Dim factory As Func(Of ObixSessionSettings, ObixHttpSession) = m_oBIX_SessionFactory
          ' Without an injected factory, sessions use ObixHttpSession.
          If factory Is Nothing Then factory = Function(s As ObixSessionSettings) New ObixHttpSession(s)
          m_oBIX_Client = New ObixClientSession(oBIXClientSettings(), factory, ObixSessionLog.Engine,
            Function() Environment.TickCount64,
            Function() If(ModuleCommon.TimeStampIsUTC, DateTime.UtcNow, DateTime.Now),
            m_oBIX_Counters, m_oBIX_WriteLog, m_oBIX_WsFactory)
          ' m_oBIX_HadClient lets shutdown retire the counters. TagsChanged makes the next channel
          ' step send tags, and clearing m_oBIX_Comm forces the first online reading to update
          ' quality.
          m_oBIX_HadClient = True
          m_oBIX_Client.Start()
          m_oBIX_TagsChanged = True
          m_oBIX_Comm = Nothing
        End If
      ElseIf m_oBIX_Client IsNot Nothing Then
        ' If read quality was last reported good and use is still enabled (so the license turned
        ' off), it is set bad before the state is reset.
        m_oBIX_Client.StopAsync()
        m_oBIX_Client = Nothing
        If m_EnableToUse AndAlso m_oBIX_Comm.GetValueOrDefault() Then UpdateReadQuality(False)
        m_oBIX_Comm = Nothing
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' The alarm queue steps even without a session, as long as shutdown has not happened. The second
  ''' argument tells it whether a tracker exists.
  ''' </summary>
  Friend Sub ChannelStep_oBIX()
    If Not m_oBIX_ShutDown Then
      oBIXAlarmQueue().Step(m_Name, m_oBIX_AlarmTracker IsNot Nothing)
    End If
    ' The session is read once into a local so that ConnectionStep_oBIX can clear the field
    ' meanwhile without a null access here.
    Dim session = m_oBIX_Client
    If session Is Nothing Then Return
    If m_oBIX_TagsChanged Then
      ' The flag is cleared before SetTags, so a routing that lands during the call is sent on the
      ' next pass.
      m_oBIX_TagsChanged = False
      session.SetTags(m_oBIX_Tags)
    End If
    session.Apply(oBIXClientSettings())
    SyncLock m_oBIX_ClientLock
      If m_oBIX_AlarmTracker IsNot Nothing Then m_oBIX_AlarmTracker.Mapping = oBIXAlarmMapping()
    End SyncLock
    ' Read quality is left alone until the first connection attempt ends. After that it changes
    ' only on a transition: Comm Nothing and Online False calls UpdateReadQuality(False), and a
    ' second False does nothing.
    If Not session.FirstTryDone Then Return
    Dim comm = session.Online
    If Not m_oBIX_Comm.HasValue OrElse m_oBIX_Comm.Value <> comm Then
      m_oBIX_Comm = comm
      UpdateReadQuality(comm)
    End If
  End Sub
#End Region
#Region "Device IO"
  Friend Sub DeviceRead_oBIX(ByVal items() As ClassDriverInterfaceTagAndDelegate)
    Dim session = m_oBIX_Client
    ' Reads are dropped when there is no session.
    If session IsNot Nothing Then session.DeviceRead(items)
  End Sub

  ''' <summary>
  ''' Each item is counted as accepted before its outcome is known, so WriteEnded in
  ''' WriteResult_oBIX balances every write, including those failed here with result 22 or 23. The
  ''' license is checked live rather than through the routed flag.
  ''' </summary>
  Friend Sub WriteValue_oBIX(ByVal items As List(Of Object()))
    Dim reqs As New List(Of ObixQueuedWrite)(items.Count)
    For Each i In items
      m_oBIX_Counters.WriteAccepted()
      reqs.Add(New ObixQueuedWrite(CStr(i(2)), CType(i(3), ObixWriteRequest),
        Sub(outcome) WriteResult_oBIX(i, outcome)))
    Next
    Dim session = m_oBIX_Client
    If Not FENREVELLicense.oBIX_License Then
      FailWrites_oBIX(reqs, 22, "the license does not include oBIX")
    ElseIf session Is Nothing Then
      FailWrites_oBIX(reqs, 23, "the interface has no connection")
    Else
      session.Write(reqs)
    End If
  End Sub

  ''' <summary>
  ''' Each completion runs in its own Try, so one failing callback does not stop the rest. The
  ''' failure is logged with the tag and the base exception message.
  ''' </summary>
  Private Sub FailWrites_oBIX(ByVal writes As List(Of ObixQueuedWrite), ByVal result As Integer, ByVal reason As String)
    For Each w In writes
      Try
        w.Complete(New ObixWriteOutcome With {.Result = result, .Reason = reason})
      Catch ex As Exception
        ObixSessionLog.Engine.Error("oBIX driver interface " & m_Name & ": the result of a write to " & w.Tag _
                                    & " failed: " & ex.GetBaseException().Message)
      End Try
    Next
  End Sub

  ''' <summary>
  ''' Runs once per write outcome. Item 11 decides whether an OPC UA completion is sent from the
  ''' write data in item 12, with its status taken from ObixWriteResults.StatusOf. Exceptions from
  ''' that callback are dropped.
  ''' </summary>
  Private Sub WriteResult_oBIX(ByVal item() As Object, ByVal outcome As ObixWriteOutcome)
    m_oBIX_Counters.WriteEnded(outcome.Result)
    m_oBIX_WriteLog.Ended(m_Name, CStr(item(2)), CType(item(3), ObixWriteRequest), outcome)
    If CBool(item(11)) Then
      Try
        Dim wd As ClassOPCUAWriteData = CType(item(12), ClassOPCUAWriteData)
        If wd.okToUse Then CType(CType(wd.transaction, TransactionHandle).Callback,
          WriteCompleteEventHandler).Invoke(wd.operationHandle, CType(wd.transaction, TransactionHandle).CallbackData, ObixWriteResults.StatusOf(outcome.Result), False)
      Catch
      End Try
    End If
    SetWriteTagsResult(CBool(item(14)), CStr(item(16)), CInt(item(15)), outcome.Result)
    ' Result 14 leaves quality untouched. Otherwise result 0 reports good quality and any other
    ' result reports bad, first to the delegate in item 13 and then to write quality under
    ' m_oBIX_WriteCountLock.
    If outcome.Result <> 14 Then
      Dim qualityision As Boolean = (outcome.Result = 0)
      Try
        CType(item(13), ModuleCommon.DelegateQualityUpdate).Invoke(qualityision)
      Catch

      End Try
      SyncLock m_oBIX_WriteCountLock
        UpdateWriteQuality(qualityision)
      End SyncLock
    End If
  End Sub
#End Region
#Region "Alarms"
  ''' <summary>
  ''' The queue's ack is forwarded only when the tracker still holds that alarm unacked at that
  ''' time, so alarms it does not hold or already acked are not acked again.
  ''' </summary>
  Private Sub oBIXAckedInFenrevel(ByVal alarmId As String, ByVal user As String, ByVal alarmTime As DateTimeOffset?)
    Dim tracker = m_oBIX_AlarmTracker
    If tracker IsNot Nothing AndAlso tracker.HoldsUnacked(alarmId, alarmTime) Then AlarmAcked_oBIX(alarmId, user)
  End Sub

  ''' <summary>
  ''' Ignored for non-oBIX drivers and when no tracker exists. The session is notified only when
  ''' AckInOas returns True.
  ''' </summary>
  Friend Sub AlarmAcked_oBIX(ByVal alarmId As String, ByVal user As String)
    If m_Driver <> DriverTypes.oBIX Then Return
    Dim tracker = m_oBIX_AlarmTracker
    If tracker Is Nothing Then Return
    ' The ack goes to the server only when both remote ack and import are on. When AckInOas
    ' returns False, the session is not told.
    If Not tracker.AckInOas(alarmId, user, m_oBIX_AlarmAckRemote AndAlso m_oBIX_ImportAlarms) Then Return
    Dim session = m_oBIX_Client
    If session IsNot Nothing Then session.AlarmAcked()
  End Sub
#End Region
#Region "Diagnostics"
  ''' <summary>
  ''' Adds the counters plus session watches, pending acks and record sources, each 0 when its owner
  ''' is missing. Nothing is added after shutdown.
  ''' </summary>
  Friend Sub AddDiagnostics(ByVal d As Dictionary(Of String, Long))
    If m_oBIX_ShutDown Then Return
    Dim session = m_oBIX_Client
    Dim tracker = m_oBIX_AlarmTracker
    m_oBIX_Counters.AddTo(d,
      If(session Is Nothing, 0, session.WatchCount),
      If(tracker Is Nothing, 0, tracker.PendingAckCount),
      If(tracker Is Nothing, 0, tracker.RecordSourceCount))
  End Sub
#End Region
#Region "Shutdown"
  ''' <summary>
  ''' With oBIX_InterfaceChanged, the tracker is closed and the queue finished for this name.
  ''' Otherwise the queue is closed and the tracker kept. Counters retire once, only if used,
  ''' because m_oBIX_ShutDown is tested before it is set. The client shuts down outside the lock, so
  ''' its wait does not block other lock holders.
  ''' </summary>
  Friend Sub Shutdown_oBIX(Optional ByVal ShutdownSource As String = "")
    Dim client As ObixClientSession
    SyncLock m_oBIX_ClientLock
      If ShutdownSource = oBIX_InterfaceChanged Then oBIXClearAlarms()
      Dim q = m_oBIX_AlarmQueue
      If q IsNot Nothing Then
        If ShutdownSource = oBIX_InterfaceChanged Then q.Finish(m_Name) Else q.Close()
      End If
      If (m_oBIX_HadClient OrElse m_oBIX_Counters.WritesAccepted > 0) AndAlso Not m_oBIX_ShutDown Then ObixDriverCounters.Retire(m_oBIX_Counters)
      m_oBIX_ShutDown = True
      client = m_oBIX_Client : m_oBIX_Client = Nothing
    End SyncLock
    If client IsNot Nothing Then client.Shutdown(oBIX_ShutdownWaitMs)
  End Sub
#End Region

#End Region

#Region "Publish Topic Patterns"

  ''' <summary>
  ''' Returns Nothing unless the driver is MQTT or Kafka and the topic ID holds '{'. Text that
  ''' parsed as no pattern stays Nothing without re-parsing, whatever its age. Same text, format and
  ''' schema under 60 seconds old reuses the state. Any rebuild starts an empty per-tag topic cache.
  ''' </summary>
  Private Function PublishTopicPatternState() As PublishTopicState
    If m_Driver <> DriverTypes.MQTT AndAlso m_Driver <> DriverTypes.Kafka Then Return Nothing
    Dim topicId = If(m_Publish_Topic_ID, "")
    If topicId.IndexOf("{"c) < 0 Then Return Nothing
    Dim state = m_PublishTopicState
    If state IsNot Nothing AndAlso String.Equals(state.Text, topicId, StringComparison.Ordinal) Then
      If state.Pattern Is Nothing Then Return Nothing
      If state.OutputFormat = m_OutputFormat AndAlso String.Equals(state.Schema, m_AvroSchema, StringComparison.Ordinal) AndAlso
         (DateTime.UtcNow - state.Built).TotalSeconds < 60 Then Return state
    End If
    Dim pattern = PublishTopicPattern.Parse(topicId)
    state = New PublishTopicState With {.Text = topicId, .OutputFormat = m_OutputFormat, .Schema = m_AvroSchema, .Built = DateTime.UtcNow}
    If pattern.IsPattern Then
      state.Pattern = pattern
      Dim analysis As MessageSchemaAnalysis = Nothing
      Dim schemaMissing = False
      ' The schema is analysed only when the pattern names the schema and the output format uses
      ' one. ISA_y_95_x_Lite gives no schema text, so schemaMissing is set and an empty map is
      ' passed.
      If pattern.UsesSchemaName AndAlso UsesSchemaOutputFormat() Then
        Dim schemaText As String = If(m_OutputFormat = ClassFENREVELProperties.KafkaOutputFormats.ISA_y_95_x_Lite, Nothing, m_AvroSchema)
        schemaMissing = String.IsNullOrEmpty(schemaText)
        analysis = MessageSchemaAnalysis.Get(SchemaTextToAnalyse(schemaText), If(schemaMissing, "", m_AvroSchemaMap))
      End If
      state.Context = NewSchemaFormatContext(analysis, schemaMissing, m_PublishTopicPreviewOptions, 1, Nothing)
      Dim tags = m_Tags_To_Publish
      ' Custom properties for all named publish tags are fetched in one call. Tags missing here
      ' are fetched one by one in PublishTopicResultFor.
      If pattern.PropertyNames.Count > 0 AndAlso tags IsNot Nothing Then
        Dim tagNames As New List(Of String)
        For Each tc In tags
          If tc IsNot Nothing AndAlso Not String.IsNullOrEmpty(tc.TagName) Then tagNames.Add(tc.TagName)
        Next
        state.Properties = FetchCustomPropertiesForTags(pattern.PropertyNames, tagNames)
      End If
    End If
    m_PublishTopicState = state
    Return If(state.Pattern Is Nothing, Nothing, state)
  End Function

  ''' <summary>
  ''' the fixed topic text comes back as-is, spliced with the formatted variables
  ''' </summary>
  Private Function PublishTopicResultFor(ByVal state As PublishTopicState, ByVal tagValue As ClassClientTagData, ByVal tagId As String) As PublishTopicResult
    ' A cached result is reused only when its tag ID matches. The lock covers just the lookup and
    ' the store, so two threads may build the same topic and the last store wins.
    Dim tagName = If(tagValue.TagName, "")
    If tagId Is Nothing Then tagId = ""
    Dim result As PublishTopicResult = Nothing
    SyncLock state.Topics
      If state.Topics.TryGetValue(tagName, result) AndAlso String.Equals(result.TagId, tagId, StringComparison.Ordinal) Then Return result
    End SyncLock
    result = New PublishTopicResult With {.TagId = tagId}
    Dim props As Dictionary(Of String, Object) = Nothing
    If state.Pattern.PropertyNames.Count > 0 Then
      If state.Properties Is Nothing OrElse Not state.Properties.TryGetValue(tagName, props) Then _
        FetchCustomPropertiesForTags(state.Pattern.PropertyNames, New List(Of String) From {tagName}).TryGetValue(tagName, props)
    End If
    Dim tagData As New ClassKafkaPublishTagData(tagValue, tagId, Nothing)
    Dim topic As New StringBuilder
    ' Fixed parts are appended as they are. The first variable that formats empty sets Problem and
    ' stops the loop. An unset Problem still equals "" in the VB string comparison below.
    For Each part In state.Pattern.Parts
      If part.Name Is Nothing Then
        topic.Append(part.Text)
      Else
        Dim formatted = FormatVariable(part, tagData, props, state.Context)
        If String.IsNullOrEmpty(formatted) Then
          result.Problem = part.Text & " has no value for this tag"
          Exit For
        End If
        topic.Append(formatted)
      End If
    Next
    If result.Problem = "" Then
      Dim text = topic.ToString()
      If text = "" Then
        result.Problem = "the topic it gives is empty"
      ElseIf m_Driver = DriverTypes.Kafka Then
        result.Problem = KafkaTopicNameProblem(text)
        If result.Problem = "" Then result.Topic = text Else result.Hint = KafkaTopicIdHint(state.Pattern)
      ElseIf text.IndexOf("+"c) >= 0 OrElse text.IndexOf("#"c) >= 0 Then
        result.Problem = "the topic it gives, '" & text & "', contains + or #, which a topic that is published to may not"
      Else
        result.Topic = text
      End If
    End If
    ' Problems are cached too, so a failing tag is not formatted again until the tag ID changes or
    ' the state is rebuilt.
    SyncLock state.Topics
      state.Topics(tagName) = result
    End SyncLock
    Return result
  End Function

  ''' <summary>
  ''' Returns "" when the name passes. Otherwise it reports the first rule broken: empty, over 249
  ''' characters, "." or "..", then the first character outside ASCII letters, digits, '.', '_' and
  ''' '-'. For example, "plant 1" reports a space and "a/b" reports '/'.
  ''' </summary>
  Friend Shared Function KafkaTopicNameProblem(ByVal topic As String) As String
    If String.IsNullOrEmpty(topic) Then Return "the topic it gives is empty"
    If topic.Length > 249 Then
      Return "the topic it gives is " & topic.Length.ToString() & " characters long, and a Kafka topic may have at most 249"
    End If
    If topic = "." OrElse topic = ".." Then Return "the topic it gives, '" & topic & "', is not a name Kafka allows"
    For Each ch In topic
      If ch >= "A"c AndAlso ch <= "Z"c Then Continue For
      If ch >= "a"c AndAlso ch <= "z"c Then Continue For
      If ch >= "0"c AndAlso ch <= "9"c Then Continue For
      If ch = "."c OrElse ch = "_"c OrElse ch = "-"c Then Continue For
      Return "the topic it gives, '" & topic & "', contains " & If(ch = " "c, "a space", "'" & CStr(ch) & "'") &
        ", and a Kafka topic may hold only letters, digits, '.', '_' and '-'"
    Next
    Return ""
  End Function

#End Region
End Class
