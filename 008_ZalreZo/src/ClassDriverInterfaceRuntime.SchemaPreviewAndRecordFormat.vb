Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Avro
Imports Avro.File
Imports System.IO
Imports Azure.Messaging.EventHubs.Producer
Imports Azure.Messaging.EventHubs
Imports System.Net.WebRequestMethods
Imports ToolboxVB.MathExt
Imports SparkplugBLibrary
Imports System.Text.Json
Imports System.Net.NetworkInformation
Imports System.Net.Mail
Imports System.Net.Http
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Public Class ClassDriverInterfaceRuntime

#Region "Message Schemas: Preview responses - side-effect free builds driven by the Message Schemas tab of the Designer"

    ''' <summary>
    ''' Builds a single sample JSON message from the pieces the Message Schemas tab has before anything has been
    ''' published - the schema text, the field mappings and one sample tag value. No client provider or publisher is
    ''' involved; the only engine state used is the ISA-95 schema bundle. Returns Nothing with errorMessage populated
    ''' when the record cannot be built.
    ''' </summary>
    Friend Shared Function PreviewSchemaRecord(schemaJson As String, mappingsJson As String, tagValue As ClassClientTagData, tagsToPublish As String(), ByRef errorMessage As String) As String
        ' Cleared first so callers can treat "" as success; every failure path below sets it
        ' before returning Nothing.
        errorMessage = ""

        If Not String.IsNullOrWhiteSpace(schemaJson) Then
            Try
                ' The parsed object is discarded. This only validates, so the Designer gets a
                ' readable reason instead of a build that merely logs the failure.
                Newtonsoft.Json.Linq.JObject.Parse(schemaJson)
            Catch ex As Exception
                errorMessage = "Schema is not valid JSON: " & ex.Message
                Return Nothing
            End Try
        End If

        If Not String.IsNullOrWhiteSpace(mappingsJson) Then
            Try
                ' Mappings must be a JSON array; a valid JSON object still fails here.
                Newtonsoft.Json.Linq.JArray.Parse(mappingsJson)
            Catch ex As Exception
                errorMessage = "Field mapping is not valid JSON: " & ex.Message
                Return Nothing
            End Try
        End If

        ' A new instance per preview keeps the build away from any live runtime's state. "Data
        ' Test" is the name its log entries carry, which the error text below points the user
        ' to.
        Dim runtime As New ClassDriverInterfaceRuntime()
        runtime.m_Name = "Data Test"
        ' Set before building, as the live Format entry points also do.
        runtime.m_PublishTriggerTimestamp = Date.UtcNow

        If tagsToPublish IsNot Nothing Then
            Dim listTagsAndAlias As New List(Of ClassTagNamesWithAlias)
            ' tagsToPublish is a flat list of name/alias pairs. An odd trailing entry is
            ' ignored: 5 entries give pairs (0,1) and (2,3), and index 4 is dropped. An empty
            ' array runs no iterations.
            For i As Integer = 0 To (tagsToPublish.Length \ 2) - 1
                listTagsAndAlias.Add(New ClassTagNamesWithAlias(tagsToPublish(i * 2), tagsToPublish(i * 2 + 1)))
            Next
            runtime.m_PublishTagIds = ClassPublishTagRules.ListedTagIds(listTagsAndAlias.ToArray)
        End If

        ' keepFailedTags is False, so a failed tag yields no entry at all rather than a
        ' Nothing. An empty array is therefore the only failure signal.
        Dim records = runtime.BuildSchemaBasedFormat(New List(Of Object) From {tagValue}, schemaJson, mappingsJson, False, Nothing)

        If records.Length = 0 Then
            errorMessage = "The record could not be built - see the engine's system error log (Message Schemas, Data Test) for the reason."
            Return Nothing
        End If

        ' Only the first record is returned; one tag value goes in, so at most one record
        ' comes out of the non-collection path.
        Return records(0)
    End Function

    ''' <summary>
    ''' Builds ALL messages for the supplied sample tag values, using the exact same message construction as the
    ''' live publish (FormatSchemaMessages) - including the Kafka topic and message name. No client provider is
    ''' involved, so tag or topic resolution is not performed; the only engine state used is the ISA-95 schema
    ''' bundle. Returns Nothing with errorMessage populated when a message cannot be built.
    ''' Tag collections: the notes parameter collects informative lines for the Designer - when tag collections are
    ''' enabled with no tag lists the record narrows to the published tags, and when no batched schema is detected at
    ''' format level the engine builds one message containing a 'collections' array holding one object per distinct
    ''' tag instance, derived from the sample tag values (that which was sent in by the client, so it does not grow
    ''' with the number of tags).
    ''' </summary>
    Friend Shared Function PreviewSchemaMessages(schemaJson As String, mappingsJson As String, tagValues As List(Of ClassClientTagData), tagsToPublish As String(), options As SchemaMessageOptions, notes As List(Of String), ByRef errorMessage As String) As List(Of SchemaMessage)
        ' Same validation as PreviewSchemaRecord; a blank schema or blank mappings pass
        ' unchecked.
        errorMessage = PreviewJsonProblem(schemaJson, mappingsJson)
        If errorMessage <> "" Then Return Nothing

        If options Is Nothing Then options = New SchemaMessageOptions

        Dim runtime As New ClassDriverInterfaceRuntime()
        runtime.m_Name = "Data Test"
        runtime.m_PublishTriggerTimestamp = Date.UtcNow
        ' Notes go into the caller's list when one is given. Otherwise a private list is used,
        ' so the first note can still serve as the error text below.
        runtime.m_SchemaPreviewNotes = If(notes, New List(Of String))
        ' Tag positions are derived here only when options supply none.
        runtime.SetPreviewTagsToPublish(tagsToPublish, options)

        ' The build takes List(Of Object). A Nothing tagValues becomes an empty list rather
        ' than an error.
        Dim values As New List(Of Object)
        If tagValues IsNot Nothing Then
            For Each value As ClassClientTagData In tagValues
                values.Add(value)
            Next
        End If

        Dim messages = runtime.BuildSchemaMessages(values, schemaJson, mappingsJson, options, errorMessage)

        ' The build may set errorMessage even when it returns messages, so this is checked
        ' before the count.
        If errorMessage <> "" Then Return Nothing

        If messages.Count = 0 Then
            ' When nothing was built, the first note is the most specific reason available;
            ' the log pointer is the fallback.
            errorMessage = If(runtime.m_SchemaPreviewNotes.Count > 0, runtime.m_SchemaPreviewNotes(0), "No message could be built - see the engine's system error log (Message Schemas, Data Test) for the reason.")
            Return Nothing
        End If

        Return messages
    End Function

    ''' <summary>
    ''' Returns "" when both texts are blank or parse; otherwise returns the first problem
    ''' found, schema before mappings.
    ''' </summary>
    Private Shared Function PreviewJsonProblem(schemaJson As String, mappingsJson As String) As String
        If Not String.IsNullOrWhiteSpace(schemaJson) Then
            Try
                Newtonsoft.Json.Linq.JObject.Parse(schemaJson)
            Catch ex As Exception
                Return "Schema is not valid JSON: " & ex.Message
            End Try
        End If

        If Not String.IsNullOrWhiteSpace(mappingsJson) Then
            Try
                Newtonsoft.Json.Linq.JArray.Parse(mappingsJson)
            Catch ex As Exception
                Return "Field mapping is not valid JSON: " & ex.Message
            End Try
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Sets the publish tag ids a preview build sees (like a live start of the format). When no tag positions are
    ''' known (the Message Schemas tab sends none) they are derived with the same rule resolution the Designer vault
    ''' publishing path uses, so a tagName field stamps each message with the position its tag occupies.
    ''' </summary>
    Private Sub SetPreviewTagsToPublish(tagsToPublish As String(), options As SchemaMessageOptions)
        ' With no tags, m_PublishTagIds and m_PublishTagPositions keep whatever they already
        ' hold.
        If tagsToPublish Is Nothing Then Return
        Dim listTagsAndAlias As New List(Of ClassTagNamesWithAlias)
        For i As Integer = 0 To (tagsToPublish.Length \ 2) - 1
            listTagsAndAlias.Add(New ClassTagNamesWithAlias(tagsToPublish(i * 2), tagsToPublish(i * 2 + 1)))
        Next
        m_PublishTagIds = ClassPublishTagRules.ListedTagIds(listTagsAndAlias.ToArray)
        If options Is Nothing OrElse options.TagPositions Is Nothing Then
            Try
                ' A failure in rule resolution leaves m_PublishTagPositions unset rather than
                ' failing the preview.
                m_PublishTagPositions = PublishTagPositions(ClassPublishTagRules.ResolveList(ClassPublishTagRules.CollapseDuplicates(listTagsAndAlias.ToArray)))
            Catch
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Produces a standalone formatter. logName is the name its log entries carry, and the
    ''' driver is fixed to MQTT.
    ''' </summary>
    Friend Shared Function CreateSchemaFormatter(logName As String) As ClassDriverInterfaceRuntime
        Dim runtime As New ClassDriverInterfaceRuntime()
        runtime.m_Name = logName
        runtime.m_Driver = DriverTypes.MQTT
        Return runtime
    End Function
    Friend Function FormatSchemaRecords(tagValues As List(Of Object), ByVal schemaJson As String, ByVal mappingsJson As String) As String()
        ' Refreshed on every call so each batch carries its own trigger time.
        m_PublishTriggerTimestamp = DateTime.UtcNow

        ' keepFailedTags is True, so output index i always matches tagValues(i), with Nothing
        ' for a tag that failed.
        Return BuildSchemaBasedFormat(tagValues, schemaJson, mappingsJson, True, Nothing)
    End Function

    ''' <summary>
    ''' Formats all Schema messages for a batch of tag values, honoring the requested options
    ''' (tag positions, custom format, batch indication). Errors are returned through
    ''' <paramref name="errorMessage"/> - "" on success - so the caller can hand the correct
    ''' status back to the OAS Connector.
    ''' </summary>
    Friend Function FormatSchemaMessages(tagValues As List(Of Object), ByVal schemaJson As String, ByVal mappingsJson As String, ByVal options As SchemaMessageOptions, ByRef errorMessage As String) As List(Of SchemaMessage)
        m_PublishTriggerTimestamp = DateTime.UtcNow

        Return BuildSchemaMessages(tagValues, schemaJson, mappingsJson, options, errorMessage)
    End Function

    ''' <summary>
    ''' Builds a JSON format message for each specified tag collection
    ''' </summary>
    ''' <param name="tagValues">A collection of values the desired fields are to be mapped</param>
    ''' <param name="schemaJson"></param>
    ''' <param name="mappingsJson"></param>
    ''' <param name="keepFailedTags">Include empty JSONs in outputs for failed tags. Used only by Export Tag format to keep tags with message payload at the same indexes.</param>
    ''' <param name="options">Message production options (tag positions, custom format, batch indication).</param>
    ''' <returns></returns>
    Private Function BuildSchemaBasedFormat(ByVal tagValues As List(Of Object), ByVal schemaJson As String, ByVal mappingsJson As String, Optional ByVal keepFailedTags As Boolean = False, Optional ByVal options As SchemaMessageOptions = Nothing) As String()
        ' Empty result we return in case we meet a severe error
        Dim errorResult As New List(Of String)
        ' The analysis covers the schema and the mappings together. A blocking finding refuses
        ' the whole batch before any record is built.
        Dim analysis = MessageSchemaAnalysis.Get(SchemaTextToAnalyse(schemaJson), mappingsJson)
        Dim refusal As MessageSchemaAnalysis.Finding = analysis.BlockingError(False)
        If refusal IsNot Nothing Then
            LogSchemaRefused(refusal)
            ' Refusal returns an empty array even when keepFailedTags is set, so index
            ' alignment does not hold in this case.
            Return errorResult.ToArray
        End If
        ' Stamp tagName fields with the publish position of the tag each message is built from, when the
        ' driver/caller supplies tag positions.
        ' Tag-collection records are built one instance per message. A caller that did not name the batching
        ' state (the Enterprise Integration path) gets this - instance-keyed - format.
        If analysis.HasTagCollections Then
            ' Batched is forced False so each tag value becomes its own message. Only Topic,
            ' SchemaName, DriverName and TagPositions are carried over from the caller's
            ' options.
            Dim collectionsOptions As New SchemaMessageOptions With {.Batched = False}
            If options IsNot Nothing Then
                collectionsOptions.Topic = options.Topic
                collectionsOptions.SchemaName = options.SchemaName
                collectionsOptions.DriverName = options.DriverName
                collectionsOptions.TagPositions = options.TagPositions
            End If
            ' One message per tag value index; an empty tagValues gives an empty result.
            For collection As Integer = 0 To tagValues.Count - 1
                ' IsNullOrEmpty(schemaJson) tells the builder the built-in ISA-95 schema is in
                ' use rather than a custom one.
                Dim instanceMessage = BuildTagCollectionMessage(tagValues, New List(Of Integer) From {collection}, analysis, String.IsNullOrEmpty(schemaJson), collectionsOptions)
                If instanceMessage IsNot Nothing Then
                    errorResult.Add(instanceMessage.Json)
                ElseIf keepFailedTags Then
                    errorResult.Add(Nothing)
                End If
            Next
            Return errorResult.ToArray
        End If

        ' Load the ISA95 schema
        Dim avroSchema As JObject = Nothing
        Dim schemaManager As KafkaSchemaManager = Nothing
        ' An empty schema selects the shared ISA-95 schema manager instead of a custom schema.
        If String.IsNullOrEmpty(schemaJson) Then
            ' Use existing ISA95 schema
            schemaManager = KafkaSchemaManager.Instance

            ' Without an initialized ISA-95 schema no record is built; the load error, if any,
            ' goes to the log.
            If Not schemaManager.IsInitialized Then
                OASLogs.LogSystemErrorWithStack(0, True, SchemaLogCategory, m_Name, "BuildSchemaBasedFormat", 1, "ISA-95 schema not initialized: " & If(schemaManager.LoadError?.Message, "Unknown error"), False, False, "", New StackFrame(0, True))
                Return errorResult.ToArray
            End If
            If schemaManager.ISA95SchemaRaw IsNot Nothing Then
                Try
                    ' A raw schema that fails to parse is ignored; avroSchema stays Nothing
                    ' and records are still built.
                    avroSchema = JObject.Parse(schemaManager.ISA95SchemaRaw)
                Catch
                End Try
            End If
        Else
            ' Use provided custom schema
            Try
                ' A custom schema that fails to parse is logged, but the build continues with
                ' avroSchema Nothing.
                avroSchema = JObject.Parse(schemaJson)
            Catch ex As Exception
                OASLogs.LogSystemError(0, True, SchemaLogCategory, m_Name, "BuildSchemaBasedFormat", 1, "Failed to parse custom AVRO schema: " & ex.Message, False, False, "")
            End Try
        End If

        ' Parse field mappings if provided
        Dim fieldMappings As JArray = Nothing
        ' Mappings that fail to parse leave fieldMappings Nothing, so every record falls back
        ' to the basic tagName/value/timestamp/quality shape.
        If Not String.IsNullOrEmpty(mappingsJson) Then
            Try
                fieldMappings = JArray.Parse(mappingsJson)
            Catch ex As Exception
                OASLogs.LogSystemError(0, True, SchemaLogCategory, m_Name, "BuildSchemaBasedFormat", 1, "Failed to parse field mappings: " & ex.Message, False, False, "")
            End Try
        End If

        ' Build tag collection records
        For Each tagValueObj In tagValues
            Try
                ' A value that is not ClassClientTagData throws here and is handled per item
                ' by the general catch; the rest of the batch continues.
                Dim tagData As ClassClientTagData = CType(tagValueObj, ClassClientTagData)
                ' Create record
                Dim record As New JObject()

                ' If mappings provided, apply field mapping
                If fieldMappings IsNot Nothing AndAlso fieldMappings.Count > 0 Then
                    ' Get all custom property names from field mappings
                    Dim customPropertiesForTag = FetchCustomPropertiesForTag(fieldMappings, tagData.TagName)
                    ' Build the context for the new Message Sources, driven by the validated format
                    Dim formatContext As SchemaFormatContext = Nothing
                    ' The format context is built only when the analysis uses the new Message
                    ' Sources; the 1 is passed as the record count for a single-tag record.
                    If analysis.UsesNewSources Then formatContext = NewSchemaFormatContext(analysis, String.IsNullOrEmpty(schemaJson), options, 1, tagData)
                    ' Apply field mappings
                    ApplyFieldMappings(record, fieldMappings, tagData, avroSchema, customPropertiesForTag, formatContext)

                Else
                    ' If no mappings, add basic ClientTagData fields
                    record.Add("tagName", tagData.TagName)
                    ' Add value 
                    record.Add("value", If(tagData.Value IsNot Nothing, JToken.FromObject(tagData.Value), JValue.CreateNull()))
                    ' Add timestamp in milliseconds
                    record.Add("timestamp", CType((tagData.TimeStamp.ToUniversalTime() - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds, Long))
                    ' Add quality enum string
                    record.Add("quality", tagData.Quality)
                End If
                ' Add record to the batch
                errorResult.Add(record.ToString(Formatting.None))

            Catch ex As EmptyVariableException
                ' The once-key is built from the message, not the tag name, so different tags
                ' failing for the same reason share one log entry.
                LogSchemaProblemOnce("tag|" & ex.Message, "Tag " & ex.TagName & " is not published: " & ex.Message & ".", "BuildSchemaMessages")
                If keepFailedTags Then errorResult.Add(Nothing) ' Add empty result to keep order of tag values
            Catch ex As Exception
                OASLogs.LogSystemErrorWithStack(0, True, SchemaLogCategory, m_Name, "BuildSchemaBasedFormat", 1, "Error building schema-based message: " & ex.Message, False, False, "", New StackFrame(0, True))
                If keepFailedTags Then errorResult.Add(Nothing) ' Add empty result to keep order of tag values
            End Try
        Next

        Return errorResult.ToArray
    End Function

    ''' <summary>
    ''' Determines the ISA95 data type for a given value
    ''' </summary>
    Private Function DetermineISA95DataType(value As Object) As String
        ' Nothing is typed as STRING.
        If value Is Nothing Then Return "STRING"

        Dim valueType = value.GetType()

        If valueType Is GetType(Boolean) Then Return "BOOLEAN"
        ' Only Byte, Int16 and Int32 map to INT. SByte and the unsigned types fall through to
        ' STRING.
        If valueType Is GetType(Int32) OrElse valueType Is GetType(Int16) OrElse valueType Is GetType(Byte) Then Return "INT"
        If valueType Is GetType(Int64) Then Return "LONG"
        If valueType Is GetType(Single) Then Return "FLOAT"
        ' Decimal is reported as DOUBLE and may lose precision when converted.
        If valueType Is GetType(Double) OrElse valueType Is GetType(Decimal) Then Return "DOUBLE"

        Return "STRING" ' Default fallback
    End Function

    ''' <summary>
    ''' Converts a raw value to the appropriate ISA95 primitive type
    ''' </summary>
    Private Function ConvertValueForISA95DataType(value As Object, dataType As String, quality As Boolean) As Object
        ' A value with bad quality is dropped (Nothing) whatever it holds.
        If Not quality Then Return Nothing
        If value Is Nothing Then Return Nothing

        Try
            Select Case dataType
                Case "BOOLEAN"
                    Return CBool(value)
                ' INT and LONG both become Long. CLng rounds to even, so 2.5 gives 2 and 3.5
                ' gives 4.
                Case "INT", "LONG"
                    Return CLng(value)
                Case "FLOAT", "DOUBLE"
                    Return CDbl(value)
                Case Else
                    Return value.ToString()
            End Select
        Catch
            ' A value that will not convert is sent as its string form; for example, "abc" for
            ' BOOLEAN stays "abc".
            Return value.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Determines quality severity based on OPC quality value
    ''' </summary>
    Private Function DetermineQualitySeverity(opcQuality As Integer) As String
        ' Simplified OPC to ISA95 mapping
        ' BAD: Any error or configuration issue
        ' UNCERTAIN: Overrange, sensor failure, last known value, etc.
        ' GOOD: Verified good quality

        If opcQuality = 0 OrElse opcQuality = 192 Then
            ' Both 0 and 192 count as GOOD. Any other non-negative value, such as 64, is
            ' UNCERTAIN.
            Return "GOOD"    ' Quality.Verified or Quality.Good
        ElseIf opcQuality >= &H80000000L OrElse opcQuality < 0 Then
            ' Any negative value (top bit set) is reported as BAD.
            Return "BAD"     ' Any error
        Else
            Return "UNCERTAIN"  ' Everything else (overrange, sensor failure, etc.)
        End If
    End Function

    ''' <summary>
    ''' Normalizes OPC quality to UA quality ranges (0x00000000 - 0xC0000000 and 0x80000000)
    ''' </summary>
    Private Function NormalizeOPCQualityToUA(opcQuality As Integer) As Integer
        ' 192 and 0 both normalize to 0.
        If opcQuality = 192 Then    ' Quality.Verified is &HC0 (192)
            Return 0
        ElseIf opcQuality = 0 Then
            Return 0
        ElseIf opcQuality >= &H80000000L OrElse opcQuality < 0 Then
            ' &H80000000 as an Integer literal is Int32.MinValue, the single BAD code.
            Return &H80000000  ' Error/BAD quality
        ElseIf opcQuality >= &H40000000 Then
            ' Any value from &H40000000 up is collapsed to the base uncertain code: &H40000005
            ' gives &H40000000. Smaller positive values such as 5 pass through unchanged.
            Return &H40000000  ' Uncertain quality  
        Else
            Return opcQuality ' Pass through other values
        End If
    End Function

    ''' <summary>
    ''' Fetches custom properties needed for the given field mappings
    ''' </summary>
    Private Function FetchCustomPropertiesForTag(fieldMappings As JArray, tagPath As String) As Dictionary(Of String, Object)
        ' Collects the distinct custom property names any mapping refers to, so the tag is
        ' read once for all of them.
        Dim customPropertiesNeeded As New List(Of String)
        For Each mapping As JObject In fieldMappings
            Dim source As String = mapping.Value(Of String)("source")
            Dim tagProperty As String = mapping.Value(Of String)("tagProperty")

            ' Only a "tag-property" mapping whose tagProperty is "Custom" names a custom
            ' property directly.
            If source = "tag-property" AndAlso tagProperty = "Custom" Then
                Dim customPropertyName As String = mapping.Value(Of String)("customPropertyName")
                If Not String.IsNullOrEmpty(customPropertyName) AndAlso Not customPropertiesNeeded.Contains(customPropertyName) Then
                    customPropertiesNeeded.Add(customPropertyName.Trim)
                End If

            ElseIf source = "custom-format" Then
                ' Custom format rules reference tag properties by name ({}) - collect them all
                For Each propertyName In MessageFormatPattern.Parse(mapping.Value(Of String)("pattern")).PropertyNames
                    ' Names from patterns are compared case-insensitively, matching the result
                    ' dictionary's comparer.
                    If Not customPropertiesNeeded.Contains(propertyName, StringComparer.OrdinalIgnoreCase) Then
                        customPropertiesNeeded.Add(propertyName)
                    End If
                Next
            End If
        Next
        Dim customProperties As Dictionary(Of String, Object) = Nothing
        ' A Nothing tagPath or no needed names skips the read entirely.
        If customPropertiesNeeded.Count > 0 AndAlso tagPath IsNot Nothing Then
            FetchCustomPropertiesForTags(customPropertiesNeeded, New List(Of String) From {tagPath}).TryGetValue(tagPath, customProperties)
        End If
        ' Never returns Nothing; missing properties simply have no key in a case-insensitive
        ' dictionary.
        Return If(customProperties, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Fetches one set of custom properties for every named tag path. The tags' vQTs are read as a single VL request, so the whole tag collection message build costs one synchronous
    ''' client transaction, whatever the number of tags. Custom properties share their tag's vQT, so each path is truncated to its tag first. A tag path which cannot be read
    ''' is left out of the result - the caller falls back to a single tag read of its own.
    ''' </summary>
    Private Function FetchCustomPropertiesForTags(customPropertyNames As List(Of String), tagPaths As List(Of String)) As Dictionary(Of String, Dictionary(Of String, Object))
        ' Paths are keyed case-sensitively; each path's property dictionary is
        ' case-insensitive.
        Dim customPropertiesByPath As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.Ordinal)
        If customPropertyNames Is Nothing OrElse customPropertyNames.Count = 0 OrElse tagPaths Is Nothing Then Return customPropertiesByPath

        Dim readPaths As New List(Of String)
        Dim readTargets As New List(Of Dictionary(Of String, Object))
        Dim readNames As New List(Of String)
        For Each tagPath In tagPaths
            ' Duplicate paths are read once and share one dictionary.
            If tagPath Is Nothing OrElse customPropertiesByPath.ContainsKey(tagPath) Then Continue For
            Dim customProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ' Every non-Nothing path gets an entry, even one that is skipped below, so callers
            ' find an empty dictionary rather than no key.
            customPropertiesByPath(tagPath) = customProperties
            Dim pathParts = tagPath.Split("."c)
            If pathParts.Length < 2 Then Continue For
            ' Drops the last path segment and appends each property name. For example, with
            ' property Units, "Plant.Line1.Temp.Value" reads "Plant.Line1.Temp.Units".
            Dim tagTruncated As String = String.Join(".", pathParts.Take(pathParts.Length - 1))
            For Each customPropertyName In customPropertyNames
                ' readPaths, readTargets and readNames are parallel lists; index i in each
                ' must describe the same read, since results are matched back by position.
                readPaths.Add(tagTruncated & "." & customPropertyName)
                readTargets.Add(customProperties)
                readNames.Add(customPropertyName)
            Next
        Next

        If readPaths.Count = 0 Then Return customPropertiesByPath

        Dim tagsToRead As String() = readPaths.ToArray
        Try
            ' One synchronous read covers every property of every tag in the batch.
            Dim objectsRead = OASTags.SyncReadTags("YOUR_TAG_ACCESS_KEY", "", tagsToRead, False, True)
            If objectsRead Is Nothing Then Return customPropertiesByPath
            Dim opcResult = TryCast(objectsRead, Object())
            ' A usable result is an object array of at least 3 elements, with values at index
            ' 1 and status codes at index 2.
            If opcResult Is Nothing OrElse opcResult.Length < 3 Then Return customPropertiesByPath
            Dim tagValues = TryCast(opcResult(1), Object())
            Dim tagStatus = TryCast(opcResult(2), Integer())
            If tagValues Is Nothing Then Return customPropertiesByPath
            ' Bounded by the shorter of the request and the returned values, so a short reply
            ' cannot index past either list.
            For i As Integer = 0 To Math.Min(readNames.Count - 1, tagValues.Length - 1)
                ' A status of 0, or no status for that index, accepts the value; any other
                ' status leaves the property absent.
                If tagStatus Is Nothing OrElse i >= tagStatus.Length OrElse tagStatus(i) = 0 Then
                    readTargets(i)(readNames(i)) = tagValues(i)
                End If
            Next
        Catch ex As Exception
            ' The first path is named with a count of the rest. Properties filled before the
            ' exception are kept in the result.
            OASLogs.LogSystemError(0, False, SchemaLogCategory, m_Name, "FetchCustomPropertiesForTag", 1, $"Failed to batch read custom properties for tag '{tagPaths(0)}'{If(tagPaths.Count > 1, $" and {tagPaths.Count - 1} more", "")}: {ex.Message}", False, False, "")
        End Try
        Return customPropertiesByPath
    End Function

    ''' <summary>
    ''' Applies field mappings to build custom record structure
    ''' </summary>
    Private Sub ApplyFieldMappings(record As JObject, fieldMappings As JArray, tagValue As ClassClientTagData,
                                   schemaObject As JObject, customProperties As Dictionary(Of String, Object),
                                   Optional context As SchemaFormatContext = Nothing)
        ' Group mappings by their target object path
        Dim mappingsByPath As New Dictionary(Of String, List(Of JObject))

        For Each mapping As JObject In fieldMappings
            Dim ProductVariantName As String = mapping.Value(Of String)("fieldName")
            ' A mapping without a fieldName is skipped.
            If String.IsNullOrEmpty(ProductVariantName) Then Continue For

            ' Split the field name into object path and particular target field
            Dim objectPath As String = ""
            Dim actualFieldName As String = ProductVariantName

            ' The split is at the last dot: "header.meta.site" gives path "header.meta" and
            ' field "site".
            If ProductVariantName.Contains(".") Then
                Dim lastDotIndex As Integer = ProductVariantName.LastIndexOf("."c)
                objectPath = ProductVariantName.Substring(0, lastDotIndex)
                actualFieldName = ProductVariantName.Substring(lastDotIndex + 1)
            End If

            ' Group mappings by object path
            If Not mappingsByPath.ContainsKey(objectPath) Then
                mappingsByPath(objectPath) = New List(Of JObject)()
            End If

            ' Mark this mapping with the actual field name for processing
            Dim clonedMapping = DirectCast(mapping.DeepClone(), JObject)
            clonedMapping("actualFieldName") = actualFieldName
            mappingsByPath(objectPath).Add(clonedMapping)
        Next

        ' First handle root level fields (objectPath = "")
        If mappingsByPath.ContainsKey("") Then
            ' Root-level fields are written before any nested path is created.
            For Each mapping In mappingsByPath("")
                Dim actualFieldName As String = mapping.Value(Of String)("actualFieldName")
                Dim rootMappedValue = GetMappedValue(mapping, tagValue, customProperties, context)
                ' A Nothing mapped value leaves the field absent rather than writing null.
                If rootMappedValue IsNot Nothing Then record(actualFieldName) = rootMappedValue
            Next
        End If

        ' Now handle fields in nested objects
        For Each kvp As KeyValuePair(Of String, List(Of JObject)) In mappingsByPath
            ' Root-level mappings were already applied above.
            If String.IsNullOrEmpty(kvp.Key) Then Continue For

            ' Navigate/create the object path
            Dim pathParts As String() = kvp.Key.Split("."c)
            Dim currentObject As JObject = record
            Dim pathCreationFailed As Boolean = False

            ' A "[]" segment always writes into the first array element. Every mapping under
            ' "items[]" fills the same object, giving "items":[{...}].
            For i As Integer = 0 To pathParts.Length - 1
                Dim part As String = pathParts(i)

                ' Check if this part is an array
                If part.EndsWith("[]", StringComparison.Ordinal) Then
                    ' Remove the "[]" to get the actual field name
                    part = part.Substring(0, part.Length - 2)

                    ' Check if array already exists
                    Dim existingArray As JArray = TryCast(currentObject(part), JArray)

                    If existingArray Is Nothing Then
                        ' Check if an existing value is something other than an array
                        If currentObject(part) IsNot Nothing AndAlso currentObject(part).Type <> JTokenType.Null Then
                            ' Conflict - existing value is not an array
                            pathCreationFailed = True
                            ' A conflicting existing value skips every mapping for this path;
                            ' other paths still apply.
                            Exit For
                        End If

                        ' Create new array
                        existingArray = New JArray()
                        ' A JSON null is replaced by the new array.
                        currentObject(part) = existingArray
                    End If

                    ' Handle empty arrays by creating first item if needed
                    If existingArray.Count = 0 Then
                        existingArray.Add(New JObject())
                    End If

                    ' Use first object in array
                    Dim firstItemAsObject As JObject = TryCast(existingArray(0), JObject)
                    If firstItemAsObject Is Nothing Then
                        ' Array item isn't an object
                        pathCreationFailed = True
                        Exit For
                    End If

                    ' Later segments continue inside the array's first object.
                    currentObject = firstItemAsObject
                Else
                    ' Regular object navigation
                    If currentObject(part) Is Nothing Then
                        ' Create new nested object if path doesn't exist
                        currentObject(part) = New JObject()
                    End If

                    ' Try to navigate into this nested object
                    Dim asObject As JObject = TryCast(currentObject(part), JObject)
                    ' A key that is absent is created as an object, but an existing JSON null
                    ' or scalar is not, so it ends in the conflict branch.
                    If asObject Is Nothing Then
                        ' Path exists but points to a non-object value
                        pathCreationFailed = True
                        Exit For
                    End If

                    currentObject = asObject
                End If
            Next

            ' A path that could not be navigated is dropped without a log entry.
            If pathCreationFailed Then Continue For

            ' Apply all field mappings to this object
            For Each mapping In kvp.Value
                Dim actualFieldName As String = mapping.Value(Of String)("actualFieldName")
                Dim nestedMappedValue = GetMappedValue(mapping, tagValue, customProperties, context)
                ' As at the root, a Nothing value leaves the field untouched.
                If nestedMappedValue IsNot Nothing Then currentObject(actualFieldName) = nestedMappedValue
            Next
        Next

        ' Important: Ensure that all nested records exist from the schema
        ' even if they weren't targeted by any mapping
        EnsureNestedRecordsExist(record, schemaObject)

    End Sub

End Class
