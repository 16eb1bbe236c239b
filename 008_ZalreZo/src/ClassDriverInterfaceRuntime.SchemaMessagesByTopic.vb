Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports EvviRen
Imports BrilaRel

Partial Public Class ClassDriverInterfaceRuntime

#Region "Publish Topic pattern"

    ''' <summary>
    ''' Hint for a topic pattern whose '{tagId}' part gave a tag no usable topic
    ''' </summary>
    Private Shared Function KafkaTopicIdHint(pattern As PublishTopicPattern) As String
        For Each p As MessageFormatPattern.Part In pattern.Parts
            ' The ordinal StartsWith is case sensitive and also matches names that extend "tagid",
            ' such as "tagidpart".
            If p.Name IsNot Nothing AndAlso p.Name.StartsWith("tagid", StringComparison.Ordinal) Then
                Return "Topics built from {tagId} and text Kafka allows always work: give the tag an Id in Tags To Publish made only of letters, digits, '.', '_' and '-'."
            End If
        Next
        Return "Topics built from {tagId} work whatever the tag is named: give the tag an Id in Tags To Publish made only of letters, digits, '.', '_' and '-', and use {tagId} in Publish Topic Id."
    End Function

    ''' <summary>
    ''' Returns the topic '<paramref name="tagValue"/>' gets published on by expanding '<paramref name="state"/>'
    ''' - where it gets no topic the reason is logged once
    ''' </summary>
    Private Function PublishTopicFor(state As PublishTopicState, tagValue As ClassClientTagData, tagId As String) As String
        Dim result As PublishTopicResult = PublishTopicResultFor(state, tagValue, tagId)
        If result.Topic Is Nothing Then
            ' The log key joins the tag name and the problem, so each distinct problem is logged
            ' once per tag.
            LogSchemaProblemOnce("topic|" & tagValue.TagName & "|" & result.Problem,
                                 "Tag '" & tagValue.TagName & "' is not published: Publish Topic Id '" & state.Text & "' gives it no topic, because " & result.Problem & "." & If(result.Hint = "", "", " " & result.Hint),
                                 "Publish Topic Id")
        End If
        Return result.Topic
    End Function

    Private Function PublishMaxTagsPerMessage() As Integer
        ' Zero or less becomes 0, which SplitIntoMessages treats as no limit.
        If m_MaxTagsPerPublish <= 0 Then Return 0
        Return m_MaxTagsPerPublish
    End Function

    ''' <summary>
    ''' Creates the buckets when the Tags of a publish need a topic of their own - nothing when
    ''' one message covers all the Tags (eg. a non pattern topic)
    ''' </summary>
    Private Function NewPublishTopicBuckets(basePayload As JObject) As PublishTopicBuckets
        ' Kafka never uses buckets, so the caller gets Nothing and builds a single payload.
        If m_Driver = DriverTypes.Kafka Then Return Nothing   '   the schema based kafka path builds each message's whole payload from the value set
        If PublishTopicPatternState() Is Nothing Then Return Nothing
        Return New PublishTopicBuckets With {
            .Template = DirectCast(basePayload.DeepClone(), JObject)
        }
    End Function

    ''' <summary>
    ''' Selects the message the next Tag's value goes to - changing the message under construction when the next
    ''' Tag's publish topic differs from the current message's
    ''' </summary>
    ''' <returns>False when the tag gets no topic - the value is skipped</returns>
    Private Function SwitchPublishTopic(buckets As PublishTopicBuckets, tagValue As ClassClientTagData, tagId As String, ByRef topic As String, ByRef basePayload As JObject, ByRef values As JArray) As Boolean
        Dim state As PublishTopicState = PublishTopicPatternState()
        ' Without a pattern every tag resolves to the Publish Topic Id, so all values stay in one
        ' bucket.
        Dim t As String = If(state IsNot Nothing, PublishTopicFor(state, tagValue, tagId), If(m_Publish_Topic_ID, ""))

        '   Where the pattern resolves to no topic the tag is excluded from the publish
        If t Is Nothing Then Return False

        ' The first topic is only added to Order here. Its payload and values are stored later,
        ' when the topic changes or in ClosePublishTopics.
        If buckets.Current Is Nothing Then
            buckets.Order.Add(t)
        ElseIf String.Equals(buckets.Current, t, StringComparison.Ordinal) Then
            Return True
        Else
            '   Save the message under construction before moving to the next
            buckets.Payloads(buckets.Current) = basePayload
            buckets.Values(buckets.Current) = values

            Dim existing As JObject = Nothing
            ' A topic seen before resumes its own message, so the tags of one topic need not be
            ' next to each other in the list.
            If buckets.Payloads.TryGetValue(t, existing) Then
                basePayload = existing
                values = buckets.Values(t)
            Else
                '   First Tag of the topic starts its message - copied from the template so paths like Total Tags work in every topic
                basePayload = DirectCast(buckets.Template.DeepClone(), JObject)
                ' If the template holds no JArray under the values Id, or the Id is empty, a new
                ' JArray is used.
                values = If(Me.m_Publish_Values_Id <> "", TryCast(basePayload(Me.m_Publish_Values_Id), JArray), Nothing)
                If values Is Nothing Then values = New JArray()
                buckets.Order.Add(t)
            End If
        End If
        buckets.Current = t
        topic = t
        Return True
    End Function

    ''' <summary>
    ''' Registers the message under construction - so it is included in the publish
    ''' </summary>
    ''' <returns>The number of built messages - the publish occurs for each</returns>
    Private Function ClosePublishTopics(buckets As PublishTopicBuckets, basePayload As JObject, values As JArray) As Integer
        ' Without a current topic no tag got a topic, so there are no messages to publish.
        If buckets.Current Is Nothing Then Return 0
        buckets.Payloads(buckets.Current) = basePayload
        buckets.Values(buckets.Current) = values
        ' There is one message per distinct topic, in first-seen order.
        Return buckets.Order.Count
    End Function

    ''' <summary>
    ''' The next built message - its topic, payload and values
    ''' </summary>
    Private Sub LoadPublishTopic(buckets As PublishTopicBuckets, index As Integer, ByRef topic As String, ByRef basePayload As JObject, ByRef values As JArray)
        ' The index must be between 0 and Order.Count - 1, as counted by ClosePublishTopics.
        topic = buckets.Order(index)
        basePayload = buckets.Payloads(topic)
        values = buckets.Values(topic)
    End Sub

#End Region

#Region "Schema Message model"


    Friend Function BuildSchemaMessagesByTopic(tagValues As List(Of Object), schemaJson As String, mappingsJson As String, options As SchemaMessageOptions, topicPerTag As Boolean, ByRef errorMessage As String) As List(Of SchemaMessage)
        errorMessage = ""

        Dim messagesCombined = New List(Of SchemaMessage)()

        If options Is Nothing Then options = New SchemaMessageOptions()

        ' An empty or missing list gives an empty list with no error.
        If tagValues Is Nothing OrElse tagValues.Count = 0 Then Return messagesCombined

        '   How the Tags are grouped - by their topic pattern's expansion
        '   or - when a topic per tag is asked for - by the tag's id
        Dim state As PublishTopicState = If(topicPerTag, Nothing, PublishTopicPatternState())

        '   No grouping - all messages go to the same topic
        If state Is Nothing AndAlso Not topicPerTag Then
            ' Without a pattern, the whole list is built in one call and every message gets the
            ' Publish Topic Id, or an empty string if that is not set.
            Dim combinedTopic As String = If(m_Publish_Topic_ID, "")
            messagesCombined = BuildSchemaMessages(tagValues, schemaJson, mappingsJson, SchemaOptionsForTopic(options, combinedTopic, options.Batched), errorMessage)
            For Each schemaMessage In messagesCombined
                schemaMessage.Topic = combinedTopic
            Next

            Return messagesCombined
        End If

        '   Group the Tags by their message topic - each topic gets its own message(s)
        Dim order As New List(Of String)()
        ' Topics are compared ordinally, and Order keeps them in first-seen order, which is the
        ' order the messages come out in.
        Dim groups As New Dictionary(Of String, List(Of Integer))(StringComparer.Ordinal)

        For i As Integer = 0 To tagValues.Count - 1
            Dim tagValue As ClassClientTagData = TryCast(tagValues(i), ClassClientTagData)
            ' In the grouped path, values that are not ClassClientTagData are dropped. The single
            ' topic path above passes them on.
            If tagValue Is Nothing Then Continue For

            Dim topic As String
            If topicPerTag Then
                topic = PublishTagId(tagValue)
            Else
                topic = PublishTopicFor(state, tagValue, PublishTagId(tagValue))
            End If
            ' A tag with no topic appears in no message, so its index is missing from every
            ' TagIndexes.
            If topic Is Nothing Then Continue For

            Dim group As List(Of Integer) = Nothing
            If Not groups.TryGetValue(topic, group) Then
                group = New List(Of Integer)()
                groups.Add(topic, group)
                order.Add(topic)
            End If
            group.Add(i)
        Next

        For Each topic In order
            Dim groupIndexes As List(Of Integer) = groups(topic)

            '   The topic's own Tags' values
            Dim groupValues = New List(Of Object)(groupIndexes.Count)
            For Each index In groupIndexes
                groupValues.Add(tagValues(index))
            Next

            '   With a topic per tag each message is built unbatched
            Dim batched As Boolean = options.Batched AndAlso Not topicPerTag
            Dim groupError As String = ""
            Dim messagesByTopic = BuildSchemaMessages(groupValues, schemaJson, mappingsJson, SchemaOptionsForTopic(options, topic, batched), groupError)
            ' Only the first group's error is reported. The other groups are still built and their
            ' messages kept.
            If groupError <> "" AndAlso errorMessage = "" Then errorMessage = groupError

            For Each schemaMessage In messagesByTopic
                schemaMessage.Topic = topic

                '   Convert the positions of the topic's Tags to those used in the full list
                For j As Integer = 0 To schemaMessage.TagIndexes.Count - 1
                    ' TagIndexes come back as positions within groupValues and are mapped back to
                    ' positions in tagValues. For example, with groupIndexes {2, 5, 7}, a message
                    ' holding group positions {0, 2} ends up with {2, 7}.
                    schemaMessage.TagIndexes(j) = groupIndexes(schemaMessage.TagIndexes(j))
                Next
                messagesCombined.Add(schemaMessage)
            Next
        Next

        Return messagesCombined
    End Function

    ''' <summary>
    ''' topic option set for a group of Tags using the schema
    ''' </summary>
    Private Shared Function SchemaOptionsForTopic(options As SchemaMessageOptions, topic As String, batched As Boolean) As SchemaMessageOptions
        Return New SchemaMessageOptions With {
                .Batched = batched,
                .MaxTagsPerMessage = options.MaxTagsPerMessage,
                .Topic = topic,
                .SchemaName = options.SchemaName,
                .DriverName = options.DriverName,
                .TagPositions = options.TagPositions
            }
    End Function


    Private Sub AddMqttSchemaMessages(topicsToPublish As List(Of Object), tagValues As List(Of Object))
        If AddSchemaFormatMessages(topicsToPublish, tagValues) Then Return

        ' The MQTT fallback publishes every message to the Publish Topic Id.
        Dim messages = FormatKafkaMessages(tagValues, Nothing)
        For Each message In messages
            Dim topicProperty = New ClassTopicToPublish(m_Publish_Topic_ID, message)
            topicsToPublish.Add(topicProperty)
        Next
    End Sub

    Private Function AddSchemaFormatMessages(topicsToPublish As List(Of Object), tagValues As List(Of Object)) As Boolean
        Dim schemaJson As String
        Dim mappingsJson As String

        '   Determine the formatting options based on the output format
        Select Case m_OutputFormat
            Case ClassOASProperties.KafkaOutputFormats.ISA_y_95_x_Lite
                ' A null schema together with the ISA-95 mappings makes BuildSchemaMessages treat
                ' the schema as built in.
                schemaJson = Nothing  '   the built-in schema path fetches the schema from the manager
                mappingsJson = KafkaSchemaManager.Instance.ISA95FieldMappings
            Case ClassOASProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema
                schemaJson = m_AvroSchema
                mappingsJson = m_AvroSchemaMap
            Case Else
                ' Other output formats return False, so the caller uses its own non-schema
                ' formatting.
                Return False
        End Select

        '   Build the schema based message(s) - per topic where a topic pattern is in use
        Dim errorMessage = ""
        For Each schemaMessage In BuildSchemaMessagesByTopic(tagValues, schemaJson, mappingsJson, New SchemaMessageOptions With {.Batched = m_BatchedMessages, .MaxTagsPerMessage = PublishMaxTagsPerMessage()}, False, errorMessage)
            topicsToPublish.Add(New ClassTopicToPublish(schemaMessage.Topic, schemaMessage.Json))
        Next


        Return True
    End Function

    Private Function KafkaUsesSchemaMessages() As Boolean
        If m_Driver <> DriverTypes.Kafka Then Return False

        '   Where a topic pattern drives the publish then all Tags use schema messages
        '   so the topic can be composed per Tag
        If PublishTopicPatternState() IsNot Nothing Then Return True

        ' Without a pattern, schema messages are used only when batching is on, the format is the
        ' custom Avro schema, and the schema has tag collections.
        If Not m_BatchedMessages OrElse m_OutputFormat <> ClassOASProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema Then Return False

        Return MessageSchemaAnalysis.Get(SchemaTextToAnalyse(m_AvroSchema), m_AvroSchemaMap).HasTagCollections
    End Function

    ''' <summary>Appends the kafka messages - per message topic</summary>
    Private Sub AddKafkaSchemaMessages(topicsToPublish As List(Of Object), tagValues As List(Of Object))
        ' 1. format the messages using the schema based formats, if these output formats are in use
        If AddSchemaFormatMessages(topicsToPublish, tagValues) Then Return

        ' 2. Otherwise group the Tags by their publish topic - a Tag without its own topic
        '   uses the Publish Topic Id - and format each group's messages for its topic
        Dim order As New List(Of String)()
        Dim groups As New Dictionary(Of String, List(Of Object))(StringComparer.Ordinal)
        For Each tagValue In tagValues
            ' A value with no PublishTopic, or one that is not ClassKafkaPublishTagData, goes to
            ' the Publish Topic Id.
            Dim topic As String = TryCast(tagValue, ClassKafkaPublishTagData)?.PublishTopic
            If topic Is Nothing Then topic = If(Me.m_Publish_Topic_ID, "")

            Dim group As List(Of Object) = Nothing
            If Not groups.TryGetValue(topic, group) Then
                group = New List(Of Object)()
                groups.Add(topic, group)
                order.Add(topic)
            End If
            group.Add(tagValue)
        Next

        For Each topic In order
            For Each message In FormatKafkaMessages(groups(topic), topic)
                topicsToPublish.Add(New ClassTopicToPublish(topic, message))
            Next
        Next
    End Sub

    Private Function PublishTopicReadsTagId() As Boolean
        Dim state As PublishTopicState = PublishTopicPatternState()
        If state Is Nothing Then Return False

        For Each p As MessageFormatPattern.Part In state.Pattern.Parts
            ' Unlike KafkaTopicIdHint, this matches only these two names exactly.
            If p.Name = "tagid" OrElse p.Name = "tagidpart" Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Solely for Preview Message (Test Driver)
    ''' Creates a driver already primed to build the schema based messages a preview needs:
    ''' member values loaded and the options the topic pattern is expanded with
    ''' </summary>
    Private Shared Function NewPublishTopicPreview(topicText As String, tagsToPublish() As String, schemaFormat As Boolean, schemaJson As String, mappingsJson As String, options As SchemaMessageOptions, notes As List(Of String), kafka As Boolean) As ClassDriverInterfaceRuntime
        Dim driverInterface As New ClassDriverInterfaceRuntime() With {
                .m_Name = "Data Test",
                .m_Driver = If(kafka, DriverTypes.Kafka, DriverTypes.MQTT),
                .m_Publish_Topic_ID = If(topicText, ""),
                .m_PublishTriggerTimestamp = DateTime.UtcNow,
                .m_SchemaPreviewNotes = If(notes, New List(Of String)()),
                .m_PublishTopicPreviewOptions = options
            }
        If schemaFormat Then
            ' An empty schema selects the ISA-95 Lite format, and any other schema selects the
            ' custom Avro format.
            driverInterface.m_OutputFormat = If(String.IsNullOrEmpty(schemaJson),
                    ClassOASProperties.KafkaOutputFormats.ISA_y_95_x_Lite,
                    ClassOASProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema)
            driverInterface.m_AvroSchema = If(schemaJson, "")
            driverInterface.m_AvroSchemaMap = If(mappingsJson, "")
        End If
        driverInterface.SetPreviewTagsToPublish(tagsToPublish, options)
        Return driverInterface
    End Function

    ''' <summary>
    ''' Solely for Preview Message (Test Driver)
    ''' Builds the topic a Tag gets published on from the publish topic pattern - same path the real publish uses
    ''' </summary>
    ''' <returns>The built topic - nothing when there is no tag - or, where the topic is not a pattern, the topic as is</returns>
    Friend Shared Function PreviewPublishTopic(topicText As String, tagValue As ClassClientTagData, tagsToPublish() As String, driverName As String, schemaFormat As Boolean, schemaJson As String, mappingsJson As String, ByRef isPattern As Boolean, notVariables As List(Of String), ByRef problem As String, Optional kafka As Boolean = False, Optional ByRef hint As String = "") As String
        problem = ""
        hint = ""

        Dim topicPattern = PublishTopicPattern.Parse(topicText)
        isPattern = topicPattern.IsPattern
        ' Non-variables are reported even when the text turns out not to be a pattern.
        If notVariables IsNot Nothing Then notVariables.AddRange(topicPattern.NotVariables)

        '   Not a pattern - the topic direct
        If Not topicPattern.IsPattern Then Return topicPattern.Text

        '   There's no tag - so no topic to build
        If tagValue Is Nothing Then Return Nothing

        '   Creates a driver primed to build the schema based messages
        Dim driverInterface = NewPublishTopicPreview(topicText, tagsToPublish, schemaFormat, schemaJson, mappingsJson,
                    New SchemaMessageOptions() With {.DriverName = If(driverName, "")}, Nothing, kafka)
        Dim state As PublishTopicState = driverInterface.PublishTopicPatternState()
        ' If the primed driver finds no pattern state, the text is returned unchanged.
        If state Is Nothing Then Return topicPattern.Text

        Dim result As PublishTopicResult = driverInterface.PublishTopicResultFor(state, tagValue, driverInterface.PublishTagId(tagValue))
        problem = result.Problem
        hint = result.Hint
        Return result.Topic
    End Function

    ''' <summary>
    ''' Solely for Preview Message (Test Driver)
    ''' Builds the schema based messages the Test Driver would publish - per topic - so the publish editor can show them without publishing
    ''' </summary>
    Friend Shared Function PreviewSchemaMessagesByTopic(schemaJson As String, mappingsJson As String, tagValues As List(Of ClassClientTagData), tagsToPublish() As String, options As SchemaMessageOptions, publishTopic As String, topicPerTag As Boolean, notes As List(Of String), ByRef errorMessage As String, Optional kafka As Boolean = False) As List(Of SchemaMessage)
        '   A problem in the schema or its mappings is reported to the Test Driver
        errorMessage = PreviewJsonProblem(schemaJson, mappingsJson)
        ' Errors give Nothing rather than an empty list, and errorMessage holds the reason.
        If errorMessage <> "" Then Return Nothing


        If options Is Nothing Then options = New SchemaMessageOptions()
        ' The list is created here rather than left to NewPublishTopicPreview, so the notes the
        ' driver writes are the same list read below when no message was built.
        If notes Is Nothing Then notes = New List(Of String)()

        '   Driver primed to build schema messages with the preview options
        Dim driverInterface = NewPublishTopicPreview(publishTopic, tagsToPublish, True, schemaJson, mappingsJson, options, notes, kafka)

        Dim tagValuesObjects = New List(Of Object)()
        If tagValues IsNot Nothing Then
            For Each tagValue In tagValues
                tagValuesObjects.Add(tagValue)
            Next
        End If
        Dim schemaMessages = driverInterface.BuildSchemaMessagesByTopic(tagValuesObjects, schemaJson, mappingsJson, options, topicPerTag, errorMessage)
        If errorMessage <> "" Then Return Nothing

        '   Where no message could be built the first note - if any - gives the reason
        If schemaMessages.Count = 0 Then
            ' The first note is used because it is the earliest reason recorded while building.
            errorMessage = If(notes.Count > 0, notes(0), "No message could be built - see the engine's system error log (" & If(kafka, "Kafka", "MQTT") & ", Data Test) for the reason.")
            Return Nothing
        End If

        Return schemaMessages
    End Function

    ''' <summary>
    ''' Stable 0 based report position of each published tag - by name, first come first served as each Tag can be in the Set twice
    ''' </summary>
    Friend Shared Function PublishTagPositions(localTags() As ClassTagNamesWithAlias) As Dictionary(Of String, Integer)
        Dim positions = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        If localTags Is Nothing Then Return positions
        For Each tag In localTags
            ' Null entries and empty names are skipped, and a repeated name keeps its first
            ' position. Positions are dense: A, B, A, C gives A=0, B=1, C=2.
            If tag Is Nothing OrElse String.IsNullOrEmpty(tag.TagName) OrElse positions.ContainsKey(tag.TagName) Then Continue For
            positions.Add(tag.TagName, positions.Count)
        Next
        Return positions
    End Function

    Friend Function BuildSchemaMessages(tagValues As List(Of Object), schemaJson As String, mappingsJson As String, options As SchemaMessageOptions, ByRef errorMessage As String) As List(Of SchemaMessage)
        errorMessage = ""

        Dim messagesCombined = New List(Of SchemaMessage)()

        If options Is Nothing Then options = New SchemaMessageOptions()

        If tagValues Is Nothing OrElse tagValues.Count = 0 Then Return messagesCombined

        '   Analyse the schema and its mappings
        Dim analysis = MessageSchemaAnalysis.Get(SchemaTextToAnalyse(schemaJson), mappingsJson)

        '   a blocking error keeps the tags unpublished - the reason is returned and logged
        Dim blockingError = analysis.BlockingError(options.Batched)
        If blockingError IsNot Nothing Then
            errorMessage = blockingError.ToString()
            LogSchemaRefused(blockingError)
            Return messagesCombined
        End If

        '   No list [with its collection] - one message per tag, each tag's own value
        If Not analysis.HasTagCollections Then
            Dim schemaMessagesBuilt As String() = BuildSchemaBasedFormat(tagValues, schemaJson, mappingsJson, True, options)
            For i As Integer = 0 To schemaMessagesBuilt.Length - 1
                ' A slot with no message is skipped. Each kept message records its slot position i
                ' as its tag index.
                If schemaMessagesBuilt(i) Is Nothing Then Continue For
                Dim schemaMessage = New SchemaMessage() With {.Json = schemaMessagesBuilt(i)}
                schemaMessage.TagIndexes.Add(i)
                messagesCombined.Add(schemaMessage)
            Next

            Return messagesCombined
        End If

        For Each localChunk In SplitIntoMessages(tagValues, analysis, options)
            ' An empty schemaJson means the built-in schema, the same text SchemaTextToAnalyse
            ' falls back to.
            Dim schemaMessage = BuildTagCollectionMessage(tagValues, localChunk, analysis, String.IsNullOrEmpty(schemaJson), options)
            If schemaMessage IsNot Nothing Then messagesCombined.Add(schemaMessage)
        Next

        Return messagesCombined
    End Function

    ''' <summary> Returns the text the schema is analysed by - the passed schema or, when no schema is
    ''' passed, the built in schema's text </summary>
    Private Shared Function SchemaTextToAnalyse(schemaJson As String) As String
        If Not String.IsNullOrEmpty(schemaJson) Then Return schemaJson

        Dim manager = KafkaSchemaManager.Instance
        ' If the manager is missing or not initialised, an empty schema text is analysed.
        If manager Is Nothing OrElse Not manager.IsInitialized Then Return ""

        Return If(manager.ISA95SchemaRaw, "")
    End Function

    ''' <summary> Divides the tag positions into messages - per group where the schema uses the group, and at most the max tags per message </summary>
    Private Shared Function SplitIntoMessages(tagValues As List(Of Object), analysis As MessageSchemaAnalysis, options As SchemaMessageOptions) As List(Of List(Of Integer))
        Dim messages As New List(Of List(Of Integer))()

        '   Batching off - each tag in its own message
        If Not options.Batched Then
            ' With batching off, every tag gets its own message and MaxTagsPerMessage is not used.
            For i As Integer = 0 To tagValues.Count - 1
                messages.Add(New List(Of Integer)() From {i})
            Next
            Return messages
        End If

        Dim groups As New List(Of List(Of Integer))()
        If analysis.OuterUsesGroup Then
            ' The group key is compared ordinally, and groups keep the order in which they were
            ' first seen.
            Dim byGroup As New Dictionary(Of String, List(Of Integer))(StringComparer.Ordinal)

            For i As Integer = 0 To tagValues.Count - 1
                Dim tagData As ClassClientTagData = TryCast(tagValues(i), ClassClientTagData)
                ' Values that are not ClassClientTagData all share the empty group key, so they
                ' land in one group.
                Dim groupKey As String = If(tagData Is Nothing, "", String.Join(".", GroupPathParts(tagData.TagName)))

                Dim group As List(Of Integer) = Nothing
                If Not byGroup.TryGetValue(groupKey, group) Then
                    group = New List(Of Integer)()
                    byGroup.Add(groupKey, group)
                    groups.Add(group)
                End If
                group.Add(i)
            Next
        Else
            ' Without per-group messages, all positions form a single group that is split only by
            ' the max.
            groups.Add(Enumerable.ToList(Enumerable.Range(0, tagValues.Count)))
        End If

        For Each group In groups
            ' Only a positive max splits a group. For example, 7 tags with a max of 3 give
            ' messages of positions [0,1,2], [3,4,5] and [6].
            If options.MaxTagsPerMessage > 0 AndAlso group.Count > options.MaxTagsPerMessage Then
                For j As Integer = 0 To group.Count - 1 Step options.MaxTagsPerMessage
                    messages.Add(group.GetRange(j, Math.Min(options.MaxTagsPerMessage, group.Count - j)))
                Next
            Else
                messages.Add(group)
            End If
        Next

        Return messages
    End Function

    ''' <summary> Builds a message of the tags in the local chunk under the root's collection and its list </summary>
    Private Function BuildTagCollectionMessage(tagValues As List(Of Object), localChunk As List(Of Integer), analysis As MessageSchemaAnalysis, schemaIsBuiltIn As Boolean, options As SchemaMessageOptions) As SchemaMessage
        Dim customPropertyValues As Dictionary(Of String, Dictionary(Of String, Object)) = Nothing
        If analysis.CustomPropertyNames.Count > 0 Then
            Dim tagNames As New List(Of String)()
            For Each tagIndex As Integer In localChunk
                Dim tagData As ClassClientTagData = TryCast(tagValues(tagIndex), ClassClientTagData)
                If tagData IsNot Nothing AndAlso tagData.TagName IsNot Nothing Then tagNames.Add(tagData.TagName)
            Next
            customPropertyValues = FetchCustomPropertiesForTags(analysis.CustomPropertyNames, tagNames)
        End If

        Dim schemaMessage = New SchemaMessage()
        Dim message As JObject = Nothing

        Dim targetTagCount As Integer = localChunk.Count
        ' The record is built for a target tag count, which matters only when the schema uses the
        ' tag count. If fewer tags were built than the target, the record is rebuilt once using
        ' the built count, so the count it reports matches the tags it holds. After the second
        ' attempt the result is kept even if the counts still differ.
        For attempt As Integer = 1 To 2
            schemaMessage.TagIndexes.Clear()
            Dim builtTagCount As Integer = 0
            message = BuildTagCollectionRecord(tagValues, localChunk, analysis, schemaIsBuiltIn, options, customPropertyValues,
                                               targetTagCount, schemaMessage.TagIndexes, builtTagCount)
            If Not analysis.UsesTagCount OrElse builtTagCount = targetTagCount Then Exit For
            targetTagCount = builtTagCount
        Next

        ' A chunk from which no tag was built gives no message at all.
        If message Is Nothing OrElse schemaMessage.TagIndexes.Count = 0 Then Return Nothing

        schemaMessage.Json = message.ToString(formatting:=Formatting.None)
        Return schemaMessage
    End Function

#End Region

End Class
