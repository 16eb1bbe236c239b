Imports Newtonsoft.Json.Linq

Partial Public Class ClassDriverInterfaceRuntime

#Region "Message schema"

    ''' <summary>
    ''' <para>
    ''' Builds from a list of tag values one message record matching a JSON message schema.
    ''' </para>
    ''' <para>
    ''' The fields outside the tag collections are filled from the first tag of the chunk. Then each tag of the chunk is
    ''' added to the tag collections: tag maps get the element under the key formed by the key mapping, other tag collections
    ''' get the element appended. Tags that give no key or a key already used by another tag are left out of that map.
    ''' </para>
    ''' <para>
    ''' The indexes of the tags that were added to at least one collection are added to the localUsed list.
    ''' If a field cannot be mapped, the problem is logged and the tag or the whole message is left out.
    ''' </para>
    ''' </summary>
    ''' <param name="tagValues">List containing the tag values.</param>
    ''' <param name="localChunk">Indexes of the tag values of the message in the tag values list.</param>
    ''' <param name="analysis">Overall message schema analysis where tag collection information is stored about created message record.</param>
    ''' <param name="schemaIsBuiltIn">The schema is built from topic fields</param>
    ''' <returns>JObject containing the message or nothing if the message building was skipped or did not succeed.</returns>
    Private Function BuildTagCollectionRecord(tagValues As List(Of Object),
                                              localChunk As List(Of Integer),
                                              analysis As MessageSchemaAnalysis,
                                              schemaIsBuiltIn As Boolean,
                                              options As SchemaMessageOptions,
                                              localProperties As Dictionary(Of String, Dictionary(Of String, Object)),
                                              localTagCount As Integer,
                                              localUsed As List(Of Integer),
                                              ByRef localValueCount As Integer) As JObject
        Dim localRecord As JObject

        'Get the tag collection information
        Dim localCollections As List(Of MessageSchemaAnalysis.TagCollection) = analysis.TagCollections
        Dim localOuterRecord As New JObject

        'Find the first tag value in the chunk, which describes the message.
        Dim currentTagValue As ClassClientTagData = Nothing
        ' Entries that are not ClassClientTagData are skipped, here and in the tag loop.
        For Each localValueIndex In localChunk
            currentTagValue = TryCast(tagValues(localValueIndex), ClassClientTagData)
            If currentTagValue IsNot Nothing Then Exit For
        Next

        ' With an empty chunk, or no tag data in it, nothing is logged. localValueCount keeps the
        ' value the caller passed in.
        If currentTagValue Is Nothing Then
            Return Nothing
        End If

        ' The message fields share one context, the sequence changes while the message is formed.
        Dim localContext As SchemaFormatContext = NewSchemaFormatContext(analysis, schemaIsBuiltIn, options, localTagCount, currentTagValue)

        'Do the fields outside the tag collections
        If analysis.OuterRows.Count > 0 Then
            Try
                ApplyFieldMappings(localOuterRecord, analysis.OuterRows, currentTagValue, Nothing, PropertiesOf(localProperties, currentTagValue), localContext)
            Catch ex As EmptyVariableException
                ' The log key holds the exception message but not the tag name, so the same
                ' problem repeated across messages shares one key.
                LogSchemaProblemOnce("outer|" & ex.Message, "The message is not sent: " & ex.Message & ".", "BuildSchemaMessages")
                Return Nothing
            Catch ex As Exception
                LogSchemaProblemOnce("outer|" & ex.Message, "The message could not be built: " & ex.Message, "BuildSchemaMessages")
                Return Nothing
            End Try
        End If


        ' With no tag collections, these arrays are empty. No tag is then added to localUsed, even
        ' though the outer fields were built.
        Dim localCollectionItems(localCollections.Count - 1) As JContainer
        Dim localCollectionKeys(localCollections.Count - 1) As Dictionary(Of String, String)
        Dim localCollectionValueIds(localCollections.Count - 1) As Dictionary(Of String, String)

        For i As Integer = 0 To localCollections.Count - 1
            If localCollections(i).IsMap Then
                localCollectionItems(i) = New JObject
                localCollectionKeys(i) = New Dictionary(Of String, String)(StringComparer.Ordinal)
                localCollectionValueIds(i) = New Dictionary(Of String, String)(StringComparer.Ordinal)
            Else
                ' Lists have no key check, so a tag listed twice in the chunk is appended twice.
                localCollectionItems(i) = New JArray
            End If
        Next


        'Go though all the tag values that will be added to message
        For Each localValueIndex As Integer In localChunk
            Dim currentValue As ClassClientTagData = TryCast(tagValues(localValueIndex), ClassClientTagData)
            If currentValue IsNot Nothing AndAlso currentValue.TagName IsNot Nothing Then
                Dim currentValueTagProperties As Dictionary(Of String, Object) = PropertiesOf(localProperties, currentValue)

                ' Build all the elements first without touching the collections.
                ' The sequence is set to the position of the element in its collection.
                Dim currentTagElements(localCollections.Count - 1) As JToken
                Dim currentTagKeys(localCollections.Count - 1) As String
                Dim skipCollection(localCollections.Count - 1) As Boolean
                ' Every element of the tag is built before any collection changes. If one
                ' collection throws, the tag is left out of all of them, and no map or list is
                ' left holding half of it.
                Try
                    For i As Integer = 0 To localCollections.Count - 1
                        Dim localCollection As MessageSchemaAnalysis.TagCollection = localCollections(i)
                        If localCollection.IsMap Then
                            Dim localMap As JObject = DirectCast(localCollectionItems(i), JObject)
                            ' The sequence is the count before the key is read, so seq fields in
                            ' the key pattern see the position the new entry would take. For
                            ' example, with 2 entries already in the map, seq0 gives 2 and seq1
                            ' gives 3.
                            localContext.Sequence = localMap.Count
                            Dim currentKeyString As String = TokenText(GetMappedValue(localCollection.KeyRow, currentValue, currentValueTagProperties, localContext))
                            If currentKeyString = "" Then
                                LogSchemaProblemOnce("nokey|" & localCollection.Path & "|" & currentValue.TagName,
                                                   "Tag " & currentValue.TagName & " gives no key for the tag map '" & localCollection.Path & "' and is left out of it.",
                                                   "BuildSchemaMessages")
                                ' Continue For here moves on the inner loop only. The tag can
                                ' still go into the other collections.
                                skipCollection(i) = True : Continue For
                            End If
                            Dim existingTagName As String = Nothing
                            ' Keys are compared ordinally, so keys that differ only in case are
                            ' separate entries. The first tag to claim a key keeps it, and later
                            ' tags with that key are left out of the map.
                            If localCollectionKeys(i).TryGetValue(currentKeyString, existingTagName) Then
                                If Not String.Equals(existingTagName, currentValue.TagName, StringComparison.Ordinal) Then
                                    LogSchemaProblemOnce("samekey|" & localCollection.Path & "|" & currentKeyString & "|" & currentValue.TagName,
                                                       "Tags " & existingTagName & " and " & currentValue.TagName & " give the same key '" & currentKeyString & "' for the tag map '" & localCollection.Path & "'. " & currentValue.TagName & " is left out of it.",
                                                       "BuildSchemaMessages")
                                    skipCollection(i) = True : Continue For
                                Else
                                    ' The same tag as well, possibly with a different Id. Only the last Id remains.
                                    Dim existingValueId As String = Nothing
                                    If localCollectionValueIds(i).TryGetValue(currentKeyString, existingValueId) Then
                                        If Not String.Equals(existingValueId, If(PublishTagId(currentValue), ""), StringComparison.Ordinal) Then
                                            LogSchemaProblemOnce("sameid|" & localCollection.Path & "|" & currentValue.TagName,
                                                                 "Tag " & currentValue.TagName & " is listed with several Ids, and the key of the tag map '" & localCollection.Path & "' does not read the Id, so they give the same key '" & currentKeyString & "'. Only the last Id's entry is kept.",
                                                                 "BuildSchemaMessages")
                                        End If
                                    End If
                                    ' The earlier entry is overwritten in place, so the sequence is the position of the existing key.
                                    localContext.Sequence = localMap.Properties.TakeWhile(Function(e) Not String.Equals(e.Name, currentKeyString, StringComparison.Ordinal)).Count
                                End If
                            End If
                            currentTagKeys(i) = currentKeyString
                        Else
                            localContext.Sequence = DirectCast(localCollectionItems(i), JArray).Count
                        End If
                        currentTagElements(i) = BuildTagCollectionElement(localCollection, currentValue, currentValueTagProperties, localContext)
                    Next
                Catch ex As EmptyVariableException
                    LogSchemaProblemOnce("tag|" & ex.Message, "Tag " & currentValue.TagName & " is left out of the message: " & ex.Message & ".", "BuildSchemaMessages")
                    ' This Continue For is outside the inner loop, so it moves to the next tag.
                    ' The tag is not added to any collection and its index is not added to
                    ' localUsed.
                    Continue For
                Catch ex As Exception
                    LogSchemaProblemOnce("tag|" & currentValue.TagName & "|" & ex.Message, "Tag " & currentValue.TagName & " could not be mapped and is left out of the message: " & ex.Message, "BuildSchemaMessages")
                    Continue For
                End Try

                ' The message gets the tag, if it was added to at least one collection.

                Dim addedTag As Boolean = False
                For i As Integer = 0 To localCollections.Count - 1
                    If Not skipCollection(i) Then
                        If localCollections(i).IsMap Then
                            ' Setting an existing property on a JObject replaces its value where
                            ' it stands. That is why the sequence for a repeated key is the index
                            ' of the existing key.
                            DirectCast(localCollectionItems(i), JObject)(currentTagKeys(i)) = currentTagElements(i)
                            localCollectionKeys(i)(currentTagKeys(i)) = currentValue.TagName
                            ' A missing Id is stored as "", which matches the If(..., "")
                            ' comparison made for the next entry of the same tag.
                            localCollectionValueIds(i)(currentTagKeys(i)) = If(PublishTagId(currentValue), "")
                        Else
                            DirectCast(localCollectionItems(i), JArray).Add(currentTagElements(i))
                        End If
                        addedTag = True
                    End If
                Next
                ' Only indexes of tags placed in at least one collection are recorded. Tags left
                ' out of every collection are not.
                If addedTag Then localUsed.Add(localValueIndex)
            End If
        Next

        'Now that all values are added create the collections
        localContext.Sequence = -1
        localValueCount = 0
        For i As Integer = 0 To localCollections.Count - 1
            ' This is the size of the largest collection, not the total. A map with 3 entries and
            ' a list with 5 give 5.
            localValueCount = Math.Max(localValueCount, localCollectionItems(i).Count)
            ' Collections are placed after the outer fields, so a collection path overwrites an
            ' outer field with the same key. If an intermediate key holds a non-record value, the
            ' collection is not placed, but its count above still applies.
            PlaceAtPath(localOuterRecord, localCollections(i).Path, localCollectionItems(i))
        Next
        EnsureNestedRecordsExist(localOuterRecord, analysis.Schema)


        localRecord = localOuterRecord
        Return localRecord
    End Function

    ''' <summary>
    ''' Builds a collection element using the row collection given in the tag collection definition.
    ''' </summary>
    ''' <param name="localCollection">Tag collection information.</param>
    ''' <param name="localTag">Original tag value data.</param>
    ''' <param name="localTagProperties">Custom tag properties</param>
    ''' <param name="localContext">The formatting context.</param>
    ''' <returns>JToken containing the collection element.</returns>
    ''' <exception cref="EmptyVariableException"></exception>
    Private Function BuildTagCollectionElement(localCollection As MessageSchemaAnalysis.TagCollection,
                                                        localTag As ClassClientTagData,
                                                        localTagProperties As Dictionary(Of String, Object),
                                                        localContext As SchemaFormatContext) As JToken

        Dim localToken As JToken
        If localCollection.ItemIsRecord Then
            ' A record shaped collection element
            Dim localRecord As New JObject
            ' Without element rows, the record element still gets the nested records of the item
            ' schema.
            If localCollection.ElementRows.Count > 0 Then
                ApplyFieldMappings(localRecord, localCollection.ElementRows, localTag, localCollection.ItemSchema, localTagProperties, localContext)
            Else
                EnsureNestedRecordsExist(localRecord, localCollection.ItemSchema)
            End If
            localToken = localRecord
        ElseIf localCollection.ValueRow Is Nothing Then
            ' No value row gives a null element. The tag still takes its key or list slot.
            localToken = JValue.CreateNull
        Else
            localToken = GetMappedValue(localCollection.ValueRow, localTag, localTagProperties, localContext)
            ' A mapped value of Nothing becomes an explicit JSON null, so the key or slot is
            ' always written.
            If localToken Is Nothing Then localToken = JValue.CreateNull
        End If

        Return localToken
    End Function

    Private Shared Function PropertiesOf(localProperties As Dictionary(Of String, Dictionary(Of String, Object)), localTag As ClassClientTagData) As Dictionary(Of String, Object)
        Dim localTagProperties As Dictionary(Of String, Object) = Nothing
        ' Returns Nothing when there are no properties or the tag has no name. The property field
        ' then formats as "".
        If localProperties IsNot Nothing AndAlso localTag.TagName IsNot Nothing Then localProperties.TryGetValue(localTag.TagName, localTagProperties)
        Return localTagProperties
    End Function

    ''' <summary>
    ''' Places a value to a record according to a path string. Intermediate records are added as needed. If an intermediate
    ''' key holds a null, it is replaced with a record; if it holds another value, nothing is placed.
    ''' </summary>
    ''' <param name="localRecord">The record where the value is placed.</param>
    ''' <param name="localPath">The location in the record where the value is placed. The path can be a single key or a parent
    ''' key and child keys path, which are separated with dots. Each child key is inside the earlier key.</param>
    ''' <param name="localValue">The value to be placed.</param>
    Private Shared Sub PlaceAtPath(localRecord As JObject, localPath As String, localValue As JToken)
        ' For example, "a.b.c" places the value at record["a"]["b"]["c"]. A path with no dots
        ' places it directly under that key.
        Dim localKeys() As String = localPath.Split("."c)
        Dim currentParent As JObject = localRecord
        For i As Integer = 0 To localKeys.Length - 2
            Dim child As JToken = currentParent(localKeys(i))
            If child Is Nothing OrElse child.Type = JTokenType.Null Then
                child = New JObject : currentParent(localKeys(i)) = child
            End If
            currentParent = TryCast(child, JObject)
            ' An intermediate that is an array or a plain value stops the placement without error.
            If currentParent Is Nothing Then Exit Sub
        Next
        currentParent(localKeys(localKeys.Length - 1)) = localValue
    End Sub

    ''' <summary>
    ''' Builds a formatting context with the settings of the defined messaging service.
    ''' </summary>
    ''' <param name="analysis">Overall message schema analysis where tag collection information is stored about created message record.</param>
    ''' <param name="schemaIsBuiltIn">The schema is built from topic fields</param>
    ''' <param name="options">Options.</param>
    ''' <param name="localTagCount">The number of tags in the message.</param>
    ''' <param name="firstTag">The first tag of the message. It is used to get the topic if the options do not contain one.</param>
    ''' <returns>The formatting context.</returns>
    Private Function NewSchemaFormatContext(analysis As MessageSchemaAnalysis, schemaIsBuiltIn As Boolean, options As SchemaMessageOptions, localTagCount As Integer, Optional firstTag As ClassClientTagData = Nothing) As SchemaFormatContext

        Dim localContext As New SchemaFormatContext With {.TagCount = localTagCount}
        Dim nameSource As String = If(options IsNot Nothing, options.SchemaName, Nothing)
        If nameSource Is Nothing Then nameSource = ""
        Dim schemaName As String = nameSource
        ' An empty schema name in the options counts as absent. The order is: the options name,
        ' then the analysis record name, then the built-in name.
        If schemaName = "" Then
            If Not schemaIsBuiltIn Then
                schemaName = If(analysis?.RecordName, "")
            Else
                schemaName = "ISA-95 Lite"
            End If
        End If
        localContext.SchemaName = MessageSchemaLibrary.TopicName(schemaName)
        ' Without a driver name in the options, the driver's own name is used.
        ' Without a topic in the options, the topic comes from the first tag of the message.
        localContext.DriverName = If(If(options IsNot Nothing, options.DriverName, Nothing), If(Not m_SchemaFormatterOnly, If(m_Name, ""), ""))
        localContext.Topic = If(If(options IsNot Nothing, options.Topic, Nothing), "")
        ' An empty topic in the options does fall back. Only publish tag data carries a topic, so
        ' other tags give "".
        If localContext.Topic = "" Then localContext.Topic = If(TryCast(firstTag, ClassKafkaPublishTagData)?.PublishTopic, "")
        localContext.TagPositions = If(If(options IsNot Nothing, options.TagPositions, Nothing), m_PublishTagPositions)
        ' Without a trigger timestamp, the time is read when the context is created. Every field
        ' of one message shares it, but separate messages can differ.
        localContext.PublishTime = If(m_PublishTriggerTimestamp = Nothing, DateTime.UtcNow, m_PublishTriggerTimestamp)

        Return localContext

    End Function


    ''' <summary>
    ''' Builds text that can be used as a value in messages or in names from the pattern parts that are model fields with constant text
    ''' between them. If a model field value is missing the exception is thrown. The exception is not thrown for the tag value field.
    ''' </summary>
    ''' <param name="pattern">The pattern that describes the model fields.</param>
    ''' <param name="tagValue">The original tag value.</param>
    ''' <param name="customProperties">The custom properties in the tag mapping.</param>
    ''' <param name="context">The formatting context. If this is Nothing, a default formatting context with tag count 1 is created.</param>
    ''' <returns>The combined text.</returns>
    Private Function FormatPatternText(pattern As MessageFormatPattern, tagValue As ClassClientTagData, customProperties As Dictionary(Of String, Object), context As SchemaFormatContext) As String

        ' An empty pattern returns "" without building a context.
        If pattern.Parts.Count = 0 Then Return ""
        ' A default context has no first tag, so its topic is "" and its tag count is 1.
        If context Is Nothing Then context = NewSchemaFormatContext(Nothing, False, Nothing, 1)

        Dim localText As New System.Text.StringBuilder
        For Each localPart As MessageFormatPattern.Part In pattern.Parts
            If localPart.Name Is Nothing Then
                localText.Append(localPart.Text)
            Else
                Dim formattedText As String = FormatVariable(localPart, tagValue, customProperties, context)
                ' "value" is exempt because a bad quality value formats as "", and that must not
                ' drop the tag or the message.
                If String.IsNullOrEmpty(formattedText) AndAlso localPart.Name <> "value" Then Throw New EmptyVariableException(localPart.Text, If(tagValue.TagName, ""))
                localText.Append(formattedText)
            End If
        Next

        Return localText.ToString

    End Function

    ''' <summary>
    ''' Returns the group parts of the tag name, that is the name without the tag short name and the individual data item name. Thus the last
    ''' two parts of the name are not included in the parts array.
    ''' </summary>
    ''' <param name="tagName">The tag name.</param>
    ''' <returns>The name parts in an array.</returns>
    Private Shared Function GroupPathParts(tagName As String) As String()
        Dim tagParts() As String = If(tagName, "").Split("."c)
        If tagParts.Length <= 2 Then Return Array.Empty(Of String)
        Return tagParts.Take(tagParts.Length - 2).ToArray
    End Function


    ''' <summary>
    ''' Formats a custom pattern part. The function is used when the pattern part is a message system variable or a custom property
    ''' or tag path part from the data item full name.
    ''' </summary>
    ''' <param name="part">The part of the pattern that defines the user field.</param>
    ''' <param name="tagValue">The original tag value.</param>
    ''' <param name="customProperties">The custom properties in the tag mapping.</param>
    ''' <param name="context">The formatting context.</param>
    ''' <returns>The formatted text.</returns>
    Private Function FormatVariable(part As MessageFormatPattern.Part, tagValue As ClassClientTagData, customProperties As Dictionary(Of String, Object), context As SchemaFormatContext) As String

        Dim localText As String
        ' For "Area.Line.Pump1.Speed": shortName is "Pump1", dataItemName is "Speed", grouppath is
        ' "Area.Line", and tagpathslash is "Area/Line/Pump1.Speed". A name without dots gives that
        ' whole name as shortName and "" as the variable.
        Dim tagFullName() As String = If(tagValue.TagName, "").Split("."c)
        Dim hasGroup As Boolean = tagFullName.Length >= 2
        Dim shortName As String = If(hasGroup, tagFullName(tagFullName.Length - 2), tagFullName(0))
        Dim dataItemName As String = If(hasGroup, tagFullName(tagFullName.Length - 1), "")

        Select Case part.Name

            Case "tagname"
                localText = If(hasGroup, shortName & "." & dataItemName, shortName)

            Case "tagshortname"
                localText = shortName

            Case "variable"
                localText = dataItemName

            Case "tagpath"
                localText = If(tagValue.TagName, "")

            Case "tagpathslash"
                Dim pathParts As List(Of String) = New List(Of String)(GroupPathParts(tagValue.TagName))
                pathParts.Add(If(hasGroup, shortName & "." & dataItemName, shortName))
                localText = String.Join("/", pathParts)

            Case "tagid"
                localText = PublishTagId(tagValue)

            Case "tagidpart"
                Dim localParts() As String = PublishTagId(tagValue).Split("|"c)
                ' part.Number is one based. For the Id "A | B", Number 2 gives "B". A number past
                ' the last part gives "".
                localText = If(part.Number <= localParts.Length, localParts(part.Number - 1).Trim, "")

            Case "property"
                Dim propertyValue As Object = Nothing
                localText = If(customProperties IsNot Nothing AndAlso customProperties.TryGetValue(part.Argument, propertyValue), VariableText(propertyValue), "")

            Case "datatype"
                localText = DetermineISA95DataType(tagValue.Value)

            Case "value"
                ' A bad quality value gives "", which FormatPatternText accepts without throwing.
                localText = If(tagValue.Quality, VariableText(tagValue.Value), "")

            Case "quality"
                localText = If(tagValue.Quality, "true", "false")

            Case "timestampunixms"
                ' ToUniversalTime treats Unspecified times as local. CType from Double to Long
                ' rounds to the nearest value (ties to even) rather than truncating.
                Dim localMs As Long = CType((tagValue.TimeStamp.ToUniversalTime - m_UnixEpoch).TotalMilliseconds, Long)
                localText = localMs.ToString(Globalization.CultureInfo.InvariantCulture)

            Case "timestampunixsec"
                ' Seconds are rounded, not truncated: 1.6 seconds past a whole second gives the
                ' next second.
                Dim localSec As Long = CType((tagValue.TimeStamp.ToUniversalTime - m_UnixEpoch).TotalSeconds, Long)
                localText = localSec.ToString(Globalization.CultureInfo.InvariantCulture)

            Case "timestampiso"
                localText = FormatISO8601RoundTrip(tagValue.TimeStamp)

            Case "seq0", "seq1", "tagseq0", "tagseq1"
                ' Zero based (0) or one based (1) sequence numbers; empty when no number can be formed.
                Dim tagSequenceNumber As Integer = SequenceNumber(part.Name, tagValue, context)
                ' Empty text here makes FormatPatternText throw EmptyVariableException, so the tag
                ' or message is left out.
                localText = If(tagSequenceNumber < 0, "", tagSequenceNumber.ToString(Globalization.CultureInfo.InvariantCulture))

            Case "grouppath"
                localText = String.Join(".", GroupPathParts(tagValue.TagName))

            Case "grouppathslash"
                localText = String.Join("/", GroupPathParts(tagValue.TagName))

            Case "groupname"
                Dim groupParts() As String = GroupPathParts(tagValue.TagName)
                localText = If(groupParts.Length = 0, "", groupParts(groupParts.Length - 1))

            Case "grouplevel"
                Dim groupParts() As String = GroupPathParts(tagValue.TagName)
                ' Levels are one based from the root. In "Area.Line.Pump1.Speed", level 1 is
                ' "Area" and level 2 is "Line".
                localText = If(part.Number <= groupParts.Length, groupParts(part.Number - 1), "")

            Case "hierarchypath"
                localText = String.Join(".", HierarchyPathNames(tagValue.TagName))

            Case "hierarchypathslash"
                localText = String.Join("/", HierarchyPathNames(tagValue.TagName))

            Case "drivername"
                localText = context.DriverName

            Case "hostname"
                localText = System.Environment.MachineName

            Case "schemaname"
                localText = context.SchemaName

            Case "publishtimeunixms"
                Dim localMs As Long = CType((context.PublishTime.ToUniversalTime - m_UnixEpoch).TotalMilliseconds, Long)
                localText = localMs.ToString(Globalization.CultureInfo.InvariantCulture)

            Case "publishtimeunixsec"
                Dim localSec As Long = CType((context.PublishTime.ToUniversalTime - m_UnixEpoch).TotalSeconds, Long)
                localText = localSec.ToString(Globalization.CultureInfo.InvariantCulture)

            Case "publishtimeiso"
                localText = FormatISO8601RoundTrip(context.PublishTime)

            Case "uuid"
                localText = context.Uuid

            Case "tagcount"
                localText = context.TagCount.ToString(Globalization.CultureInfo.InvariantCulture)

            Case "topic"
                localText = context.Topic

            Case Else
                ' Other fields with an argument are read as hierarchy levels.
                If part.Argument <> "" Then
                    ' The argument string becomes a JValue and is read as the hierarchy level
                    ' name.
                    Dim patternField As New JObject : patternField.Item("hierarchyLevel") = CType(part.Argument, JToken)
                    localText = TokenText(GetHierarchyValue(patternField, tagValue, "string"))
                Else
                    localText = ""
                End If


        End Select

        Return localText

    End Function

    Private Function PublishTagId(tagValue As ClassClientTagData) As String
        Dim publishTagData As ClassKafkaPublishTagData = TryCast(tagValue, ClassKafkaPublishTagData)
        ' Publish tag data always uses its own Id, even an empty one, and the Id table is not
        ' consulted.
        If publishTagData IsNot Nothing Then Return If(publishTagData.PublishId, "")
        If tagValue.TagName IsNot Nothing Then
            Dim tagId As String = Nothing
            ' m_PublishTagIds must be set before any named tag that is not publish tag data is
            ' formatted.
            If m_PublishTagIds.TryGetValue(tagValue.TagName, tagId) Then Return If(tagId, "")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns the sequence number that is used when a field value is formatted. The seq fields use the sequence of the
    ''' formatting context, the tagseq fields use the position of the tag given by the tag positions.
    ''' </summary>
    ''' <param name="localName">The field name.</param>
    ''' <param name="tagValue">The tag value, whose name is looked up in the tag positions.</param>
    ''' <param name="context">The formatting context.</param>
    ''' <returns>The sequence number, or -1 if it cannot be formed.</returns>
    Private Shared Function SequenceNumber(localName As String, tagValue As ClassClientTagData, context As SchemaFormatContext) As Integer
        If context Is Nothing Then Return -1
        Select Case localName
            Case "seq0"
                Return context.Sequence
            Case "seq1"
                ' A missing sequence stays -1 instead of turning into 1 less than a real number,
                ' so it still formats as empty.
                Return If(context.Sequence < 0, -1, context.Sequence + 1)
            Case "tagseq0", "tagseq1"
                Dim tagPosition As Integer
                ' Tag positions are looked up by the full tag name. A tag that is not listed gives
                ' -1.
                If context.TagPositions Is Nothing OrElse tagValue.TagName Is Nothing OrElse Not context.TagPositions.TryGetValue(tagValue.TagName, tagPosition) Then Return -1
                Return If(localName = "tagseq0", tagPosition, tagPosition + 1)
            Case Else
                Return -1
        End Select
    End Function

#End Region

End Class
