' Turns tag values into Kafka or MQTT payload strings. The default layout is JSON, either batched
' or one message per tag, and the ISA-95 Lite and custom Avro formats go through
' BuildSchemaBasedFormat. The per-tag and shared-topic helpers expand one tag into its primary id
' plus any extra ids from m_PublishExtraTagIds, then call FormatKafkaMessages or
' BuildDefaultBatchedFormat. Two members keep cached state: KafkaDefaultSchemaChanged keeps the
' last schema key, text and error so it reports only real changes. KafkaMappingUsesTagId keeps its
' scan result keyed by output format and mapping JSON.
Option Strict On
Option Explicit On
Option Infer On

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BrateRa

Partial Public Class ClassDriverInterfaceRuntime

	''' <summary>
	''' Nothing or an empty list gives an empty array. The topic only reaches the schema formats,
	''' through the options object; the default format ignores it.
	''' </summary>
	Private Function FormatKafkaMessages(tagValues As List(Of Object), Optional topic As String = Nothing) As String()
		If tagValues Is Nothing OrElse tagValues.Count = 0 Then
			Return Array.Empty(Of String)()
		End If
		' The options object exists only when a topic is given, so schema builders get Nothing
		' rather than an options object with a null topic.
		Dim messageOptions As SchemaMessageOptions
		If topic IsNot Nothing Then
			messageOptions = New SchemaMessageOptions()
			messageOptions.Topic = topic
		Else
			messageOptions = Nothing
		End If
		Dim options As SchemaMessageOptions = messageOptions
		Select Case m_OutputFormat
			Case ClassFENREVELProperties.KafkaOutputFormats.[Default]
				If m_BatchedMessages Then
					' A limit of 0 means unlimited. Otherwise the list is cut into chunks; for
					' example, 25 tags with a limit of 10 give slices 0-9, 10-19 and 20-24, where
					' the last count is Min(10, 25-20) = 5.
					Dim maxTags As Integer = PublishMaxTagsPerMessage()
					If maxTags = 0 OrElse tagValues.Count <= maxTags Then
						Return New String() {BuildDefaultBatchedFormat(tagValues)}
					End If
					Dim messages As New List(Of String)
					For startIndex As Integer = 0 To tagValues.Count - 1 Step maxTags
						messages.Add(BuildDefaultBatchedFormat(tagValues.GetRange(startIndex, Math.Min(maxTags, tagValues.Count - startIndex))))
					Next
					Return messages.ToArray()
				End If
				Return BuildDefaultUnbatchedFormat(tagValues)
			Case ClassFENREVELProperties.KafkaOutputFormats.ISA_y_95_x_Lite
				Dim schemaManager As KafkaSchemaManager = KafkaSchemaManager.Instance
				Return BuildSchemaBasedFormat(tagValues, Nothing, schemaManager.ISA95FieldMappings, False, options)
			Case ClassFENREVELProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema
				Return BuildSchemaBasedFormat(tagValues, m_AvroSchema, m_AvroSchemaMap, False, options)
		End Select
		' Any format not matched above falls back to a single batched default message.
		Return New String() {BuildDefaultBatchedFormat(tagValues)}
	End Function

	''' <summary>
	''' True only for a Kafka or MQTT driver with a non-default output format.
	''' </summary>
	Private Function UsesSchemaOutputFormat() As Boolean
		Return (m_Driver = DriverTypes.Kafka OrElse m_Driver = DriverTypes.MQTT) AndAlso m_OutputFormat <> ClassFENREVELProperties.KafkaOutputFormats.[Default]
	End Function

	''' <summary>
	''' Kafka always uses the output-format messages; MQTT uses them only with a schema format.
	''' </summary>
	Private Function UsesOutputFormatMessages() As Boolean
		Return m_Driver = DriverTypes.Kafka OrElse UsesSchemaOutputFormat()
	End Function

	''' <summary>
	''' A key is built only for the default format when Kafka forces Avro binary without a registry;
	''' in every other case the key is empty and the cached schema text becomes empty. The fields
	''' are joined with a null character so that adjacent values cannot run together into the same
	''' key. The method returns True only when the key differs and the regenerated text or error
	''' also differs, and it stores whichever values changed.
	''' </summary>
	Private Function KafkaDefaultSchemaChanged() As Boolean
		Dim schemaKey As String = ""
		Dim forcedAvroWithoutRegistry As Boolean = m_Driver = DriverTypes.Kafka AndAlso m_Kafka_ForceAvroBinary AndAlso Not m_Kafka_EnableSchemaRegistry
		If m_OutputFormat = ClassFENREVELProperties.KafkaOutputFormats.[Default] Then
			If forcedAvroWithoutRegistry Then
				schemaKey = String.Join(vbNullChar, New String() {If(m_Publish_All_Tags_As_One_Topic, "1", "0"), If(m_Kafka_EnableSchemaRegistry, "1", "0"), m_Publish_Values_Id, m_Publish_Tag_Id, m_Publish_Value_Id, If(m_Publish_Include_Quality, "1", "0"), m_Publish_Quality_Id, If(KafkaPerTagPayloadTimestamp(), "1", "0"), m_Publish_Payload_Timestamp_Id, If(m_Publish_Include_Timestamp, "1", "0"), m_Publish_Timestamp_Id})
			End If
		End If
		' If the key is unchanged, the schema is not regenerated.
		If schemaKey = m_KafkaDefaultSchemaKey Then
			Return False
		End If
		m_KafkaDefaultSchemaKey = schemaKey
		Dim schemaError As String = ""
		Dim schemaText As String = ""
		If schemaKey <> "" Then
			schemaText = KafkaDefaultSchema.ForDriver(m_Publish_All_Tags_As_One_Topic, m_Kafka_EnableSchemaRegistry, m_Publish_Values_Id, m_Publish_Tag_Id, m_Publish_Value_Id, m_Publish_Include_Quality, m_Publish_Quality_Id, KafkaPerTagPayloadTimestamp(), m_Publish_Payload_Timestamp_Id, m_Publish_Include_Timestamp, m_Publish_Timestamp_Id, schemaError)
		End If
		' A new key that yields the same text and error still counts as no change, although the
		' new key has already been stored.
		If schemaText = m_KafkaDefaultSchemaText AndAlso schemaError = m_KafkaDefaultSchemaError Then
			Return False
		End If
		m_KafkaDefaultSchemaText = schemaText
		m_KafkaDefaultSchemaError = schemaError
		Return True
	End Function

	''' <summary>
	''' Avro is used for Kafka when either the registry or forced binary is on.
	''' </summary>
	Private Function KafkaAvroWanted() As Boolean
		Return m_Driver = DriverTypes.Kafka AndAlso (m_Kafka_EnableSchemaRegistry OrElse m_Kafka_ForceAvroBinary)
	End Function

	''' <summary>
	''' A timestamp is added to each value only when both payload-timestamp flags are set.
	''' </summary>
	Private Function KafkaPerTagPayloadTimestamp() As Boolean
		Return m_Publish_Include_Payload_Timestamp AndAlso m_Publish_Include_Payload_Timestamp_In_Each_Value
	End Function

	''' <summary>
	''' Wraps one tag in a list and returns the first formatted message. Nothing is returned for a
	''' Nothing tag or when no message is produced.
	''' </summary>
	Private Function FormatKafkaMessageForTag(tagValue As ClassClientTagData, Optional topic As String = Nothing) As String
		If tagValue Is Nothing Then
			Return Nothing
		End If
		Dim singleTagValues As New List(Of Object) From {tagValue}
		Dim messages As String() = FormatKafkaMessages(singleTagValues, topic)
		If messages Is Nothing OrElse messages.Length = 0 Then
			Return Nothing
		End If
		Return messages(0)
	End Function

	''' <summary>
	''' Extra ids apply only to the Kafka and MQTT drivers. The list found in the lookup is returned
	''' as is, not copied, and Nothing means there are no extras.
	''' </summary>
	Private Function ExtraPublishIds(tagName As String) As List(Of String)
		If (m_Driver <> DriverTypes.Kafka AndAlso m_Driver <> DriverTypes.MQTT) OrElse tagName Is Nothing Then
			Return Nothing
		End If
		Dim extraIds As List(Of String) = Nothing
		If m_PublishExtraTagIds.TryGetValue(tagName, extraIds) Then
			Return extraIds
		End If
		Return Nothing
	End Function

	''' <summary>
	''' The primary id comes first, followed by any extras. For example, tagId "A" with extras
	''' {"B","C"} gives {"A","B","C"}, as a new list the caller may change.
	''' </summary>
	Private Function PublishIdsOf(tagName As String, tagId As String) As List(Of String)
		Dim publishIds As New List(Of String) From {tagId}
		Dim extraIds As List(Of String) = ExtraPublishIds(tagName)
		If extraIds IsNot Nothing Then
			publishIds.AddRange(extraIds)
		End If
		Return publishIds
	End Function

	''' <summary>
	''' The default format always returns True. For mapping formats, the method scans the JSON array
	''' for a tag-property mapping of TagID, or a custom-format pattern with a tagid or tagidpart
	''' part. A topic part is recorded separately and counts only when orTopic is True.
	''' </summary>
	Private Function KafkaMappingUsesTagId(Optional orTopic As Boolean = False) As Boolean
		Dim mappingJson As String
		Select Case m_OutputFormat
			Case ClassFENREVELProperties.KafkaOutputFormats.ISA_y_95_x_Lite
				mappingJson = KafkaSchemaManager.Instance.ISA95FieldMappings
			Case ClassFENREVELProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema
				mappingJson = m_AvroSchemaMap
			Case Else
				Return True
		End Select
		' The cached answer is reused only if the same format and exactly the same mapping JSON
		' (ordinal comparison) were scanned before.
		If m_KafkaTagIdMappingIsChecked AndAlso m_KafkaTagIdMappingCheckedFormat = m_OutputFormat AndAlso String.Equals(m_KafkaTagIdMappingCheckedJson, mappingJson, StringComparison.Ordinal) Then
			Return m_KafkaTagIdMappingIsUsed OrElse (orTopic AndAlso m_KafkaTopicMappingIsUsed)
		End If
		Dim usesTagId As Boolean = False
		Dim usesTopic As Boolean = False
		If Not String.IsNullOrWhiteSpace(mappingJson) Then
			' A parse or shape error is swallowed; any flags already set before the failure are
			' kept as the result.
			Try
				For Each mappingToken As JToken In JArray.Parse(mappingJson)
					Dim mapping As JObject = TryCast(mappingToken, JObject)
					If mapping IsNot Nothing Then
						Dim source As String = mapping.Value(Of String)("source")
						If source = "tag-property" AndAlso mapping.Value(Of String)("tagProperty") = "TagID" Then
							usesTagId = True
						ElseIf source = "custom-format" Then
							Dim patternValue As JValue = TryCast(mapping("pattern"), JValue)
							For Each part As MessageFormatPattern.Part In MessageFormatPattern.Parse(patternValue?.Value?.ToString()).Parts
								If part.Name = "tagid" OrElse part.Name = "tagidpart" Then
									usesTagId = True
								End If
								If part.Name = "topic" Then
									usesTopic = True
								End If
							Next
						End If
					End If
				Next
			Catch ex As Exception
			End Try
		End If
		' The result is cached even after a failed parse, so the same invalid JSON is not parsed
		' again on each call.
		m_KafkaTagIdMappingCheckedFormat = m_OutputFormat
		m_KafkaTagIdMappingCheckedJson = mappingJson
		m_KafkaTagIdMappingIsUsed = usesTagId
		m_KafkaTopicMappingIsUsed = usesTopic
		m_KafkaTagIdMappingIsChecked = True
		Return usesTagId OrElse (orTopic AndAlso usesTopic)
	End Function

	''' <summary>
	''' The default format adds copies renamed to each publish id, and for Kafka each copy is routed
	''' through the topic pattern. Other formats add the original tag once. Entries for extra ids
	''' are added only when the mapping or the topic pattern reads the tag id; otherwise no entries
	''' are added for them.
	''' </summary>
	Private Sub AddKafkaSharedTopicValues(tagValuesList As List(Of Object), tagValue As ClassClientTagData, tagId As String)
		Dim isDefaultFormat As Boolean = m_OutputFormat = ClassFENREVELProperties.KafkaOutputFormats.[Default]
		Dim topicState As PublishTopicState = If(m_Driver = DriverTypes.Kafka, PublishTopicPatternState(), Nothing)
		If isDefaultFormat Then
			AddKafkaDefaultEntry(tagValuesList, tagValue, tagId, topicState)
		Else
			tagValuesList.Add(tagValue)
		End If
		Dim extraIds As List(Of String) = ExtraPublishIds(tagValue.TagName)
		If extraIds IsNot Nothing Then
			If isDefaultFormat Then
				For Each extraId As String In extraIds
					AddKafkaDefaultEntry(tagValuesList, tagValue, extraId, topicState)
				Next
			ElseIf KafkaMappingUsesTagId(False) OrElse PublishTopicReadsTagId() Then
				For Each extraId As String In extraIds
					tagValuesList.Add(New ClassKafkaPublishTagData(tagValue, extraId, Nothing))
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Copies value, quality, timestamp and OPC quality under the publish id. With no topic state
	''' the copy is added directly; otherwise the topic is worked out from the original tag and the
	''' id, and the entry is dropped when that topic is Nothing.
	''' </summary>
	Private Sub AddKafkaDefaultEntry(tagValuesList As List(Of Object), tagValue As ClassClientTagData, tagId As String, state As PublishTopicState)
		Dim entry As New ClassClientTagData(tagId, tagValue.Value, tagValue.Quality, tagValue.TimeStamp, tagValue.OPCQuality)
		If state Is Nothing Then
			tagValuesList.Add(entry)
			Return
		End If
		Dim topic As String = PublishTopicFor(state, tagValue, tagId)
		If topic IsNot Nothing Then
			tagValuesList.Add(New ClassKafkaPublishTagData(entry, tagId, topic))
		End If
	End Sub

	''' <summary>
	''' The tag id is passed as the topic for the primary payload. Extra ids reuse that same payload
	''' unless the mapping reads the tag id or topic; in that case each extra id is formatted again
	''' through a wrapper that carries it. Payloads that come back as Nothing are skipped.
	''' </summary>
	Private Sub AddKafkaPerTagSchemaMessages(topicsToPublish As List(Of Object), tagValue As ClassClientTagData, tagId As String)
		Dim payload As String = FormatKafkaMessageForTag(tagValue, tagId)
		If payload IsNot Nothing Then
			topicsToPublish.Add(New ClassTopicToPublish(tagId, payload))
		End If
		Dim extraIds As List(Of String) = ExtraPublishIds(tagValue.TagName)
		Dim usesTagId As Boolean
		If extraIds IsNot Nothing Then
			usesTagId = KafkaMappingUsesTagId(True)
			For Each extraId As String In extraIds
				Dim extraPayload As String = If(usesTagId, FormatKafkaMessageForTag(New ClassKafkaPublishTagData(tagValue, extraId, Nothing), extraId), payload)
				If extraPayload IsNot Nothing Then
					topicsToPublish.Add(New ClassTopicToPublish(extraId, extraPayload))
				End If
			Next
		End If
	End Sub

	Private Function KafkaDefaultWithRegistry() As Boolean
		Return m_Driver = DriverTypes.Kafka AndAlso m_OutputFormat = ClassFENREVELProperties.KafkaOutputFormats.[Default] AndAlso m_Kafka_EnableSchemaRegistry
	End Function

	''' <summary>
	''' Each publish id gets its own single-entry message in the batched layout, using the id as the
	''' tag name, whatever the batching setting is.
	''' </summary>
	Private Sub AddKafkaDefaultPerTagMessages(topicsToPublish As List(Of Object), tagValue As ClassClientTagData, tagId As String)
		For Each publishId As String In PublishIdsOf(tagValue.TagName, tagId)
			Dim singleTagValues As New List(Of Object) From {New ClassClientTagData(publishId, tagValue.Value, tagValue.Quality, tagValue.TimeStamp, tagValue.OPCQuality)}
			topicsToPublish.Add(New ClassTopicToPublish(publishId, BuildDefaultBatchedFormat(singleTagValues)))
		Next
	End Sub

	''' <summary>
	''' The same payload is queued under the primary id and under each extra id.
	''' </summary>
	Private Sub AddPerTagTopic(topicsToPublish As List(Of Object), tagName As String, tagId As String, payload As String)
		topicsToPublish.Add(New ClassTopicToPublish(tagId, payload))
		Dim extraIds As List(Of String) = ExtraPublishIds(tagName)
		If extraIds IsNot Nothing Then
			For Each extraId As String In extraIds
				topicsToPublish.Add(New ClassTopicToPublish(extraId, payload))
			Next
		End If
	End Sub

	''' <summary>
	''' Builds one JSON object whose values-array property holds an object for each tag. With the
	''' registry on, fixed field names replace the configured ones, and quality and timestamp are
	''' always written. Each item must be a ClassClientTagData or derived type, or DirectCast
	''' throws.
	''' </summary>
	Private Function BuildDefaultBatchedFormat(tagValues As List(Of Object)) As String
		Dim message As New JObject()
		Dim valuesArray As New JArray()
		Dim useRegistry As Boolean = m_Kafka_EnableSchemaRegistry
		Dim tagIdName As String = If(useRegistry, "id", m_Publish_Tag_Id)
		Dim valueName As String = If(useRegistry, "value", m_Publish_Value_Id)
		Dim qualityName As String = If(useRegistry, "quality", m_Publish_Quality_Id)
		Dim timestampName As String = If(useRegistry, "timestamp", m_Publish_Timestamp_Id)
		Dim valuesName As String = If(useRegistry, "values", m_Publish_Values_Id)
		For Each tagValue As Object In tagValues
			Dim tagData As ClassClientTagData = DirectCast(tagValue, ClassClientTagData)
			Dim tagObject As New JObject()
			' Multiple ids split the tag name on "|" and pair the parts with the configured ids by
			' position. For example, "Line1|Pump3" with three ids gives "Line1", "Pump3" and "".
			' Parts beyond the id count are dropped. A name with no pipe is written under every
			' id, and an empty name writes no id at all.
			If Not useRegistry AndAlso m_Multiple_Publish_Tag_Ids Then
				If tagData.TagName <> "" Then
					If tagData.TagName.Contains("|") Then
						Dim tagNameParts As List(Of String) = tagData.TagName.Split("|"c).ToList()
						Dim partIndex As Integer = 0
						For Each publishTagId As String In m_ListOfPublish_Tag_Ids
							Dim partValue As String = ""
							If partIndex < tagNameParts.Count Then
								partValue = tagNameParts(partIndex)
							End If
							Dim partProperty As New JProperty(publishTagId, partValue)
							tagObject.Add(partProperty)
							partIndex += 1
						Next
					Else
						For Each publishTagId As String In m_ListOfPublish_Tag_Ids
							Dim idProperty As New JProperty(publishTagId, tagData.TagName)
							tagObject.Add(idProperty)
						Next
					End If
				End If
			Else
				Dim tagIdProperty As New JProperty(tagIdName, tagData.TagName)
				tagObject.Add(tagIdProperty)
			End If
			' The value is written only when Quality is True; bad quality writes a JSON null under
			' the value name.
			If tagData.Quality Then
				Dim valueProperty As New JProperty(valueName, New JValue(tagData.Value))
				tagObject.Add(valueProperty)
			Else
				Dim nullValueProperty As New JProperty(valueName, Nothing)
				tagObject.Add(nullValueProperty)
			End If
			If useRegistry OrElse m_Publish_Include_Quality Then
				Dim qualityProperty As New JProperty(qualityName, tagData.Quality)
				tagObject.Add(qualityProperty)
			End If
			If useRegistry OrElse m_Publish_Include_Timestamp Then
				Dim timestampProperty As JProperty = Nothing
				' A timestamp type not listed here leaves the property Nothing, and the check
				' below then skips it.
				Select Case m_Publish_Timestamp_Type
					Case ClassFENREVELProperties.TimestampTypes.Custom
						timestampProperty = New JProperty(timestampName, tagData.TimeStamp.ToString(m_Publish_Timestamp_Format))
					Case ClassFENREVELProperties.TimestampTypes.ISO_x_8601
						timestampProperty = New JProperty(timestampName, FormatISO8601Timestamp(tagData.TimeStamp))
					Case ClassFENREVELProperties.TimestampTypes.Ticks
						' Ticks are 100-nanosecond units counted from 0001-01-01, written as they
						' are, without converting the Kind.
						timestampProperty = New JProperty(timestampName, tagData.TimeStamp.Ticks)
					Case ClassFENREVELProperties.TimestampTypes.Unix
						Dim sinceEpoch As TimeSpan
						' Local and Unspecified stamps are converted with ToUniversalTime before
						' subtracting FENREVELTime.dt1970. TotalSeconds is a Double, so fractions
						' remain; a stamp 1.5 s after gives 1.5.
						If tagData.TimeStamp.Kind <> DateTimeKind.Utc Then
							sinceEpoch = tagData.TimeStamp.ToUniversalTime().Subtract(FENREVELTime.dt1970)
						Else
							sinceEpoch = tagData.TimeStamp.Subtract(FENREVELTime.dt1970)
						End If
						timestampProperty = New JProperty(timestampName, sinceEpoch.TotalSeconds)
					' Same conversion as the Unix case, but in milliseconds as a Double; a stamp
					' 1.5 s after the epoch gives 1500.
					Case ClassFENREVELProperties.TimestampTypes.Unix_x_ms
						Dim sinceEpochMs As TimeSpan
						If tagData.TimeStamp.Kind <> DateTimeKind.Utc Then
							sinceEpochMs = tagData.TimeStamp.ToUniversalTime().Subtract(FENREVELTime.dt1970)
						Else
							sinceEpochMs = tagData.TimeStamp.Subtract(FENREVELTime.dt1970)
						End If
						timestampProperty = New JProperty(timestampName, sinceEpochMs.TotalMilliseconds)
				End Select
				If timestampProperty IsNot Nothing Then
					tagObject.Add(timestampProperty)
				End If
			End If
			valuesArray.Add(tagObject)
		Next
		message.Add(valuesName, valuesArray)
		' Newtonsoft's JToken.ToString writes indented JSON.
		Return message.ToString()
	End Function

	''' <summary>
	''' Uses the same per-tag object layout as the batched builder, but each tag gets its own
	''' message whose values array holds only that one object. The output keeps the input order,
	''' with one string per tag.
	''' </summary>
	Private Function BuildDefaultUnbatchedFormat(tagValues As List(Of Object)) As String()
		Dim messages As New List(Of String)
		Dim useRegistry As Boolean = m_Kafka_EnableSchemaRegistry
		Dim tagIdName As String = If(useRegistry, "id", m_Publish_Tag_Id)
		Dim valueName As String = If(useRegistry, "value", m_Publish_Value_Id)
		Dim qualityName As String = If(useRegistry, "quality", m_Publish_Quality_Id)
		Dim timestampName As String = If(useRegistry, "timestamp", m_Publish_Timestamp_Id)
		Dim valuesName As String = If(useRegistry, "values", m_Publish_Values_Id)
		For Each tagValue As Object In tagValues
			Dim message As New JObject()
			Dim valuesArray As New JArray()
			Dim tagData As ClassClientTagData = DirectCast(tagValue, ClassClientTagData)
			Dim tagObject As New JObject()
			If Not useRegistry AndAlso m_Multiple_Publish_Tag_Ids Then
				If tagData.TagName <> "" Then
					If tagData.TagName.Contains("|") Then
						Dim tagNameParts As List(Of String) = tagData.TagName.Split("|"c).ToList()
						Dim partIndex As Integer = 0
						For Each publishTagId As String In m_ListOfPublish_Tag_Ids
							Dim partValue As String = ""
							If partIndex < tagNameParts.Count Then
								partValue = tagNameParts(partIndex)
							End If
							Dim partProperty As New JProperty(publishTagId, partValue)
							tagObject.Add(partProperty)
							partIndex += 1
						Next
					Else
						For Each publishTagId As String In m_ListOfPublish_Tag_Ids
							Dim idProperty As New JProperty(publishTagId, tagData.TagName)
							tagObject.Add(idProperty)
						Next
					End If
				End If
			Else
				Dim tagIdProperty As New JProperty(tagIdName, tagData.TagName)
				tagObject.Add(tagIdProperty)
			End If
			If tagData.Quality Then
				Dim valueProperty As New JProperty(valueName, New JValue(tagData.Value))
				tagObject.Add(valueProperty)
			Else
				Dim nullValueProperty As New JProperty(valueName, Nothing)
				tagObject.Add(nullValueProperty)
			End If
			If useRegistry OrElse m_Publish_Include_Quality Then
				Dim qualityProperty As New JProperty(qualityName, tagData.Quality)
				tagObject.Add(qualityProperty)
			End If
			If useRegistry OrElse m_Publish_Include_Timestamp Then
				Dim timestampProperty As JProperty = Nothing
				Select Case m_Publish_Timestamp_Type
					Case ClassFENREVELProperties.TimestampTypes.Custom
						timestampProperty = New JProperty(timestampName, tagData.TimeStamp.ToString(m_Publish_Timestamp_Format))
					Case ClassFENREVELProperties.TimestampTypes.ISO_x_8601
						timestampProperty = New JProperty(timestampName, FormatISO8601Timestamp(tagData.TimeStamp))
					Case ClassFENREVELProperties.TimestampTypes.Ticks
						timestampProperty = New JProperty(timestampName, tagData.TimeStamp.Ticks)
					Case ClassFENREVELProperties.TimestampTypes.Unix
						Dim sinceEpoch As TimeSpan
						If tagData.TimeStamp.Kind <> DateTimeKind.Utc Then
							sinceEpoch = tagData.TimeStamp.ToUniversalTime().Subtract(FENREVELTime.dt1970)
						Else
							sinceEpoch = tagData.TimeStamp.Subtract(FENREVELTime.dt1970)
						End If
						timestampProperty = New JProperty(timestampName, sinceEpoch.TotalSeconds)
					Case ClassFENREVELProperties.TimestampTypes.Unix_x_ms
						Dim sinceEpochMs As TimeSpan
						If tagData.TimeStamp.Kind <> DateTimeKind.Utc Then
							sinceEpochMs = tagData.TimeStamp.ToUniversalTime().Subtract(FENREVELTime.dt1970)
						Else
							sinceEpochMs = tagData.TimeStamp.Subtract(FENREVELTime.dt1970)
						End If
						timestampProperty = New JProperty(timestampName, sinceEpochMs.TotalMilliseconds)
				End Select
				If timestampProperty IsNot Nothing Then
					tagObject.Add(timestampProperty)
				End If
			End If
			valuesArray.Add(tagObject)
			' A new message and array are created on each pass, so every message holds only the
			' current tag.
			message.Add(valuesName, valuesArray)
			messages.Add(message.ToString())
		Next
		Return messages.ToArray()
	End Function
End Class
