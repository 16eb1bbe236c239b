Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

''' <summary>
''' Builds the Default Kafka message schema with its field names changed to the
''' names a driver publishes under in its publish settings.
''' </summary>
Friend NotInheritable Class KafkaDefaultSchema
    ''' <summary>
    ''' The pattern needs at least one character, so an empty name never matches and is reported
    ''' as blank.
    ''' </summary>
    Private Shared ReadOnly m_AvroName As New Regex("^[A-Za-z_][A-Za-z0-9_]*$", RegexOptions.Compiled)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The Default schema for the driver's publish settings. <see cref="ForSettings"/>
    ''' is used when all tags go to one topic or schema registry is enabled, and
    ''' <see cref="ForTopicPerTag"/> otherwise. On failure empty text is returned
    ''' and errorText says why.
    ''' </summary>
    Friend Shared Function ForDriver(ByVal allTagsAsOneTopic As Boolean, ByVal enableSchemaRegistry As Boolean, ByVal valuesId As String, ByVal tagId As String, ByVal valueId As String, ByVal includeQuality As Boolean, ByVal qualityId As String, ByVal includePayloadTimestamp As Boolean, ByVal payloadTimestampId As String, ByVal includeTimestamp As Boolean, ByVal timestampId As String, ByRef errorText As String) As String
        ' With schema registry enabled, ForSettings returns the Default text unchanged
        ' whatever the publish names are.
        If allTagsAsOneTopic OrElse enableSchemaRegistry Then
            Return ForSettings(enableSchemaRegistry, valuesId, tagId, valueId, includeQuality, qualityId, includeTimestamp, timestampId, errorText)
        End If

        ' Only this path uses the payload timestamp. The all-tags path ignores
        ' includePayloadTimestamp.
        Return ForTopicPerTag(valueId, includeQuality, qualityId, includePayloadTimestamp, payloadTimestampId, includeTimestamp, timestampId, errorText)
    End Function

    ''' <summary>
    ''' The schema for a publisher carrying all tags together: the Default
    ''' schema's array of values, with its field names changed to those the
    ''' driver publishes with.
    ''' </summary>
    Friend Shared Function ForSettings(ByVal enableSchemaRegistry As Boolean, ByVal valuesId As String, ByVal tagId As String, ByVal valueId As String, ByVal includeQuality As Boolean, ByVal qualityId As String, ByVal includeTimestamp As Boolean, ByVal timestampId As String, ByRef errorText As String) As String
        errorText = ""

        Dim defaultText As String = KafkaSchemaManager.Instance.DefaultSchemaRaw
        If defaultText Is Nothing Then defaultText = ""

        If valuesId Is Nothing Then valuesId = ""
        If tagId Is Nothing Then tagId = ""
        If valueId Is Nothing Then valueId = ""
        If qualityId Is Nothing Then qualityId = ""
        If timestampId Is Nothing Then timestampId = ""

        'With schema registry enabled the default text is returned unchanged.
        If enableSchemaRegistry Then
            Return defaultText
        End If

        'When the publish settings are the Default schema's own names, the schema
        'is returned as it was written.
        If valuesId = "values" AndAlso tagId = "id" AndAlso valueId = "value" AndAlso
           (Not includeQuality OrElse qualityId = "quality") AndAlso
           (Not includeTimestamp OrElse timestampId = "timestamp") Then
            Return defaultText
        End If

        ' When there is no Default schema text, empty text is returned and errorText stays
        ' empty.
        If defaultText = "" Then Return ""

        Try
            Dim doc As JObject = JObject.Parse(defaultText)

            'The values array and the four fields each of its entries carries.
            Dim values As JObject = FindField(TryCast(doc("fields"), JArray), "values")
            Dim tagFields As JArray = TryCast(values?.SelectToken("type.items.fields"), JArray)
            Dim tagIdField As JObject = FindField(tagFields, "id")
            Dim valueField As JObject = FindField(tagFields, "value")
            Dim qualityField As JObject = FindField(tagFields, "quality")
            Dim timestampField As JObject = FindField(tagFields, "timestamp")
            ' All four fields must exist even when quality or timestamp is not included,
            ' because a field that is not included can still be added under a free name.
            If tagIdField Is Nothing OrElse valueField Is Nothing OrElse qualityField Is Nothing OrElse timestampField Is Nothing Then
                errorText = "The built-in Default schema does not have the fields this engine expects, so it cannot be matched to the driver's publish names."
                Return ""
            End If

            ' The values name is checked here but never claimed, because it names the outer
            ' field while the claimed names belong to the inner record. A tag field may
            ' therefore share the values name.
            If Not m_AvroName.IsMatch(valuesId) Then
                errorText = NotAName("Publish Values Id", valuesId)
                Return ""
            End If

            values("name") = New JValue(valuesId)

            'The tag ID comes first, then the value, then the optional quality and
            'timestamp.
            Dim taken As New Dictionary(Of String, String)(StringComparer.Ordinal)
            Dim fields As New JArray()

            'A Publish Tag Id holding several names separated by "|" gets one field
            'for each name, in order, each made nullable with a null default.
            Dim groupedTagIds As Boolean = tagId.Contains("|")
            ' For example, "Area|Line|Tag" gives the fields Area, Line and Tag. "A||B" or a
            ' trailing "|" gives an empty name, which fails as blank. "A|A" fails as listed
            ' more than once.
            Dim tagIds() As String = If(groupedTagIds, tagId.Split("|"c), {tagId})
            For Each oneTagId In tagIds
                errorText = Claim(taken, "Publish Tag Id", oneTagId)
                If errorText <> "" Then Return ""

                ' Each name gets its own copy, because the name and type are set on the copy
                ' and one template serves every name.
                Dim tagField As JObject = DirectCast(tagIdField.DeepClone(), JObject)
                tagField("name") = New JValue(oneTagId)
                If groupedTagIds Then
                    tagField("type") = New JArray("null", "string")
                    tagField("default") = JValue.CreateNull()
                End If

                fields.Add(tagField)
            Next

            errorText = Claim(taken, "Publish Value Id", valueId)
            If errorText <> "" Then Return ""
            valueField("name") = New JValue(valueId)
            fields.Add(valueField)

            errorText = AddOptionals(fields, taken, {qualityField, timestampField}, {"Publish Quality Id", "Publish Timestamp Id"}, {qualityId, timestampId}, {includeQuality, includeTimestamp})
            If errorText <> "" Then Return ""

            ' The entry's fields are replaced as a whole, so any other field the Default entry
            ' had is not carried over.
            values.SelectToken("type.items")("fields") = fields

            Return doc.ToString(Newtonsoft.Json.Formatting.Indented)
        Catch ex As Exception
            ' Any failure to parse the Default text or read its shape ends here with empty
            ' text and the reason in errorText.
            errorText = "The Default schema could not be matched to the driver's publish names: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The schema for a publisher carrying each tag on its own topic: a tag
    ''' value record built from the entry of the Default schema's array of
    ''' values, with its field names changed to those the driver publishes with.
    ''' </summary>
    Friend Shared Function ForTopicPerTag(ByVal valueId As String, ByVal includeQuality As Boolean, ByVal qualityId As String, ByVal includePayloadTimestamp As Boolean, ByVal payloadTimestampId As String, ByVal includeTimestamp As Boolean, ByVal timestampId As String, ByRef errorText As String) As String
        errorText = ""

        Dim defaultText As String = KafkaSchemaManager.Instance.DefaultSchemaRaw
        If defaultText Is Nothing Then defaultText = ""

        If valueId Is Nothing Then valueId = ""
        If qualityId Is Nothing Then qualityId = ""
        If payloadTimestampId Is Nothing Then payloadTimestampId = ""
        If timestampId Is Nothing Then timestampId = ""

        If defaultText = "" Then Return ""

        Try
            Dim doc As JObject = JObject.Parse(defaultText)

            'The values array's entry record and the fields that record carries.
            Dim values As JObject = FindField(TryCast(doc("fields"), JArray), "values")
            Dim tagRecord As JObject = TryCast(values?.SelectToken("type.items"), JObject)
            Dim tagFields As JArray = TryCast(tagRecord?("fields"), JArray)
            Dim valueField As JObject = FindField(tagFields, "value")
            Dim qualityField As JObject = FindField(tagFields, "quality")
            Dim timestampField As JObject = FindField(tagFields, "timestamp")
            If valueField Is Nothing OrElse qualityField Is Nothing OrElse timestampField Is Nothing Then
                errorText = "The built-in Default schema does not have the fields this engine expects, so it cannot be matched to the driver's publish names."
                Return ""
            End If

            ' The comparison is ordinal, so names that differ only in case count as different
            ' and do not clash.
            Dim taken As New Dictionary(Of String, String)(StringComparer.Ordinal)
            Dim fields As New JArray()

            'The value comes first, then the quality, the payload timestamp when it
            'is included (a copy of the timestamp field with its own doc), and the
            'timestamp.
            errorText = Claim(taken, "Publish Value Id", valueId)
            If errorText <> "" Then Return ""
            valueField("name") = New JValue(valueId)
            fields.Add(valueField)

            Dim [optional] As New List(Of JObject) From {qualityField}
            Dim labels As New List(Of String) From {"Publish Quality Id"}
            Dim names As New List(Of String) From {qualityId}
            Dim included As New List(Of Boolean) From {includeQuality}

            If includePayloadTimestamp Then
                ' The copy is taken before the timestamp field is renamed, so it keeps the
                ' timestamp's type. It is always included, so an invalid or taken payload name
                ' is an error.
                Dim payloadField As JObject = DirectCast(timestampField.DeepClone(), JObject)
                payloadField("doc") = New JValue("Time the message was built, in the format defined by driver configuration")
                [optional].Add(payloadField)
                labels.Add("Publish Payload Timestamp Id")
                names.Add(payloadTimestampId)
                included.Add(True)
            End If
            ' The timestamp goes last, after the payload timestamp, whether or not it is
            ' included.
            [optional].Add(timestampField)
            labels.Add("Publish Timestamp Id")
            names.Add(timestampId)
            included.Add(includeTimestamp)

            errorText = AddOptionals(fields, taken, [optional].ToArray(), labels.ToArray(), names.ToArray(), included.ToArray())
            If errorText <> "" Then Return ""

            'The record takes the entry record's name, the schema's namespace, and
            'the schema's name as an alias.
            Dim tagValueRecord As New JObject()
            tagValueRecord("type") = New JValue("record")
            ' When the entry record has no name, the record is named "TagValue".
            tagValueRecord("name") = New JValue(If(tagRecord.Value(Of String)("name"), "TagValue"))
            If doc("namespace") IsNot Nothing Then tagValueRecord("namespace") = doc("namespace").DeepClone()
            ' A missing schema name reads as Nothing, which VB compares equal to "", so no
            ' alias is added for it.
            If doc.Value(Of String)("name") <> "" Then tagValueRecord("aliases") = New JArray(doc.Value(Of String)("name"))
            tagValueRecord("doc") = New JValue("Default OAS Kafka message format with one tag value per topic")
            tagValueRecord("fields") = fields

            Return tagValueRecord.ToString(Newtonsoft.Json.Formatting.Indented)
        Catch ex As Exception
            errorText = "The Default schema could not be matched to the driver's publish names: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Adds the optional fields to the end of the fields. Included fields must
    ''' claim their names; a field that is not included is still added when its
    ''' name is free.
    ''' </summary>
    Private Shared Function AddOptionals(ByVal localFields As JArray, ByVal localTaken As Dictionary(Of String, String), ByVal localOptional As JObject(), ByVal localLabels() As String, ByVal localNames() As String, ByVal localIncluded() As Boolean) As String
        'Included fields claim their names first, so an included field's name is
        'never taken by one that is not included.
        Dim carry(localOptional.Length - 1) As Boolean

        ' This first pass must finish before the second pass, so an included field always gets
        ' its name even when a field that is not included lists it too.
        For index As Integer = 0 To localOptional.Length - 1
            If Not localIncluded(index) Then Continue For

            Dim errorText As String = Claim(localTaken, localLabels(index), localNames(index))
            If errorText <> "" Then Return errorText

            carry(index) = True
        Next

        For index As Integer = 0 To localOptional.Length - 1
            If localIncluded(index) Then Continue For

            ' A field that is not included is added only when its name is valid and still
            ' free. An invalid or clashing name drops the field with no error, and a name it
            ' claims here blocks later fields that are not included.
            carry(index) = Claim(localTaken, localLabels(index), localNames(index)) = ""
        Next

        ' Fields are appended in the order of the arrays passed in, not in the order they
        ' claimed their names.
        For index As Integer = 0 To localOptional.Length - 1
            If Not carry(index) Then Continue For

            localOptional(index)("name") = New JValue(localNames(index))
            localFields.Add(localOptional(index))
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Claims a name for a field of the schema, or says why the name the driver
    ''' uses for it can not be.
    ''' </summary>
    Private Shared Function Claim(ByVal localTaken As Dictionary(Of String, String), ByVal localLabel As String, ByVal localName As String) As String
        If Not m_AvroName.IsMatch(localName) Then Return NotAName(localLabel, localName)

        If localTaken.ContainsKey(localName) Then
            ' The same label can claim twice only through a grouped Publish Tag Id, so this
            ' case is a name repeated within that list.
            If localTaken(localName) = localLabel Then
                Return localLabel & " lists """ & localName & """ more than once. Each field in an AVRO message needs its own name."
            End If

            Return localTaken(localName) & " and " & localLabel & " are both """ & localName & """. Each field in an AVRO message needs its own name."
        End If

        localTaken(localName) = localLabel
        Return ""
    End Function

    Private Shared Function NotAName(ByVal localLabel As String, ByVal localName As String) As String
        If localName = "" Then Return localLabel & " is blank, and an AVRO field has to have a name."
        Return localLabel & " """ & localName & """ cannot be an AVRO field name. Use letters, digits and underscores, not starting with a digit."
    End Function

    Private Shared Function FindField(ByVal localFields As JArray, ByVal localName As String) As JObject
        If localFields Is Nothing Then Return Nothing
        For Each localField In localFields
            Dim field As JObject = TryCast(localField, JObject)
            ' The first entry with a matching name is returned.
            If field IsNot Nothing AndAlso field.Value(Of String)("name") = localName Then Return field
        Next
        Return Nothing
    End Function
End Class
