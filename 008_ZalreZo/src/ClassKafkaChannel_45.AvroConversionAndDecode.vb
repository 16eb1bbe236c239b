Imports System.IO
Imports Avro
Imports Avro.Generic
Imports Avro.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ClassKafkaChannel_45
    Implements IDriverChannel

	'Consumer schema cache keyed by schema ID. One consumer loop reads many
	'topics, each able to carry any schema, so a single-schema cache cannot
	'serve it. Schemas are immutable, so cached entries never go stale.

	'One-shot latch that tracks whether a CONSUMED message could not be decoded
	'because no schema could be resolved for it. Set when a message cannot be
	'decoded, cleared the moment a schema resolves again, so the failure is
	'reported once instead of on every poll.

	'Single-object encoding names the schema it was written with by its 8-byte
	'CRC-64-AVRO fingerprint rather than by a registry ID. The fingerprint of
	'this driver's own schema is computed once and cached, keyed on the schema
	'object it came from.


	'Describes an AVRO encoding failure for the log: the path of the field
	'that failed, its value when it can be recovered, and the cause, which is
	'truncated as it could be pretty long
	Private Shared Function DescribeAvroEncodeException(ByVal ex As Exception, ByVal jsonPayload As String) As String
		'Start by getting the path of the error we have
		Dim localPath As New List(Of String)
		Dim current As Exception = ex
		Do While current IsNot Nothing
			' The path is rebuilt by parsing the wrapper text thrown by ConvertJsonObjectToRecord,
			' so that text and these literals must change together. A nested record field "a"
			' inside "outer" throws "Failed to process field 'outer'" wrapping "Failed to process
			' field 'a'", which gives the path outer.a.
			If current.InnerException Is Nothing OrElse Not current.Message.StartsWith("Failed to process field '") OrElse Not current.Message.EndsWith("'") Then Exit Do
			' Strips the prefix and the closing quote, so "Failed to process field 'temp'" yields
			' temp.
			localPath.Add(current.Message.Substring("Failed to process field '".Length, current.Message.Length - "Failed to process field '".Length - 1))

			current = current.InnerException
		Loop

		'Message the erred field complained about
		Dim localLayer As String = If(current?.Message, ex.Message)
		' Any trailing periods are trimmed first, so the cause ends in exactly one period. The
		' cause is capped at 160 characters.
		Dim localCause As String = TruncateForLog(localLayer.TrimEnd("."c), 160) & "."

		If localPath.Count = 0 Then
			Return localCause
		End If

		Dim localField As String = String.Join(".", localPath)
		Dim localValue As String = DescribeFieldValue(jsonPayload, localPath)
		If localValue Is Nothing Then
			Return $"field '{localField}': {localCause}"
		End If
		Return $"field '{localField}' = {localValue}: {localCause}"
	End Function


	'Truncates a piece of text to the log limit so a long payload cannot
	'crowd the error out of the failure report
	Private Shared Function TruncateForLog(ByVal localText As String, ByVal localLimit As Integer) As String
		' Nothing passes through unchanged. A truncated result is the limit plus three characters
		' long.
		If localText Is Nothing OrElse localText.Length <= localLimit Then Return localText
		Return localText.Substring(0, localLimit) & "..."
	End Function

	'Pulls the value the schema rejected out of the payload so the failure report names
	'the offending data, not just the field. Best effort and side-effect free: it re-reads
	'the payload so the conversion code stays free of reporting. Returns Nothing when the
	'value cannot be recovered.
	Private Shared Function DescribeFieldValue(ByVal jsonPayload As String, ByVal localPath As List(Of String)) As String
		Try
			Dim localToken As JToken
			Using localReader As New JsonTextReader(New StringReader(jsonPayload))
				' Dates stay as text, so a String field receives the value exactly as it was sent
				' and not a reformatted DateTime.
				localReader.DateParseHandling = DateParseHandling.None
				localToken = JToken.Load(localReader)
			End Using
			For Each localName As String In localPath
				Dim localObject As JObject = TryCast(localToken, JObject)
				If localObject Is Nothing Then Return Nothing
				' Only record field names appear in the path. A value inside an array cannot be
				' reached, so Nothing is returned and the report names the field alone.
				localToken = localObject(localName)
				If localToken Is Nothing Then Return Nothing
			Next
			Return TruncateForLog(localToken.ToString(Formatting.None), TransientFailureEscalationSeconds)
		Catch localEx As Exception
			Return Nothing
		End Try
	End Function


	Private Function CreateGenericRecordFromJson(jsonString As String) As GenericRecord
		If m_ParsedAvroSchema Is Nothing Then Throw New InvalidOperationException("No parsed AVRO schema is available")
		'Only a record schema can be encoded from a JSON object. Naming the
		'top-level type tells the integrator where to look.

		Dim localSchema As RecordSchema = TryCast(m_ParsedAvroSchema, RecordSchema)
		' A top-level string schema, for example, reports "top level is string".
		If localSchema Is Nothing Then Throw New InvalidOperationException($"The schema's top level is {m_ParsedAvroSchema.Tag.ToString.ToLowerInvariant}, but only a record can be encoded")

		Try
			'Convert JSON to JObject
			Dim jsonLength = jsonString.Length
			Dim jsonObject As JObject
			Using jsonReader As New JsonTextReader(New StringReader(jsonString))
				jsonReader.DateParseHandling = DateParseHandling.None
				jsonObject = JObject.Load(jsonReader)
			End Using

			Return ConvertJsonObjectToRecord(jsonObject, localSchema)
		Catch localEx As Exception
			Throw
		End Try
	End Function


	Private Function ConvertJsonObjectToRecord(jsonObj As JObject, recordSchema As RecordSchema) As GenericRecord
		Try
			Dim outRecord = New GenericRecord(recordSchema)

			For Each localField In recordSchema.Fields
				Try
					'Look up the field by name
					Dim fieldName = localField.Name
					' An absent key yields Nothing, which is handled like JSON null. No schema
					' default is consulted here.
					Dim jsonToken = jsonObj(fieldName)

					'Convert the field value
					Dim avroValue = ConvertJsonValueToAvro(jsonToken, localField.Schema, fieldName)

					'Add to record
					outRecord.Add(fieldName, avroValue)
				Catch ex As Exception
					' Each record level adds one wrapper with exactly this wording.
					' DescribeAvroEncodeException reads the field path back out of it.
					Throw New Exception($"Failed to process field '{localField.Name}'", ex)
				End Try
			Next

			Return outRecord

		Catch localEx As Exception
			Throw
		End Try
	End Function


	Private Function ConvertJsonValueToAvro(jsonToken As JToken, schema As Schema, fieldName As String) As Object
		Try
			'Missing field or any null (JTokenType.Null, or JSON null for union) case
			If jsonToken Is Nothing OrElse jsonToken.Type = JTokenType.Null Then
				If schema.Tag = Avro.Schema.Type.Union Then
					Return Nothing
				ElseIf schema.Tag = Avro.Schema.Type.Null Then
					Return Nothing
				Else
					Throw New Exception($"the value is null, but the schema type is {schema.Tag.ToString.ToLowerInvariant}, which does not allow null (use a union with ""null"")")
				End If
			End If

			Select Case schema.Tag
				Case Avro.Schema.Type.Null
					Return Nothing

				Case Avro.Schema.Type.Boolean
					Return jsonToken.ToObject(Of Boolean)()

				Case Avro.Schema.Type.Int
					Return jsonToken.ToObject(Of Integer)()

				Case Avro.Schema.Type.Long
					Return jsonToken.ToObject(Of Long)()

				Case Avro.Schema.Type.Float
					Return jsonToken.ToObject(Of Single)()

				Case Avro.Schema.Type.Double
					Return jsonToken.ToObject(Of Double)()

				Case Avro.Schema.Type.String
					Return jsonToken.ToObject(Of String)()

				Case Avro.Schema.Type.Bytes
					Return ConvertJsonToBytes(jsonToken)

				Case Avro.Schema.Type.Enumeration
					Dim enumSchema = CType(schema, EnumSchema)
					Dim enumValue = jsonToken.ToObject(Of String)()
					Return New GenericEnum(enumSchema, enumValue)

				Case Avro.Schema.Type.Logical
					Return ConvertLogicalType(jsonToken, schema, fieldName)

				Case Avro.Schema.Type.Array
					Return ConvertJsonArrayToAvro(jsonToken, CType(schema, ArraySchema), fieldName)

				Case Avro.Schema.Type.Map
					Return ConvertJsonMapToAvro(jsonToken, CType(schema, MapSchema), fieldName)

				Case Avro.Schema.Type.Record
					' A non-object value for a record becomes Nothing rather than an exception.
					If jsonToken.Type = JTokenType.Object Then
						Return ConvertJsonObjectToRecord(CType(jsonToken, JObject), CType(schema, RecordSchema))
					Else
						Return Nothing
					End If

				Case Avro.Schema.Type.Union
					Return ConvertJsonUnionToAvro(jsonToken, CType(schema, UnionSchema), fieldName)

				Case Else
					Return Nothing
			End Select

		Catch localEx As Exception
			Throw
		End Try
	End Function


	Private Function ConvertJsonArrayToAvro(jsonToken As JToken, arraySchema As ArraySchema, fieldName As String) As Object
		If jsonToken Is Nothing OrElse jsonToken.Type <> JTokenType.Array Then
			' A missing or non-array value becomes an empty typed array rather than an error.
			Return Array.CreateInstance(GetArrayElementType(arraySchema.ItemSchema), 0)
		End If

		Dim jsonArray = CType(jsonToken, JArray)

		' Determine the Avro array element type
		Dim elementType = GetArrayElementType(arraySchema.ItemSchema)

		' A List of the element type is built by reflection so that it can be copied into a typed
		' Array. Any converted item not assignable to that type makes Add throw, and the field
		' fails.
		Dim values As IList = Activator.CreateInstance(GetType(List(Of )).MakeGenericType(elementType))

		For Each jsonItem In jsonArray
			Dim convertedValue = ConvertJsonValueToAvro(jsonItem, arraySchema.ItemSchema, $"{fieldName}[]")
			values.Add(convertedValue)
		Next

		' Convert to the target array type
		Dim result = Array.CreateInstance(elementType, values.Count)
		values.CopyTo(result, 0)
		Return result
	End Function

	Private Function GetArrayElementType(schema As Schema) As Type
		Select Case schema.Tag
			Case Avro.Schema.Type.Boolean
				Return GetType(Boolean)
			Case Avro.Schema.Type.Int
				Return GetType(Integer)
			Case Avro.Schema.Type.Long
				Return GetType(Long)
			Case Avro.Schema.Type.Float
				Return GetType(Single)
			Case Avro.Schema.Type.Double
				Return GetType(Double)
			Case Avro.Schema.Type.String
				Return GetType(String)
			Case Avro.Schema.Type.Bytes
				Return GetType(Byte())
			Case Avro.Schema.Type.Record
				Return GetType(GenericRecord)
			Case Avro.Schema.Type.Enumeration
				Return GetType(String)
			Case Avro.Schema.Type.Array
				Return GetType(Array)
			Case Avro.Schema.Type.Map
				Return GetType(Dictionary(Of String, Object))
			Case Avro.Schema.Type.Union
				Return GetType(Object)
			Case Avro.Schema.Type.Logical
				Dim logicalSchema = CType(schema, LogicalSchema)
				Return GetArrayElementType(logicalSchema.BaseSchema)
			Case Else
				Return GetType(Object)
		End Select
	End Function


	Private Function ConvertJsonMapToAvro(jsonToken As JToken, mapSchema As MapSchema, fieldName As String) As Object
		Dim result As New Dictionary(Of String, Object)

		' Handle null or non-object case
		If jsonToken Is Nothing OrElse jsonToken.Type <> JTokenType.Object Then
			Return result ' Return empty map
		End If

		Dim jsonObject = CType(jsonToken, JObject)

		' Property names in a JObject are unique, so Add never meets a duplicate key.
		For Each prop In jsonObject.Properties()
			Dim convertedValue = ConvertJsonValueToAvro(prop.Value, mapSchema.ValueSchema, $"{fieldName}.{prop.Name}")
			result.Add(prop.Name, convertedValue)
		Next

		Return result
	End Function


	Private Function ConvertJsonUnionToAvro(jsonToken As JToken, unionSchema As UnionSchema, fieldName As String) As Object
		' JSON null or a missing value takes the null branch without looking at the member order.
		If jsonToken Is Nothing OrElse jsonToken.Type = JTokenType.Null Then
			Return Nothing
		End If

		'We prefer to bucket all numeric types in the union schema in case we have to convert the value
		'if the union schema does not match exactly what we have
		Dim int_doub As New List(Of Schema)
		Dim string_int_long_enum As New List(Of Schema)

		'The gather bit
		Dim candidates As New List(Of Schema)
		For Each memberSchema In unionSchema.Schemas
			If memberSchema.Tag <> Avro.Schema.Type.Null Then
				Dim isCompatible As Boolean = False
				'Now we gather a list of compatible types.
				'We start with matching the type of the incoming data to what
				'schema might suggest. If not, we move on to the more generic comparisons
				Select Case jsonToken.Type
					Case JTokenType.Integer
						If memberSchema.Tag = Avro.Schema.Type.Long OrElse memberSchema.Tag = Avro.Schema.Type.Int Then
							isCompatible = True
						ElseIf memberSchema.Tag = Avro.Schema.Type.Double OrElse memberSchema.Tag = Avro.Schema.Type.Float Then
							string_int_long_enum.Add(memberSchema)
						End If
					Case JTokenType.Float
						If memberSchema.Tag = Avro.Schema.Type.Double Then
							int_doub.Add(memberSchema)
						ElseIf memberSchema.Tag = Avro.Schema.Type.Float Then
							isCompatible = True
						ElseIf memberSchema.Tag = Avro.Schema.Type.Long OrElse memberSchema.Tag = Avro.Schema.Type.Int Then
							string_int_long_enum.Add(memberSchema)
						End If
					Case JTokenType.Boolean
						If memberSchema.Tag = Avro.Schema.Type.Boolean Then
							isCompatible = True
						End If
					Case JTokenType.String
						If memberSchema.Tag = Avro.Schema.Type.String Then
							isCompatible = True
						ElseIf memberSchema.Tag = Avro.Schema.Type.Enumeration Then
							string_int_long_enum.Add(memberSchema)
						End If
					Case JTokenType.Array
						If memberSchema.Tag = Avro.Schema.Type.Array Then
							isCompatible = True
						End If
					Case JTokenType.Object
						'handle union of record
						If memberSchema.Tag = Avro.Schema.Type.Record Then
							isCompatible = True
						ElseIf memberSchema.Tag = Avro.Schema.Type.Map Then
							string_int_long_enum.Add(memberSchema)
						End If
				End Select
				If isCompatible Then
					candidates.Add(memberSchema)
				End If
			End If
		Next

		' Add int_doub candidates first to guarantee they get tried first
		If int_doub.Count > 0 Then
			candidates.InsertRange(0, int_doub)
		End If
		' Add string_int_long candidates last if no other matches with a solid chance of success worked
		If string_int_long_enum.Count > 0 Then
			candidates.AddRange(string_int_long_enum)
		End If
		' Try to convert to each candidate type
		For Each memberSchema In candidates
			Try
				' The first member whose conversion does not throw wins. A conversion that returns
				' Nothing counts as a win too.
				Return ConvertJsonValueToAvro(jsonToken, memberSchema, fieldName)
			Catch localEx As Exception
				'Try the next type
			End Try
		Next
		'If we get here it is very likely the value does not fit in the union as though it is a value type
		'So we try the complex structures
		For Each memberSchema In unionSchema.Schemas
			If memberSchema.Tag <> Avro.Schema.Type.Null AndAlso Not candidates.Contains(memberSchema) Then
				Try
					Return ConvertJsonValueToAvro(jsonToken, memberSchema, fieldName)
				Catch ex As Exception
					'Try the next option
				End Try
			End If
		Next


		' When no member converts, Nothing is returned rather than an exception.
		Return Nothing
	End Function


	Private Function ConvertLogicalType(jsonToken As JToken, schema As Schema, fieldName As String) As Object
		Try
			Dim logicalSchema = TryCast(schema, LogicalSchema)

			Dim logicalType = If(logicalSchema?.LogicalTypeName, "unknown")
			Dim baseSchema = logicalSchema.BaseSchema

			'Handle common logical types
			If logicalType.Equals("timestamp-millis", StringComparison.OrdinalIgnoreCase) Then
				' The value is Unix epoch milliseconds, so 1500 gives a time 1.5 s after the
				' epoch, as a UTC DateTime.
				Dim timestampMs = jsonToken.ToObject(Of Long)()
				'Convert milliseconds to UTC DateTime
				Return DateTimeOffset.FromUnixTimeMilliseconds(timestampMs).UtcDateTime
			ElseIf logicalType.Equals("timestamp-micros", StringComparison.OrdinalIgnoreCase) Then
				Dim timestamp_microS = jsonToken.ToObject(Of Long)()
				'Convert microseconds to UTC DateTime
				Return DateTimeOffset.UnixEpoch.AddTicks(timestamp_microS * 10).UtcDateTime
			Else
				'For other logical types we convert to the underlying value
				Select Case baseSchema.Tag
					Case Avro.Schema.Type.Long
						Dim longValue = jsonToken.ToObject(Of Long)()
						Return longValue
					Case Avro.Schema.Type.Int
						Dim intValue = jsonToken.ToObject(Of Integer)()
						Return intValue
					Case Avro.Schema.Type.String
						Dim stringValue = jsonToken.ToObject(Of String)()
						Return stringValue
					Case Avro.Schema.Type.Bytes
						'Bytes logical types take the UTF-8 bytes of the text value
						Dim byteValue = jsonToken.ToObject(Of String)()
						' Unlike ConvertJsonToBytes, no base64 decoding is tried here; the text is
						' always taken as UTF-8.
						Return System.Text.Encoding.UTF8.GetBytes(byteValue)
					Case Else
						'For complex types we convert as usual
						Return ConvertJsonValueToAvro(jsonToken, baseSchema, fieldName)
				End Select
			End If

		Catch ex As Exception
			' Fallback for logical conversion errors
			Return jsonToken.ToObject(Of Long)()
		End Try
	End Function


	Private Function ConvertJsonToBytes(jsonToken As JToken) As Byte()
		If jsonToken Is Nothing OrElse jsonToken.Type = JTokenType.Null Then
			Return Nothing
		End If

		If jsonToken.Type = JTokenType.Bytes Then
			Return jsonToken.ToObject(Of Byte())()
		ElseIf jsonToken.Type = JTokenType.Array Then
			' Handle array of integers (byte values)
			Return jsonToken.ToObject(Of Byte())()
		Else
			' Try to handle base64 string or convert to UTF-8 bytes
			Dim stringValue = jsonToken.ToObject(Of String)()
			If stringValue Is Nothing Then
				Return Nothing
			End If

			'Try base64 decoding first
			Try
				' Text that happens to be valid base64 is decoded. "abcd" becomes 3 bytes, not the
				' 4 bytes of its UTF-8 form.
				Return Convert.FromBase64String(stringValue)
			Catch ex As FormatException
				'If not valid base64, convert to UTF-8 bytes
				Return System.Text.Encoding.UTF8.GetBytes(stringValue)
			End Try
		End If
	End Function


	'Decodes a consumed Kafka message value (byte array) to the text placed
	'into the topic's output column. Two schema encodings, each identified
	'by the first bytes of the payload, are decoded to the schema's JSON; a
	'value in neither is not AVRO, and is taken as the publisher's plain
	'text message.
	Private Function DecodeConsumedValue(ByVal messageBytes As Byte()) As String
		If messageBytes Is Nothing Then Return Nothing

		'Confluent wire format identifies the schema by a 32-bit registry ID
		If messageBytes.Length >= AVRO_WIRE_HEADER_LENGTH AndAlso messageBytes(0) = AVRO_WIRE_MAGIC_BYTE Then
			' The ID is big-endian. Bytes 00 00 00 01 2C give ID 300. A first ID byte of 0x80 or
			' above shifts into the sign bit and gives a negative ID, which ResolveConsumerSchema
			' rejects.
			Dim schemaId As Integer = (CInt(messageBytes(1)) << 24) Or (CInt(messageBytes(2)) << 16) Or
									  (CInt(messageBytes(3)) << 8) Or CInt(messageBytes(4))
			Dim avroJson As String = DecodeAvroWireFormat(messageBytes, schemaId)

			' When decoding fails, the bytes fall through to the single-object check and then to
			' plain text, so a non-AVRO payload that starts with a zero byte is still delivered.
			If avroJson IsNot Nothing Then Return avroJson
		End If

		'Single-object encoding, identified by its 2-byte magic and 8-byte fingerprint
		If messageBytes.Length >= AVRO_SINGLE_OBJECT_HEADER_LENGTH AndAlso messageBytes(0) = AVRO_SINGLE_OBJECT_MARKER_0 AndAlso messageBytes(1) = AVRO_SINGLE_OBJECT_MARKER_1 Then
			Dim avroJson As String = DecodeAvroSingleObject(messageBytes)

			If avroJson IsNot Nothing Then Return avroJson
		End If

		'Not AVRO in any of the encodings this driver decodes: the publisher wrote
		'plain text, so the value is taken literally
		Return System.Text.Encoding.UTF8.GetString(messageBytes)
	End Function


	'Decodes a Confluent wire format consumed message, a magic byte, a
	'4-byte schema ID and the AVRO datum, to the schema's JSON. Nothing is
	'returned when the schema cannot be resolved to something this driver
	'can read data with, or the datum is not data
	Private Function DecodeAvroWireFormat(ByVal messageBytes As Byte(), ByVal schemaId As Integer) As String
		Try
			Dim writerSchema As Schema = ResolveConsumerSchema(schemaId)
			If writerSchema Is Nothing Then Return Nothing

			Return ReadAvroDatum(messageBytes, AVRO_WIRE_HEADER_LENGTH, writerSchema)
		Catch localEx As Exception

			' Catches both resolution and datum-read failures, and logs them under the declared
			' ID.
			LogSchemaDecodeFailure($"A consumed message declaring schema ID {schemaId} could not be decoded: {localEx.Message}")
			Return Nothing
		End Try
	End Function


	'Decodes a single-object encoded consumed message to the schema's JSON.
	'Single-object encoding names the schema it was written with by
	'fingerprint rather than by a registry ID, so the message is read with
	'this driver's own schema when its fingerprint matches. Nothing is
	'returned when no match or no data can be had.
	Private Function DecodeAvroSingleObject(ByVal messageBytes As Byte()) As String
		' Resolution logs its own failures, so it stays outside this try.
		Dim writerSchema As Schema = ResolveSingleObjectSchema(messageBytes)
		If writerSchema Is Nothing Then Return Nothing

		Try
			Return ReadAvroDatum(messageBytes, AVRO_SINGLE_OBJECT_HEADER_LENGTH, writerSchema)
		Catch localEx As Exception

			LogSchemaDecodeFailure($"A consumed message carrying schema fingerprint {FingerprintHex(messageBytes, 2)} could not be decoded: {localEx.Message}")
			Return Nothing
		End Try
	End Function


	'The datum in consumed message bytes after the given header length,
	'read with the given writer schema and rendered as JSON
	Private Function ReadAvroDatum(ByVal messageBytes As Byte(), ByVal headerLength As Integer, ByVal writerSchema As Schema) As String
		' The writer schema is also used as the reader schema, so data is rendered exactly as it
		' was written, with no schema resolution.
		Dim reader As New GenericDatumReader(Of Object)(writerSchema, writerSchema)
		' The stream wraps the existing array from the header onward without copying it and cannot
		' be written to.
		Using memoryStream As New MemoryStream(messageBytes, headerLength, messageBytes.Length - headerLength, False)
			Dim decoder As New BinaryDecoder(memoryStream)
			Dim decodedData As Object = reader.Read(Nothing, decoder)

			'Convert the Avro data to a JSON string
			Dim jsonToken As JToken = ConvertAvroValueToJson(decodedData, writerSchema, "")
			' A datum decoded as Nothing, such as one written with a null schema, yields the text
			' "null".
			If jsonToken Is Nothing Then Return "null"
			Return jsonToken.ToString(Formatting.None)
		End Using
	End Function


	'Takes the schema a single-object encoded message is read with, or
	'Nothing with the failure logged. The message must carry the fingerprint
	'of this driver's own AVRO schema. The same one-shot latch the wire format
	'path uses keeps the log's attention on the first message that can not be
	'read rather than on every message that follows.
	Private Function ResolveSingleObjectSchema(ByVal messageBytes As Byte()) As Schema
		' The schema is read once, so the fingerprint that is compared and the schema that is
		' returned come from the same object.
		Dim expected As Schema = m_ParsedAvroSchema

		If expected Is Nothing Then
			LogSchemaDecodeFailure($"A consumed message carries schema fingerprint {FingerprintHex(messageBytes, 2)}, but this driver has no AVRO schema to read it with. Set Output Format to a schema that matches the publisher.")
			Return Nothing
		End If

		Dim expectedFingerprint As Byte() = LocalSchemaFingerprint(expected)
		If expectedFingerprint Is Nothing Then Return Nothing

		' The bytes are compared in the order they are stored on both sides, with no reordering.
		For offset As Integer = 0 To 7
			If messageBytes(2 + offset) <> expectedFingerprint(offset) Then
				LogSchemaDecodeFailure($"A consumed message was written with schema fingerprint {FingerprintHex(messageBytes, 2)}, but this driver's AVRO schema fingerprints as {FingerprintHex(expectedFingerprint, 0)}. The two schemas are not the same one.")
				Return Nothing
			End If
		Next

		' The recovery is logged once, when the first message decodes after a failure.
		If m_SystemErrorSchemaDecode Then
			m_SystemErrorSchemaDecode = False
			FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Schema Registry", 1, $"Consumed messages are being decoded again, schema fingerprint {FingerprintHex(expectedFingerprint, 0)}.", False, False, "")
		End If

		Return expected
	End Function

	'The fingerprint of a schema this channel holds, CRC-64-AVRO of its
	'normalized form, computed once against the schema that carried it
	Private Function LocalSchemaFingerprint(ByVal localSchema As Schema) As Byte()
		' The cache is keyed by object identity. Assigning a newly parsed schema, even from
		' identical text, computes the fingerprint again.
		If m_LocalFingerprint IsNot Nothing AndAlso ReferenceEquals(m_FingerprintedSchema, localSchema) Then Return m_LocalFingerprint
		Try
			Dim localBytes As Byte() = SchemaNormalization.ParsingFingerprint("CRC-64-AVRO", localSchema)
			'The single-object encoding requires an eight-byte fingerprint
			If localBytes Is Nothing OrElse localBytes.Length <> 8 Then Throw New InvalidOperationException("CRC-64-AVRO did not return the eight bytes the single-object encoding requires.")
			m_LocalFingerprint = localBytes
			m_FingerprintedSchema = localSchema
			Return localBytes
		Catch localEx As Exception
			LogSchemaDecodeFailure($"A consumed message is single-object encoded, but this driver's own AVRO schema could not be fingerprinted to compare against it: {localEx.Message}")
			Return Nothing
		End Try
	End Function

	'Eight bytes of a fingerprint rendered as hex, in the order they are
	'stored, starting at the given offset
	Private Shared Function FingerprintHex(ByVal localBytes As Byte(), ByVal localOffset As Integer) As String
		' Needs eight bytes from the offset. For messages, length 10 or more is guaranteed by the
		' check in DecodeConsumedValue.
		Return BitConverter.ToString(localBytes, localOffset, 8).Replace("-", "")
	End Function


	'Takes the schema with the given ID named by a consumed Kafka message,
	'from the cache or else from the consumer's schema registry. One consumer
	'reads messages from many topics, so it needs access to more than one
	'schema. Returns Nothing, with the failure logged, when the ID is not
	'valid, no registry is configured, the schema cannot be fetched or it
	'cannot be parsed.
	Private Function ResolveConsumerSchema(ByVal schemaId As Integer) As Schema
		' Zero and negative IDs are rejected before the cache or the registry is consulted.
		If schemaId <= 0 Then
			LogSchemaDecodeFailure($"A consumed message declared schema ID {schemaId}, which is not an ID any registry issues.")
			Return Nothing
		End If

		SyncLock m_ConsumerSchemaLock
			Dim cached As Schema = Nothing
			If m_ConsumerSchemaCache.TryGetValue(schemaId, cached) Then Return cached
		End SyncLock

		' The cache is checked before the registry settings, so schemas fetched earlier still
		' decode after the registry is disabled.
		If Not m_EnableSchemaRegistry Then
			LogSchemaDecodeFailure($"A consumed message is in Confluent wire format (schema ID {schemaId}) but this driver has no Schema Registry configured, so the schema cannot be looked up.")
			Return Nothing
		End If

		If String.IsNullOrWhiteSpace(ActiveSchemaRegistryUrl()) Then
			LogSchemaDecodeFailure($"A consumed message is in Confluent wire format (schema ID {schemaId}) but there is no address in {SiteRegistryLabel()}, so the schema cannot be looked up.")
			Return Nothing
		End If

		Dim schemaClient As KafkaSchemaRegistryClient = GetConsumerRegistryClient()
		If schemaClient Is Nothing Then Return Nothing

		' This blocks on the async fetch. Item1 is the schema text and Item2 is the failure
		' detail. A failed fetch is not cached, so the next message with this ID tries the
		' registry again.
		Dim fetch = schemaClient.GetSchemaAsync(schemaId).GetAwaiter().GetResult()
		If String.IsNullOrWhiteSpace(fetch.Item1) Then
			LogSchemaDecodeFailure($"Schema ID {schemaId} could not be fetched from {SiteRegistryLabel()} at {schemaClient.EndpointSummary}. {fetch.Item2}")
			Return Nothing
		End If

		Dim resolved As Schema
		Try
			resolved = Avro.Schema.Parse(fetch.Item1)
		Catch localEx As Exception
			LogSchemaDecodeFailure($"Schema ID {schemaId} was fetched from Schema Registry but could not be parsed: {localEx.Message}")
			Return Nothing
		End Try

		' The fetch above runs outside the lock, so two threads may fetch the same ID. The indexer
		' overwrites the entry instead of throwing on a duplicate key.
		SyncLock m_ConsumerSchemaLock
			m_ConsumerSchemaCache(schemaId) = resolved
		End SyncLock

		' The latch clears only after a fresh fetch. A cache hit at the top returns without
		' touching it.
		If m_SystemErrorSchemaDecode Then
			m_SystemErrorSchemaDecode = False
			FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Schema Registry", 1, $"Consumer resolved schema ID {schemaId}; AVRO messages are decoding again.", False, False, "")
		End If

		Return resolved
	End Function

End Class
