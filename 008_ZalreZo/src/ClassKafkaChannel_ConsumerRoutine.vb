Imports System.ComponentModel
Imports System.IO
Imports Confluent.Kafka
Imports Confluent.Kafka.Admin
Imports Confluent.SchemaRegistry
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ClassKafkaChannel_45
    Implements IDriverChannel
    ' The fields are declared once, in ClassKafkaChannel_45.vb.

    ' =====================================================================
    ''' <summary>
    ''' Gets the consumer-side Schema Registry client, building it on demand from
    ''' the channel's active Schema Registry settings. The client is cached on the
    ''' channel and reused for subsequent message deliveries; it is rebuilt if the
    ''' endpoint changes or if a prior build attempt failed. Returns Nothing when
    ''' the client cannot be constructed.
    ''' </summary>
    Private Function GetConsumerRegistryClient() As KafkaSchemaRegistryClient
        ' The endpoint is read before taking the lock, and the cached client is compared against
        ' it.
        Dim localEndpoint As String = ActiveSchemaRegistryUrl()
        SyncLock m_ConsumerSchemaLock
            ' A client is reused only when it exists and was built for this same endpoint. After a
            ' failed build the endpoint is "", so the next call tries again.
            If m_ConsumerRegistryClient IsNot Nothing AndAlso m_ConsumerSchemaCacheEndpoint = localEndpoint Then
                Return m_ConsumerRegistryClient
            End If
            ' Endpoint changed (or first use) - drop the previous client and cache
            m_ConsumerSchemaCache.Clear()
            DisposeConsumerRegistryClientNoLock()
            Try
                m_ConsumerRegistryClient = New KafkaSchemaRegistryClient(localEndpoint, ActiveSchemaRegistryUsername(), ActiveSchemaRegistryApiKey())
                m_ConsumerSchemaCacheEndpoint = localEndpoint
            Catch ex As Exception
                m_ConsumerRegistryClient = Nothing
                m_ConsumerSchemaCacheEndpoint = ""
                LogSchemaDecodeFailure(String.Format("A Schema Registry client could not be built for the consumer: {0}", ex.Message))
            End Try
            Return m_ConsumerRegistryClient
        End SyncLock
    End Function

    ''' <summary>
    ''' Releases the consumer-side Schema Registry client and clears both the
    ''' client reference and the per-schema cache. Called when the channel
    ''' disconnects / shuts down.
    ''' </summary>
    Friend Sub FlushConsumerSchemaCache()
        SyncLock m_ConsumerSchemaLock
            m_ConsumerSchemaCache.Clear()
            DisposeConsumerRegistryClientNoLock()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Disposes the consumer-side Schema Registry client and clears the cached
    ''' registry reference and endpoint. Must be called from within the
    ''' m_ConsumerSchemaLock synchronization block.
    ''' </summary>
    Private Sub DisposeConsumerRegistryClientNoLock()
        ' Dispose errors are swallowed so that the reference and endpoint below are always reset.
        Try
            If m_ConsumerRegistryClient IsNot Nothing Then m_ConsumerRegistryClient.Dispose()
        Catch ex As Exception

        End Try
        m_ConsumerRegistryClient = Nothing
        m_ConsumerSchemaCacheEndpoint = ""
    End Sub

    ''' <summary>
    ''' Records a one-time system error for a schema decode failure so that an
    ''' operator can see that Avro-framed payloads could not be resolved to
    ''' JSON. The raw text of the message is still delivered; it simply arrives
    ''' without the benefit of a decoded JSON body.
    ''' </summary>
    Private Sub LogSchemaDecodeFailure(reason As String)
        ' Only the first failure is logged while this flag stays set. Later failures are silent.
        If m_SystemErrorSchemaDecode = False Then
            m_SystemErrorSchemaDecode = True
            FENREVELLogs.LogSystemError(0, True, "Kafka", m_Name, "Schema Registry", 1, String.Format("{0} The message body is being delivered as raw text instead.", reason))
        End If
    End Sub

#Region "Consumer-side JSON materialization for Avro records"
    '
    ' The consumer routine pulls the full record from Kafka and the Schema Registry
    ' and converts it into a human-readable JSON body before delivering the message
    ' to tags / events. Everything here is fully populated and type preserving
    ' where Newtonsoft can express the type so operators can see the full payload
    ' and route individual tags from it. Fields that have no value become JSON null.
    '

    ''' <summary>
    ''' Converts a single Avro-materialized .NET value to a Newtonsoft JToken
    ''' based on the value's resolved schema. This handles all Avro primitive
    ''' types, nullable fields, logical types, arrays, maps, nested records,
    ''' enums, fixed types, and named unions.
    ''' </summary>
    ''' <param name="value">The .NET value produced by the Avro binary reader. May be Nothing for a null value.</param>
    ''' <param name="schema">The schema that describes the value.</param>
    ''' <param name="fieldName">Optional fully qualified field name used for nested values.</param>
    ''' <returns>A JToken representing the value using the most natural type for the Avro schema.</returns>
    Private Function ConvertAvroValueToJson(value As Object, schema As Avro.Schema, fieldName As String) As JToken
        ' A null value becomes JSON null before the schema is looked at, so a nullable union never
        ' reaches branch matching for null.
        If value Is Nothing Then
            Return JValue.CreateNull()
        End If
        Select Case schema.Tag
            Case Avro.Schema.Type.Null
                Return JValue.CreateNull()
            Case Avro.Schema.Type.Boolean,
                 Avro.Schema.Type.Int,
                 Avro.Schema.Type.Long,
                 Avro.Schema.Type.Float,
                 Avro.Schema.Type.[Double],
                 Avro.Schema.Type.String
                ' Primitives keep their .NET type, so an Int or Long becomes a JSON number and a
                ' String stays a string.
                Return CType(New JValue(CObj(value)), JToken)
            Case Avro.Schema.Type.Bytes
                Dim byteArray As Byte() = TryCast(value, Byte())
                If byteArray Is Nothing Then Return New JValue(value.ToString())
                ' Bytes are written as base64. For example, bytes 1, 2, 3 become "AQID".
                Return New JValue(Convert.ToBase64String(byteArray))
            Case Avro.Schema.Type.Fixed
                Dim fixedValue = TryCast(value, Avro.Generic.GenericFixed)
                If fixedValue Is Nothing Then Return New JValue(value.ToString())
                Return New JValue(Convert.ToBase64String(fixedValue.Value))
            Case Avro.Schema.Type.Enumeration
                Dim enumValue = TryCast(value, Avro.Generic.GenericEnum)
                If enumValue Is Nothing Then Return New JValue(value.ToString())
                Return New JValue(enumValue.Value)
            Case Avro.Schema.Type.[Union]
                ' A value that matches no union branch is written as its ToString text.
                Dim branch As Avro.Schema = MatchUnionBranch(value, DirectCast(schema, Avro.UnionSchema))
                If branch Is Nothing Then Return New JValue(value.ToString())
                Return ConvertAvroValueToJson(value, branch, fieldName)
            Case Avro.Schema.Type.Logical
                Return ConvertAvroLogicalTypeToJson(value, DirectCast(schema, Avro.LogicalSchema), fieldName)
            Case Avro.Schema.Type.Array
                Return ConvertAvroArrayToJson(value, DirectCast(schema, Avro.ArraySchema), fieldName)
            Case Avro.Schema.Type.Map
                Return ConvertAvroMapToJson(value, DirectCast(schema, Avro.MapSchema), fieldName)
            Case Avro.Schema.Type.Record,
                 Avro.Schema.Type.[Error]
                ' A value that is not a GenericRecord gives an empty JSON object.
                Return ConvertAvroRecordToJson(TryCast(value, Avro.Generic.GenericRecord), fieldName)
        End Select
        ' Any schema tag not listed above falls back to ToString text.
        Return New JValue(value.ToString())
    End Function

    ''' <summary>
    ''' Converts an Avro record (or error record) into a JSON object, iterating
    ''' every field defined on the record schema. Fields that have no value
    ''' become JSON null; all fields are populated in schema order so operators
    ''' see the same field ordering as the topic schema.
    ''' </summary>
    Private Function ConvertAvroRecordToJson(record As Avro.Generic.GenericRecord, fieldName As String) As JToken
        Dim jsonObject As New JObject
        If record Is Nothing Then Return jsonObject
        For Each field In record.Schema.Fields
            Dim fieldValue As Object = Nothing
            ' A field missing from the record becomes JSON null, so every schema field appears in
            ' the output.
            If record.TryGetValue(field.Name, fieldValue) = False Then
                fieldValue = Nothing
            End If
            ' This builds the dotted path, for example "outer.inner". Arrays add "[]" and maps add
            ' ".key". The path is only passed down and does not change the JSON produced.
            Dim nestedFieldName As String = If(String.IsNullOrEmpty(fieldName), field.Name, String.Format("{0}.{1}", fieldName, field.Name))
            jsonObject(field.Name) = ConvertAvroValueToJson(fieldValue, field.Schema, nestedFieldName)
        Next
        Return jsonObject
    End Function

    ''' <summary>
    ''' Converts an Avro array value into a JSON array by recursing into the item
    ''' schema for each element.
    ''' </summary>
    Private Function ConvertAvroArrayToJson(value As Object, arraySchema As Avro.ArraySchema, fieldName As String) As JToken
        Dim jsonArray As New JArray
        Dim arrayValue As IEnumerable = TryCast(value, IEnumerable)
        ' A value that cannot be enumerated gives an empty array.
        If arrayValue Is Nothing Then Return jsonArray
        For Each item In arrayValue
            jsonArray.Add(ConvertAvroValueToJson(item, arraySchema.ItemSchema, String.Format("{0}[]", fieldName)))
        Next
        Return jsonArray
    End Function

    ''' <summary>
    ''' Converts an Avro map value into a JSON object. Avro maps have string
    ''' keys, so the value is enumerated and each entry is packaged under its
    ''' key with the value schema as the recursion context.
    ''' </summary>
    Private Function ConvertAvroMapToJson(value As Object, mapSchema As Avro.MapSchema, fieldName As String) As JToken
        Dim jsonObject As New JObject
        Dim mapValue As IDictionary = TryCast(value, IDictionary)
        If mapValue Is Nothing Then Return jsonObject
        For Each key In mapValue.Keys
            ' A null key becomes "". Keys whose text is the same overwrite each other, and the
            ' last one wins.
            Dim mapKey As String = If(key Is Nothing, "", key.ToString())
            jsonObject(mapKey) = ConvertAvroValueToJson(mapValue(key), mapSchema.ValueSchema, String.Format("{0}.{1}", fieldName, mapKey))
        Next
        Return jsonObject
    End Function

    ''' <summary>
    ''' Identifies the branch schema within an Avro union that matches the
    ''' given .NET value. Named types are matched by their full name first,
    ''' then each branch is tested for compatibility with the value.
    ''' </summary>
    Private Function MatchUnionBranch(value As Object, unionSchema As Avro.UnionSchema) As Avro.Schema
        ' For null, the first null branch is taken. A union with no null branch yields Nothing.
        If value Is Nothing Then
            For Each branch In unionSchema.Schemas
                If branch.Tag = Avro.Schema.Type.Null Then Return branch
            Next
            Return Nothing
        End If
        'Each Avro.Generic record/enum/fixed carries its own schema we can use for named-type matching
        Dim valueSchema As Avro.NamedSchema = Nothing
        ' Named values are matched only by Fullname here. BranchAcceptsValue returns False for
        ' record, enum and fixed branches.
        If TypeOf value Is Avro.Generic.GenericRecord Then
            valueSchema = CType(value, Avro.Generic.GenericRecord).Schema
        ElseIf TypeOf value Is Avro.Generic.GenericEnum Then
            valueSchema = CType(value, Avro.Generic.GenericEnum).Schema
        ElseIf TypeOf value Is Avro.Generic.GenericFixed Then
            valueSchema = CType(value, Avro.Generic.GenericFixed).Schema
        End If
        If valueSchema IsNot Nothing Then
            For Each branch In unionSchema.Schemas
                Dim namedSchema As Avro.NamedSchema = TryCast(branch, Avro.NamedSchema)
                If namedSchema IsNot Nothing AndAlso namedSchema.Fullname = valueSchema.Fullname Then Return branch
            Next
        End If
        ' The first branch in schema order whose exact .NET type matches wins. A Long never
        ' matches an int branch, and an Integer never matches a long branch.
        For Each branch In unionSchema.Schemas
            If BranchAcceptsValue(branch, value) Then Return branch
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Determines if a branch schema in a union is compatible with the
    ''' supplied .NET value. This is used to disambiguate unions of primitive
    ''' types (e.g. a union of int and long) without relying on field ordering.
    ''' Logical types accept date and time values and otherwise test their
    ''' base schema.
    ''' </summary>
    Private Function BranchAcceptsValue(schema As Avro.Schema, value As Object) As Boolean
        If value Is Nothing Then
            Return schema.Tag = Avro.Schema.Type.Null
        End If
        Dim schemaTag As Avro.Schema.Type = schema.Tag
        If schemaTag = Avro.Schema.Type.Logical Then
            ' Any DateTime, DateTimeOffset or TimeSpan is accepted by any logical branch, whatever
            ' its logical name. In a union the first logical branch wins.
            If TypeOf value Is DateTime OrElse TypeOf value Is DateTimeOffset OrElse TypeOf value Is TimeSpan Then
                Return True
            End If
            schemaTag = DirectCast(schema, Avro.LogicalSchema).BaseSchema.Tag
        End If
        Select Case schemaTag
            Case Avro.Schema.Type.Null
                ' value is non-null at this point, so a null branch cannot accept it.
                Return False
            Case Avro.Schema.Type.Boolean
                Return TypeOf value Is Boolean
            Case Avro.Schema.Type.Int
                Return TypeOf value Is Integer
            Case Avro.Schema.Type.Long
                Return TypeOf value Is Long
            Case Avro.Schema.Type.Float
                Return TypeOf value Is Single
            Case Avro.Schema.Type.[Double]
                Return TypeOf value Is Double
            Case Avro.Schema.Type.String
                Return TypeOf value Is String
            Case Avro.Schema.Type.Bytes
                Return GetType(Byte()).IsInstanceOfType(value)
            Case Avro.Schema.Type.Map
                Return TypeOf value Is IDictionary
            Case Avro.Schema.Type.Array
                ' String implements IEnumerable. Without this exclusion a string would match an
                ' array branch.
                Return TypeOf value Is IEnumerable AndAlso TypeOf value Is String = False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Converts an Avro logical-type value to JSON. Logical types overlay a
    ''' primitive representation with a semantic meaning (timestamps, dates,
    ''' times, decimals, UUIDs, durations, and so on). The underlying primitive
    ''' is always represented in JSON so downstream consumers can re-project it
    ''' if they know the logical-type metadata.
    ''' </summary>
    Private Function ConvertAvroLogicalTypeToJson(value As Object, logicalSchema As Avro.LogicalSchema, fieldName As String) As JToken
        ' A missing logical name is treated as "", which matches none of the names below.
        Dim logicalName As String = If(logicalSchema.LogicalTypeName, "")
        Dim baseSchema As Avro.Schema = logicalSchema.BaseSchema
        If TypeOf value Is DateTime Then
            ' SpecifyKind relabels the value as UTC without shifting it. A Local time is read as
            ' if it were already UTC.
            Dim utcTicks As DateTimeOffset = New DateTimeOffset(DateTime.SpecifyKind(CDate(value), DateTimeKind.Utc))
            ' Milliseconds since the Unix epoch. For example, one second past the epoch gives
            ' 1000.
            If logicalName.Equals("timestamp-millis", StringComparison.OrdinalIgnoreCase) Then Return New JValue(utcTicks.ToUnixTimeMilliseconds())
            ' Microseconds since the Unix epoch, from ticks divided by 10. For example, 1.5 ms
            ' past the epoch gives 1500.
            If logicalName.Equals("timestamp-micros", StringComparison.OrdinalIgnoreCase) Then Return New JValue((utcTicks - DateTimeOffset.UnixEpoch).Ticks \ 10L)
            ' An int base is treated as a day count since the epoch, and the time of day is
            ' dropped. For example, 2 days 5 hours past the epoch gives 2. Values before 1970 give
            ' negative days.
            If baseSchema.Tag = Avro.Schema.Type.Int Then
                Dim utcDate As DateTime = DateTime.SpecifyKind(CDate(value), DateTimeKind.Utc)
                Dim epochDifference As TimeSpan = utcDate.Date - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
                Return New JValue(CInt(epochDifference.TotalDays))
            End If
        End If
        If TypeOf value Is TimeSpan Then
            Dim spanValue As TimeSpan = CType(value, TimeSpan)
            ' With an int base the result is milliseconds. For example, 1.5 s gives 1500. CInt
            ' throws OverflowException above Integer.MaxValue milliseconds, about 24.8 days.
            If baseSchema.Tag = Avro.Schema.Type.Int Then Return New JValue(CInt(spanValue.TotalMilliseconds))
            ' Otherwise Ticks \ 10 gives microseconds, because one tick is 100 ns. For example,
            ' 1.5 s is 15000000 ticks and gives 1500000.
            Return New JValue(spanValue.Ticks \ 10L)
        End If
        ' Other logical types, or a DateTime that matched no name above, are converted through the
        ' base schema when the value's type fits it. Otherwise the value is written as ToString
        ' text.
        If BranchAcceptsValue(baseSchema, value) Then
            Return ConvertAvroValueToJson(value, baseSchema, fieldName)
        End If
        Return New JValue(value.ToString())
    End Function

    ''' <summary>
    ''' Walks the fields of a consumed record and builds a short label for each
    ''' field's resolved Avro type and value. Any error is ignored.
    ''' </summary>
    Private Sub LogGenericRecordStructure(record As Avro.Generic.GenericRecord)
        Try
            Dim recordSchema As Avro.RecordSchema = record.Schema
            Dim fieldIndex As Integer = 0
            For Each field In recordSchema.Fields
                Dim fieldName As String = field.Name
                ' The indexer can throw for a field the record lacks. The outer Catch swallows
                ' that and ends the walk.
                Dim fieldValue As Object = record(fieldName)
                Dim avroType As String = field.Schema.Tag.ToString()
                Dim valueLabel As String
                If fieldValue Is Nothing Then
                    valueLabel = "<null>"
                ElseIf TypeOf fieldValue Is Avro.Generic.GenericRecord Then
                    Dim nested As Avro.Generic.GenericRecord = CType(fieldValue, Avro.Generic.GenericRecord)
                    valueLabel = Nothing
                ElseIf TypeOf fieldValue Is Array Then
                    Dim arr As Array = CType(fieldValue, Array)
                    Dim elemTypeName As String = If(arr.Length > 0, arr.GetType().GetElementType()?.Name, "Object")
                    valueLabel = ""
                ElseIf TypeOf fieldValue Is Dictionary(Of String, Object) Then
                    Dim dict As Dictionary(Of String, Object) = CType(fieldValue, Dictionary(Of String, Object))
                    valueLabel = ""
                Else
                    Dim asText As String = fieldValue.ToString()
                    ' Text longer than 50 characters is cut to its first 50 characters plus "...".
                    ' For example, a 60-character value is shown as 50 characters and "...".
                    valueLabel = If(asText.Length <= 50, asText, asText.Substring(0, 50) & "...")
                End If
                fieldIndex += 1
            Next
        Catch ex As Exception

        End Try
    End Sub

#End Region

    Friend Sub Shutdown() Implements IDriverChannel.Shutdown

        ' Set before the wait below, so the flag is already set while TimerRoutine is still being
        ' polled.
        m_ShuttingDown = True

        ' Wait for TimerRoutine to stop. Use a timeout to prevent GUI freeze
        ' if a TimerRoutine call is stuck on a blocking Flush or I/O operation.
        Dim waitCount As Integer = 0
        ' CompareExchange with 0 for both arguments is an atomic read that never changes
        ' m_InTimerRoutine. The loop polls every 10 ms for at most 10000 ms, so Shutdown can block
        ' for about ten seconds.
        While Threading.Interlocked.CompareExchange(m_InTimerRoutine, 0, 0) <> 0 AndAlso waitCount < ShutdownWaitMs
            System.Threading.Thread.Sleep(10)
            waitCount += 10
        End While
        If Threading.Interlocked.CompareExchange(m_InTimerRoutine, 0, 0) <> 0 Then
            If m_SystemErrorKafkaComm01 = False Then
                m_SystemErrorKafkaComm01 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "KafkaChannel: TimerRoutine did not return within " & 10000.ToString & "ms; connection not closed.", , , , New StackFrame(0, True))
            End If
            ' On timeout the channel is marked shut down and the disconnect as pending, and the
            ' method returns. Connections stay open and raised alarms are not cleared on this
            ' path.
            m_HasBeenShutdown = True
            m_PendingDisconnect = True
            Exit Sub
        End If

        ' Disconnect(True) flushes each producer for up to 5 seconds before disposing it. That
        ' adds to the time Shutdown can take.
        Disconnect(True)

        ' Locked because m_SimulationTags is a shared dictionary, and Clear must not run during
        ' another locked use of it.
        SyncLock m_SimulationTags
            m_SimulationTags.Clear()
        End SyncLock

        If FENREVELLogs.m_LogTransactionsKafka = True Then
            FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " Shutdown")
        End If


        Dim keyString As String


        Try

            ' Each block sends a clearing entry (state False) only for an alarm that is still
            ' raised, then resets its flag. A second Shutdown therefore logs nothing.
            If m_SystemErrorKafkaLicense01 = True Then
                m_SystemErrorKafkaLicense01 = False
                FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "License - 001", 1, "Shutdown")
            End If

            If m_SystemErrorKafkaConfig01 = True Then
                m_SystemErrorKafkaConfig01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Shutdown")
            End If

            If m_SystemErrorKafkaConfig02 = True Then
                m_SystemErrorKafkaConfig02 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "Shutdown")
            End If

            If m_SystemErrorABConfig03 = True Then
                m_SystemErrorABConfig03 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Shutdown")
            End If

            If m_SystemErrorConfig04 = True Then
                m_SystemErrorConfig04 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Shutdown")
            End If

            If m_SystemErrorConfig05 = True Then
                m_SystemErrorConfig05 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Shutdown")
            End If

            If m_SystemErrorConfig06 = True Then
                m_SystemErrorConfig06 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 006", 6, "Shutdown")
            End If

            If m_SystemErrorKafkaComm01 = True Then
                m_SystemErrorKafkaComm01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown")
            End If

            If m_SystemErrorKafkaComm02 = True Then
                m_SystemErrorKafkaComm02 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Shutdown")
            End If

            If m_SystemErrorKafkaComm03 = True Then
                m_SystemErrorKafkaComm03 = False
                ' The disconnect marker belongs to the Communications - 003 alarm, so it is reset
                ' together with it.
                m_SystemError003IsDisconnect = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Shutdown")
            End If

            If m_SystemErrorKafkaComm04 = True Then
                m_SystemErrorKafkaComm04 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 004", 4, "Shutdown")
            End If

            If m_SystemErrorKafkaComm05 = True Then
                m_SystemErrorKafkaComm05 = False
                FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Producer", 1, "Shutdown")
            End If

            If m_SystemErrorKafkaComm06 = True Then
                m_SystemErrorKafkaComm06 = False
                FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Consumer", 1, "Shutdown")
            End If

            If m_SystemErrorKafkaComm07 = True Then
                m_SystemErrorKafkaComm07 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 007", 7, "Shutdown")
            End If

            If m_SystemErrorChannel01 = True Then
                m_SystemErrorChannel01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Shutdown")
            End If

            'Individual Item Alarms
            If m_SystemErrorItem01List.Count > 0 Then
                ' Every item alarm is logged with its own key. The dictionary is cleared after the
                ' loop, because changing it inside For Each would throw InvalidOperationException.
                For Each keyString In m_SystemErrorItem01List.Keys
                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Item - 001", 1, keyString & ": Shutdown", False, True, keyString)
                Next
                m_SystemErrorItem01List.Clear()
            End If

            'Client Connected Idle Disconnected Alarms
            If m_SystemErrorClientConnectedList.Count > 0 Then
                For Each keyString In m_SystemErrorClientConnectedList.Keys
                    FENREVELLogs.LogSystemError(0, False, "Kafka", "Client", m_Name & " " & keyString, 1, "Shutdown")
                Next
                m_SystemErrorClientConnectedList.Clear()
            End If

        Catch ex As Exception

        End Try

        ' Set only after the full path. The timeout path above sets it separately.
        m_HasBeenShutdown = True

    End Sub

    Private Sub Disconnect(Optional localDisposeProducers As Boolean = True)

        ' The disconnect event is logged only when a client was connected, so repeated Disconnect
        ' calls stay quiet.
        If m_ClientConnected = True Then
            FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Client Disconnect - 001", 1, "Kafka Client")
            If FENREVELLogs.m_LogTransactionsKafka = True Then FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " Disconnect")
        End If

        Try

            ' Failures closing the consumer are swallowed so that the schema cache, producers and
            ' admin client are still released.
            CloseConsumer()

        Catch ex As Exception

        End Try

        ' Flush any cached consumer-side Schema Registry schemas and release the
        ' client so the next Connect rebuilds it from the active settings.
        FlushConsumerSchemaCache()

        If localDisposeProducers = True Then

            Try
                'Dispose the producer so the configuration reload can use the found item new connection properties
                If m_producer IsNot Nothing Then
                    ' Flush waits up to 5 seconds for queued messages before Dispose.
                    m_producer.Flush(TimeSpan.FromSeconds(5))
                    m_producer.Dispose()
                End If
            Catch ex As Exception

            End Try
            ' Cleared outside the Try, so the reference is dropped even when Flush or Dispose
            ' throws.
            m_producer = Nothing

            Try
                'Dispose the producer so the configuration reload can use the found item new connection properties
                If m_producerBytes IsNot Nothing Then
                    m_producerBytes.Flush(TimeSpan.FromSeconds(5))
                    m_producerBytes.Dispose()
                End If
            Catch ex As Exception

            End Try
            m_producerBytes = Nothing

            ' Both producers (string and byte payloads) are disposed at this point.

            ' Clamp the next-send cursor for every queue bound to this channel so the
            ' new producer resumes at the queue tail rather than at the disposed
            ' producer's last-acked offset.
            Try
                RequeueInFlightSends()
            Catch ex As Exception

            End Try

            ' Cleared together with the producers, so the signature never describes a disposed
            ' producer.
            m_ProducerConfigSignature = ""

        End If

        ' The admin client is released whatever localDisposeProducers says.
        Try
            If m_adminClient IsNot Nothing Then
                m_adminClient.Dispose()
                m_adminClient = Nothing
            End If
        Catch ex As Exception

        End Try

        ' Always reached, so the channel reports disconnected even if every release step failed.
        m_ClientConnected = False

    End Sub

    Private Function RewriteBufferFileRemainder(localFileName As String, localEntries() As Object, localSentCount As Integer) As Boolean
        ' Rewrite a .kab buffer file so that only the entries not yet acked by the
        ' broker remain on disk. The first localSentCount entries were sent and are
        ' dropped; the remainder is written to a temporary file that then replaces
        ' the original, so the next store-and-forward pass resends only the
        ' remainder, in order.
        Try
            ' Without entries nothing can be rewritten.
            If localEntries Is Nothing Then Return False
            ' If nothing was acked, the file already holds exactly the remainder, so it is left
            ' untouched and counts as success.
            If localSentCount <= 0 Then Return True
            Dim remaining As New List(Of Object)
            ' Entries from index localSentCount onward are kept. For example, 10 entries with 4
            ' sent leaves entries 4 to 9, which is 6 entries.
            For i = localSentCount To localEntries.GetLength(0) - 1
                remaining.Add(localEntries(i))
            Next
            ' If every entry was sent there is nothing to keep, so False is returned and the file
            ' is not changed here.
            If remaining.Count < 1 Then
                Return False
            End If
            Dim tempName As String = localFileName & ".partial"
            ' The remainder goes to a temporary file first, and Move with overwrite then replaces
            ' the original. An exception before the move leaves the original file unchanged.
            File.WriteAllBytes(tempName, ClassByteConvert.ToByte(remaining.ToArray()))
            File.Move(tempName, localFileName, True)
            Return True
        Catch
            ' Any I/O or conversion exception is reported as False.
            Return False
        End Try
    End Function

    Private Sub GetAllBufferedFileNames(localGroupName As String)

        ' Only set the M_CheckBufferedState to true if there are files to process - 2025.04.09
        ' This is so we are not calling CheckForStoreAndForward below if there are no files to process
        m_ResetStoreAndForward = False
        ' A scan happens only while m_CheckBufferedState is True. The flag is set back to True
        ' only when files are found, so an empty folder or an exception stops later scans.
        If m_CheckBufferedState = True Then
            m_CheckBufferedState = False

            'check for any old buffer files stored on the disk
            Dim BufferedFilePath As String = FENREVELStoreAndForward.StoreDataLogBufferPathToUse
            ' For example, group "Line1" gives the pattern "Kafka_Line1_Kafka*.kab".
            Dim FileNameMatch As String = "Kafka_" & localGroupName & "_Kafka*.kab"
            Dim fileName As String

            BufferredFileNames.Clear()
            Try
                Dim dirInfo As New IO.DirectoryInfo(BufferedFilePath)
                For Each foundfile In dirInfo.GetFiles(FileNameMatch)
                    fileName = foundfile.FullName
                    BufferredFileNames.Add(fileName)
                Next

                If BufferredFileNames.Count > 0 Then
                    m_CheckBufferedState = True
                    ' All paths share one folder, so sorting the full paths orders the files by
                    ' name. With LIFO the order is reversed, so the last name in sort order is
                    ' handled first.
                    BufferredFileNames.Sort()
                    If m_LastInFirstOut = True Then
                        BufferredFileNames.Reverse()
                    End If
                End If
            Catch

            End Try
        End If

    End Sub

    Private Sub ConsumerOnLog(localKafkaClient As IConsumer(Of String, Byte()), localLogMessage As LogMessage)

        CaptureKafkaLog(localLogMessage)

    End Sub

    Private Sub Consumer_ErrorHandler(consumer As IConsumer(Of String, Byte()), [error] As [Error])

        'Callback for any consumer errors

        If [error].IsError = True Then
            ' Every error event is logged, not only the first, while the flag stays raised.
            m_SystemErrorKafkaComm06 = True
            FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", m_Name, "Consumer", 1, [error].Reason, , , , New StackFrame(0, True))
            ' Consumer errors update the same timestamp that producer errors use.
            m_LastProducerErrorTime = DateTime.UtcNow
        Else
            ' The alarm is cleared only when it is currently raised, so non-error events do not
            ' log repeatedly.
            If m_SystemErrorKafkaComm06 = True Then
                m_SystemErrorKafkaComm06 = False
                FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Consumer", 1, [error].Reason)
            End If
        End If


    End Sub

    Private Sub AdminClientOnLog(localKafkaClient As IAdminClient, localLogMessage As LogMessage)

        CaptureKafkaLog(localLogMessage)

    End Sub

    Private Sub AdminClientOnError(localAdminClient As IAdminClient, localError As [Error])

        CaptureKafkaError(localError)

    End Sub


    Private Sub ProducerOnLog(localKafkaClient As IProducer(Of String, String), localLogMessage As LogMessage)

        CaptureKafkaLog(localLogMessage)

    End Sub

    Private Sub Producer_ErrorHandler(producer As IProducer(Of String, String), [error] As [Error])

        'Callback for any producer errors

        If [error].IsError = True Then
            ' Every producer error is logged and also passed to NoteProducerFatal and
            ' NoteSendFailure.
            m_SystemErrorKafkaComm05 = True
            FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", m_Name, "Producer", 1, [error].Reason, , , , New StackFrame(0, True))
            m_LastProducerErrorTime = DateTime.UtcNow
            NoteProducerFatal([error])
            NoteSendFailure([error], [error].Reason)
        Else
            ' The clearing entry is logged only once, on the first non-error event after an error.
            If m_SystemErrorKafkaComm05 = True Then
                m_SystemErrorKafkaComm05 = False
                FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Producer", 1, [error].Reason)
            End If
        End If


    End Sub


End Class
