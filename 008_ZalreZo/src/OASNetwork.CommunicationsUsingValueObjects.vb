' Exchanges name/value traffic between this class's shared state and two local peers: the local
' OPC Systems database side and the Framework45 side. Incoming objects are queued by the Set
' methods. ProcessValuesFromLocalOPCSystemsDatabase later unpacks them, splitting each array into
' name/value pairs that update buffering status, write values, history results and recipe data.
' Outgoing traffic is built by the two Return methods, which check shared flags, drain queues and
' dictionaries, and return one flat array of alternating section names and payloads. Each section
' is sent once: its flag is cleared and its store emptied as it is packed, so a later call only
' carries what arrived since.
Imports System.Collections.Concurrent

Partial Friend Class OASNetwork

#Region "Communications using Value Objects"

  ''' <summary>
  ''' Enqueues under a lock on the queue object; Nothing is dropped silently, so the processing pass
  ''' never meets a null entry.
  ''' </summary>
  Friend Shared Sub SetValuesForLocalOPCSystemsDatabase(ByVal objectValues As Object)
    If objectValues IsNot Nothing Then
      SyncLock m_ValuesFromLocalOPCSystemsDatabase
        m_ValuesFromLocalOPCSystemsDatabase.Enqueue(objectValues)
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' Each section takes two consecutive entries, a string name then its payload, e.g. {"ReadDB",
  ''' {r1, r2}, "RecipeConnData", data}. Sections with nothing pending are omitted, so a call with
  ''' no pending work returns an empty array. An exception is logged and yields Nothing instead.
  ''' </summary>
  Friend Shared Function ReturnValuesForLocalOPCSystemsDatabase(ByVal SendAllValues As Boolean) As Object
    Try
      Dim ReturnObject As New List(Of Object)

      If ReadDBToBeSent_Local Then
        ' The flag is cleared before the queue is drained, so a producer that enqueues and flags
        ' during the drain leaves the flag set, and its item goes out on the next call instead of
        ' being stranded.
        ReadDBToBeSent_Local = False
        Dim ReadDBs As New List(Of Object)
        Dim objReadDB As Object
        Do While ReadDBQueue_Local.TryDequeue(objReadDB)
          ReadDBs.Add(objReadDB)
        Loop
        Dim ReadDBsArray() As Object = ReadDBs.ToArray
        ' If the queue turned out empty, no "ReadDB" name is added, so the receiver never sees a
        ' section with an empty payload.
        If ReadDBsArray.Length > 0 Then
          ReturnObject.Add("ReadDB")
          ReturnObject.Add(ReadDBsArray)
        End If
      End If

      If ReadAlarmDBToBeSent_Local Then
        ReadAlarmDBToBeSent_Local = False
        Dim ReadAlarmDBs As New List(Of Object)
        Dim objReadAlarmDB As Object
        Do While ReadAlarmDBQueue_Local.TryDequeue(objReadAlarmDB)
          ReadAlarmDBs.Add(objReadAlarmDB)
        Loop
        Dim ReadAlarmDBsArray() As Object = ReadAlarmDBs.ToArray
        If ReadAlarmDBsArray.Length > 0 Then
          ReturnObject.Add("ReadAlarmDB")
          ReturnObject.Add(ReadAlarmDBsArray)
        End If
      End If

      ' Connection parameters go out only once runtime has started or write values are pending.
      ' Before that, a SendAllValues request is parked in SendAllDBConnParameters_Local, so the
      ' first call after start sends the full set even if that call passes False.
      If RuntimeStarted Or DBConnWriteValuesAvailable_Local Then
        If SendAllValues Or DBConnParameterHasChanged_Local Or SendAllDBConnParameters_Local Then
          ReturnObject.Add("DBConnParameters")
          ReturnObject.Add(OASDataLog.DBs.GetDBConnParameters(SendAllValues Or SendAllDBConnParameters_Local,
                                                              False, True, False))
          ' Only the parked full-send request is cleared here; DBConnParameterHasChanged_Local is
          ' left as it is.
          SendAllDBConnParameters_Local = False
        End If
      Else
        If SendAllValues Then SendAllDBConnParameters_Local = True
      End If

      If DBConnWriteValuesAvailable_Local Then
        DBConnWriteValuesAvailable_Local = False
        Dim DBConnWriteValues As New List(Of Object)
        Dim objDBConnWriteValues As Object
        Do While DBConnWriteValuesQueue_Local.TryDequeue(objDBConnWriteValues)
          DBConnWriteValues.Add(objDBConnWriteValues)
        Loop
        Dim DBConnWriteValuesArray() As Object = DBConnWriteValues.ToArray
        If DBConnWriteValuesArray.Length > 0 Then
          ReturnObject.Add("DBConnWriteValues")
          ReturnObject.Add(DBConnWriteValuesArray)
        End If
      End If

      ' One-shot: the flag is cleared and the list of connections that should be running is
      ' computed at send time, not when the flag was raised.
      If NeedsSendOfDBsToBeRunning_Local Then
        NeedsSendOfDBsToBeRunning_Local = False
        ReturnObject.Add("DBConnsThatShouldBeRunning")
        ReturnObject.Add(OASDataLog.DBs.ReturnDBGUIDsToBeRunning(False, True))
      End If

      If RuntimeStarted Or AlarmDBConnWriteValuesAvailable_Local Then
        ' Same parking logic as the data-log parameters, kept in separate alarm flags so the two
        ' sets are requested independently.
        If SendAllValues Or AlarmDBConnParameterHasChanged_Local Or SendAllAlarmDBConnParameters_Local Then
          ReturnObject.Add("AlarmDBConnParameters")
          ReturnObject.Add(OASAlarmLog.AlarmDBs.GetAlarmDBConnParameters(SendAllValues Or SendAllAlarmDBConnParameters_Local,
                                                                         False, True, False))
          SendAllAlarmDBConnParameters_Local = False
        End If
      Else
        If SendAllValues Then SendAllAlarmDBConnParameters_Local = True
      End If

      If AlarmDBConnWriteValuesAvailable_Local Then
        AlarmDBConnWriteValuesAvailable_Local = False
        Dim AlarmDBConnWriteValues As New List(Of Object)
        Dim objAlarmDBConnWriteValues As Object
        Do While AlarmDBConnWriteValuesQueue_Local.TryDequeue(objAlarmDBConnWriteValues)
          AlarmDBConnWriteValues.Add(objAlarmDBConnWriteValues)
        Loop
        Dim AlarmDBConnWriteValuesArray() As Object = AlarmDBConnWriteValues.ToArray
        If AlarmDBConnWriteValuesArray.Length > 0 Then
          ReturnObject.Add("AlarmDBConnWriteValues")
          ReturnObject.Add(AlarmDBConnWriteValuesArray)
        End If
      End If

      If ThereIsAAlarmDBConnToTurnOff_Local Then
        ThereIsAAlarmDBConnToTurnOff_Local = False
        ' The copy and the Clear run inside one lock, so an entry added under the same lock cannot
        ' slip in between them and be lost.
        SyncLock AlarmDBConnsTurnOff_Local
          If AlarmDBConnsTurnOff_Local.Count > 0 Then
            ReturnObject.Add("AlarmDBConnsToTurnOff")
            ' Count is read while the lock is held, so the array is exactly the size CopyTo fills.
            Dim ValuesArray(AlarmDBConnsTurnOff_Local.Count - 1) As String
            AlarmDBConnsTurnOff_Local.Values.CopyTo(ValuesArray, 0)
            AlarmDBConnsTurnOff_Local.Clear()
            ReturnObject.Add(ValuesArray)
          End If
        End SyncLock
      End If

      If NewRecipeDataToSend_Local Then
        NewRecipeDataToSend_Local = False
        ReturnObject.Add("RecipeConnData")
        ReturnObject.Add(OASRecipes.Recipes.GetRecipeConnData(False, True))
      End If

      If ThereIsARecipeConnToTurnOff_Local Then
        ThereIsARecipeConnToTurnOff_Local = False
        SyncLock RecipeConnsTurnOff_Local
          If RecipeConnsTurnOff_Local.Count > 0 Then
            ReturnObject.Add("RecipeConnsToTurnOff")
            Dim ValuesArray(RecipeConnsTurnOff_Local.Count - 1) As String
            RecipeConnsTurnOff_Local.Values.CopyTo(ValuesArray, 0)
            RecipeConnsTurnOff_Local.Clear()
            ReturnObject.Add(ValuesArray)
          End If
        End SyncLock
      End If

      ' The receiver is expected to walk this array two entries at a time, name then payload.
      Return ReturnObject.ToArray

    Catch ex As Exception
      If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ReturnValuesForLocalOPCSystemsDatabase: Main Exception: " & ex.Message)
      Return Nothing
    End Try
  End Function

  Private Shared Sub ProcessValuesFromLocalOPCSystemsDatabase(state As Object)
    ' Re-entry guard: if a previous pass is still running, this call returns at once and leaves
    ' the queued items for a later pass.
    If m_InProcessValuesFromLocalOPCSystemsDatabase Then Exit Sub
    m_InProcessValuesFromLocalOPCSystemsDatabase = True
    ' With nothing queued, the guard is released before leaving; otherwise every later call would
    ' exit at the first check.
    If m_ValuesFromLocalOPCSystemsDatabase.Count < 1 Then
      m_InProcessValuesFromLocalOPCSystemsDatabase = False
      Exit Sub
    End If

    Dim InValuesArray() As Object
    Try
      SyncLock m_ValuesFromLocalOPCSystemsDatabase
        ' Snapshot and swap run under the lock that SetValuesForLocalOPCSystemsDatabase takes, so
        ' items enqueued afterwards land in the new queue and are handled next pass, not dropped.
        ReDim InValuesArray(m_ValuesFromLocalOPCSystemsDatabase.Count - 1)
        m_ValuesFromLocalOPCSystemsDatabase.CopyTo(InValuesArray, 0)
        m_ValuesFromLocalOPCSystemsDatabase = New ConcurrentQueue(Of Object)
      End SyncLock
      ' Each queued item must be an Object array. Anything else raises a cast error that the Catch
      ' logs, and the rest of the snapshot, already taken out of the queue, is not processed.
      For Each ArrValues As Object() In InValuesArray
        ' Entries alternate name and value. A six-element array gives ValueCount 3, read as pairs
        ' at indexes 0/1, 2/3 and 4/5.
        Dim ValueCount As Integer = CInt(ArrValues.GetLength(0) / 2)
        Dim InputVariable As String
        Dim i As Integer = 0
        For j As Integer = 0 To ValueCount - 1
          InputVariable = CStr(ArrValues(i))
          i += 1
          ' Unrecognised names match no case, but the trailing i += 1 still skips their value, so
          ' the pairing stays aligned.
          Select Case InputVariable
            Case "DataBufferingIsActive" : DataBufferingIsActive_FromLocalService = CBool(ArrValues(i))
              ' The combined flag is true when any of the three sources reports active buffering;
              ' only the local source's part changes here.
              MainDataBufferingIsActive = DataBufferingIsActive_FromDBService Or
                                          DataBufferingIsActive_From45Service Or
                                          DataBufferingIsActive_FromLocalService
            Case "InitialBufferTime"
              InitialBufferTime_FromLocalService = CDate(ArrValues(i))
            Case "LastBufferTime"
              LastBufferTime_FromLocalService = CDate(ArrValues(i))

            Case "AlarmBufferingIsActive" : AlarmBufferingIsActive_FromLocalService = CBool(ArrValues(i))
              MainAlarmBufferingIsActive = AlarmBufferingIsActive_FromDBService Or
                                           AlarmBufferingIsActive_From45Service Or
                                           AlarmBufferingIsActive_FromLocalService
            Case "InitialAlarmBufferTime"
              InitialAlarmBufferTime_FromLocalService = CDate(ArrValues(i))
            Case "LastAlarmBufferTime"
              LastAlarmBufferTime_FromLocalService = CDate(ArrValues(i))

            Case "AddWriteValues"
              ' The payload is passed on exactly as received from the local side.
              OASWriteTagValues.AddRawWriteValues(ArrValues(i))

            Case "HistoryDataResults"
              ProcessHistoryDataResults(ArrValues(i))

            Case "HistoryAlarmResults"
              OASAlarms.ProcessHistoryAlarmResults(ArrValues(i))
              ' Clears the pending marker once alarm history results have come back from the local
              ' side.
              ReadAlarmDBPendingBack_Local = False

            Case "RecipeDataToReturn"
              OASRecipes.SetRecipeDataToReturn(ArrValues(i))

          End Select
          i += 1
        Next
      Next

    Catch ex As Exception
      If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessValuesFromLocalOPCSystemsDatabase: Main Exception: " & ex.Message)
    End Try
    ' Reset after the Try block, so the guard is released even when an exception was caught and
    ' logged.
    m_InProcessValuesFromLocalOPCSystemsDatabase = False
  End Sub

  ''' <summary>
  ''' Same null check and locking as SetValuesForLocalOPCSystemsDatabase, but it feeds the
  ''' Framework45 queue.
  ''' </summary>
  Friend Shared Sub SetValuesForLocalOASFramework45(ByVal objectValues As Object)
    If objectValues IsNot Nothing Then
      SyncLock m_ValuesFromOASFramework45
        m_ValuesFromOASFramework45.Enqueue(objectValues)
      End SyncLock
    End If
  End Sub

  Friend Shared Function ReturnValuesForLocalOASFramework45(ByVal SendAllValues As Boolean) As Object
    ' Step1 records the last section reached, and the Catch puts it in the logged message. For
    ' example, "Step: 30" means a tag config entry failed while being packed.
    Dim Step1 As Integer = 0
    Try
      Dim ReturnObject As New List(Of Object)
      Step1 = 1
      Dim ToolBoxObject As List(Of Object)
      Dim ColToolBoxObject As List(Of Object())
      Step1 = 4
      If ReadDBToBeSent_45 Then
        ReadDBToBeSent_45 = False
        ToolBoxObject = New List(Of Object)
        Dim objReadDB As Object
        Do While ReadDBQueue_45.TryDequeue(objReadDB)
          ToolBoxObject.Add(objReadDB)
        Loop
        Dim ReadDBsArray() As Object = ToolBoxObject.ToArray
        If ReadDBsArray.Length > 0 Then
          ReturnObject.Add("ReadDB")
          ReturnObject.Add(ReadDBsArray)
        End If
      End If


      If ReadAlarmDBToBeSent_45 Then
        ReadAlarmDBToBeSent_45 = False
        ToolBoxObject = New List(Of Object)
        Dim objReadAlarmDB As Object
        Do While ReadAlarmDBQueue_45.TryDequeue(objReadAlarmDB)
          ToolBoxObject.Add(objReadAlarmDB)
        Loop
        Dim ReadAlarmDBsArray() As Object = ToolBoxObject.ToArray
        If ReadAlarmDBsArray.Length > 0 Then
          ReturnObject.Add("ReadAlarmDB")
          ReturnObject.Add(ReadAlarmDBsArray)
        End If
      End If

      Step1 = 5
      If RuntimeStarted Or DBConnWriteValuesAvailable_45 Then
        Step1 = 6
        If SendAllValues Or DBConnParameterHasChanged_45 Or SendAllDBConnParameters_45 Then
          Step1 = 7
          ReturnObject.Add("DBConnParameters")
          ' Same parking logic as the local method, with the second and third arguments reversed
          ' (True, False) relative to the local call.
          ReturnObject.Add(OASDataLog.DBs.GetDBConnParameters(SendAllValues Or SendAllDBConnParameters_45, True, False, False))
          SendAllDBConnParameters_45 = False
        End If
      Else
        If SendAllValues Then SendAllDBConnParameters_45 = True
      End If

      Step1 = 8
      If DBConnWriteValuesAvailable_45 Then
        DBConnWriteValuesAvailable_45 = False
        Step1 = 9
        ToolBoxObject = New List(Of Object)
        Dim objDBConnWriteValues As Object
        Do While DBConnWriteValuesQueue_45.TryDequeue(objDBConnWriteValues)
          ToolBoxObject.Add(objDBConnWriteValues)
        Loop
        Dim DBConnWriteValuesArray() As Object = ToolBoxObject.ToArray
        If DBConnWriteValuesArray.Length > 0 Then
          ReturnObject.Add("DBConnWriteValues")
          ReturnObject.Add(DBConnWriteValuesArray)
        End If
      End If

      Step1 = 10
      If NeedsSendOfDBsToBeRunning_45 Then
        NeedsSendOfDBsToBeRunning_45 = False
        ReturnObject.Add("DBConnsThatShouldBeRunning")
        ReturnObject.Add(OASDataLog.DBs.ReturnDBGUIDsToBeRunning(True, False))
      End If

      Step1 = 11
      If RuntimeStarted Or AlarmDBConnWriteValuesAvailable_45 Then
        If SendAllValues Or AlarmDBConnParameterHasChanged_45 Or SendAllAlarmDBConnParameters_45 Then
          ReturnObject.Add("AlarmDBConnParameters")
          ReturnObject.Add(OASAlarmLog.AlarmDBs.GetAlarmDBConnParameters(SendAllValues Or SendAllAlarmDBConnParameters_45, True, False, False))
          SendAllAlarmDBConnParameters_45 = False
        End If
      Else
        If SendAllValues Then SendAllAlarmDBConnParameters_45 = True
      End If


      Step1 = 12
      If AlarmDBConnWriteValuesAvailable_45 Then
        AlarmDBConnWriteValuesAvailable_45 = False
        ToolBoxObject = New List(Of Object)
        Dim objAlarmDBConnWriteValues As Object
        Do While AlarmDBConnWriteValuesQueue_45.TryDequeue(objAlarmDBConnWriteValues)
          ToolBoxObject.Add(objAlarmDBConnWriteValues)
        Loop
        Dim AlarmDBConnWriteValuesArray() As Object = ToolBoxObject.ToArray
        If AlarmDBConnWriteValuesArray.Length > 0 Then
          ReturnObject.Add("AlarmDBConnWriteValues")
          ReturnObject.Add(AlarmDBConnWriteValuesArray)
        End If
      End If

      Step1 = 13
      If ThereIsAAlarmDBConnToTurnOff_45 Then
        ThereIsAAlarmDBConnToTurnOff_45 = False
        SyncLock AlarmDBConnsTurnOff_45
          If AlarmDBConnsTurnOff_45.Count > 0 Then
            ReturnObject.Add("AlarmDBConnsToTurnOff")
            Dim ValuesArray(AlarmDBConnsTurnOff_45.Count - 1) As String
            AlarmDBConnsTurnOff_45.Values.CopyTo(ValuesArray, 0)
            AlarmDBConnsTurnOff_45.Clear()
            ReturnObject.Add(ValuesArray)
          End If
        End SyncLock
      End If

      Step1 = 14
      If NewRecipeDataToSend_45 Then
        NewRecipeDataToSend_45 = False
        ReturnObject.Add("RecipeConnData")
        ReturnObject.Add(OASRecipes.Recipes.GetRecipeConnData(True, False))
      End If

      Step1 = 15
      If ThereIsARecipeConnToTurnOff_45 Then
        ThereIsARecipeConnToTurnOff_45 = False
        SyncLock RecipeConnsTurnOff_45
          If RecipeConnsTurnOff_45.Count > 0 Then
            ReturnObject.Add("RecipeConnsToTurnOff")
            Dim ValuesArray(RecipeConnsTurnOff_45.Count - 1) As String
            RecipeConnsTurnOff_45.Values.CopyTo(ValuesArray, 0)
            RecipeConnsTurnOff_45.Clear()
            ReturnObject.Add(ValuesArray)
          End If
        End SyncLock
      End If

      Step1 = 21
      SyncLock AWSIoTGatewayUpdateDriverInterfaceInfo
        ' Driver interface info is sent as the dictionary's values only, then cleared inside the
        ' same lock.
        If AWSIoTGatewayUpdateDriverInterfaceInfo.Count > 0 Then
          Step1 = 22
          ReturnObject.Add("AWSIoTGatewayUpdateDriverInterfaceInfo")
          Dim ValuesArray(AWSIoTGatewayUpdateDriverInterfaceInfo.Count - 1) As Object
          Step1 = 23
          AWSIoTGatewayUpdateDriverInterfaceInfo.Values.CopyTo(ValuesArray, 0)
          ReturnObject.Add(ValuesArray)
          AWSIoTGatewayUpdateDriverInterfaceInfo.Clear()
        End If
      End SyncLock

      Step1 = 24

      Step1 = 28
      SyncLock AWSIoTGatewayTagConfigAll
        If AWSIoTGatewayTagConfigAll.Count > 0 Then
          Step1 = 29
          ReturnObject.Add("AWSIoTGatewayTagConfigAll")

          ToolBoxObject = New List(Of Object)
          ' Tag config is flattened to key, value, key, value. Each value must be an Object array,
          ' or the CType fails and the logged error reports step 30.
          For Each Entry In AWSIoTGatewayTagConfigAll
            Step1 = 30
            ToolBoxObject.Add(Entry.Key)
            ToolBoxObject.Add(CType(Entry.Value, Object()))
          Next
          ReturnObject.Add(ToolBoxObject.ToArray)
          AWSIoTGatewayTagConfigAll.Clear()
        End If
      End SyncLock
      Step1 = 31

      ''''New Code Added to Send AWS Data
      Step1 = 36
      ColToolBoxObject = New List(Of Object())
      Dim objAWSIoTGatewayWriteValue() As Object
      ' AWS write values are drained on every call, including SendAllValues calls, unlike the
      ' MQTT, Kafka and Snowflake write queues below.
      Do While AWSIoTGatewayWriteValuesQueue.TryDequeue(objAWSIoTGatewayWriteValue)
        ColToolBoxObject.Add(objAWSIoTGatewayWriteValue)
      Loop
      If ColToolBoxObject.Count > 0 Then
        ReturnObject.Add("AWSIoTGatewayWriteValues")
        ReturnObject.Add(ColToolBoxObject.ToArray)
      End If

      ' On a SendAllValues call, MQTT write values stay queued and go out with a later normal
      ' call; copy and Clear share one lock so none are lost between them.
      If Not SendAllValues Then
        SyncLock MQTTWriteValuesQueue
          If MQTTWriteValuesQueue.Count > 0 Then
            ReturnObject.Add("MQTTWriteValues")
            Dim ObjectValues(MQTTWriteValuesQueue.Count - 1) As Object
            MQTTWriteValuesQueue.CopyTo(ObjectValues, 0)
            MQTTWriteValuesQueue.Clear()
            ReturnObject.Add(ObjectValues)
          End If
        End SyncLock
      End If

      SyncLock KafkaUpdateDriverInterfaceInfo
        If KafkaUpdateDriverInterfaceInfo.Count > 0 Then
          ReturnObject.Add("KafkaUpdateDriverInterfaceInfo")
          Dim ValuesArray(KafkaUpdateDriverInterfaceInfo.Count - 1) As Object
          KafkaUpdateDriverInterfaceInfo.Values.CopyTo(ValuesArray, 0)
          ReturnObject.Add(ValuesArray)
          KafkaUpdateDriverInterfaceInfo.Clear()
        End If
      End SyncLock

      ' Packed the same way as the AWS tag config, key followed by its Object array value.
      SyncLock KafkaTagConfigAll
        If KafkaTagConfigAll.Count > 0 Then
          ReturnObject.Add("KafkaTagConfigAll")
          ToolBoxObject = New List(Of Object)
          For Each Entry In KafkaTagConfigAll
            ToolBoxObject.Add(Entry.Key)
            ToolBoxObject.Add(CType(Entry.Value, Object()))
          Next
          ReturnObject.Add(ToolBoxObject.ToArray)
          KafkaTagConfigAll.Clear()
        End If
      End SyncLock

      If Not SendAllValues Then
        SyncLock KafkaWriteValuesQueue
          If KafkaWriteValuesQueue.Count > 0 Then
            ReturnObject.Add("KafkaWriteValues")
            Dim ObjectValues(KafkaWriteValuesQueue.Count - 1) As Object
            KafkaWriteValuesQueue.CopyTo(ObjectValues, 0)
            KafkaWriteValuesQueue.Clear()
            ReturnObject.Add(ObjectValues)
          End If
        End SyncLock
      End If

      SyncLock SnowflakeUpdateDriverInterfaceInfo
        If SnowflakeUpdateDriverInterfaceInfo.Count > 0 Then
          ReturnObject.Add("SnowflakeUpdateDriverInterfaceInfo")
          Dim ValuesArray(SnowflakeUpdateDriverInterfaceInfo.Count - 1) As Object
          SnowflakeUpdateDriverInterfaceInfo.Values.CopyTo(ValuesArray, 0)
          ReturnObject.Add(ValuesArray)
          SnowflakeUpdateDriverInterfaceInfo.Clear()
        End If
      End SyncLock


      ' As with MQTT and Kafka, Snowflake writes are held back during a SendAllValues call.
      If Not SendAllValues Then
        SyncLock SnowflakeWriteValuesQueue
          If SnowflakeWriteValuesQueue.Count > 0 Then
            ReturnObject.Add("SnowflakeWriteValues")
            Dim ObjectValues(SnowflakeWriteValuesQueue.Count - 1) As Object
            SnowflakeWriteValuesQueue.CopyTo(ObjectValues, 0)
            SnowflakeWriteValuesQueue.Clear()
            ReturnObject.Add(ObjectValues)
          End If
        End SyncLock
      End If


      Step1 = 37

      ' After a logged failure, the first successful call writes one OK entry and clears the
      ' marker, so recovery is logged once.
      If m_SystemErrorService45Comm1 Then
        m_SystemErrorService45Comm1 = False
        OASLogs.LogSystemError(0, False, "Service", "Framework45", "Values", 1, "ReturnValuesForOASFramework45: OK", False, False, "")
      End If

      Return ReturnObject.ToArray

    Catch ex As Exception
      ' Marks the failure so that the next successful call logs the recovery; the current stack
      ' frame is attached to the error entry.
      m_SystemErrorService45Comm1 = True
      OASLogs.LogSystemErrorWithStack(0, True, "Service", "Framework45", "Values", 1,
                              "ReturnValuesForOASFramework45: Step: " & Step1.ToString & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
      Return Nothing
    End Try
  End Function

#End Region

End Class
