Imports System.Collections.Concurrent
Imports OASEngine.Platform
Imports OASEngine.Scripting
Imports OASEngineService.OASPlatformService
Imports System.Net.Mail
Imports NormeTra.UaBase
Imports UaClientComplex
Imports BACnet

Imports System.Xml.Serialization
Imports Newtonsoft.Json.Linq

Imports MongoDB.Bson
Imports OASEngine.Runtime
Imports protobuf.OPCSystems
Imports OASEngine.Scripting.Languages

Imports OASDriverInterface.Addressing

Partial Public Class ClassDriverInterfaceRuntime

	Private Function GetMappedValue(mapping As JObject, tagValue As ClassClientTagData, customProperties As Dictionary(Of String, Object), Optional context As SchemaFormatContext = Nothing) As JToken
		Dim source As String = mapping.Value(Of String)("source")
		Dim fieldType As String = mapping.Value(Of String)("fieldType")
		Dim result As JToken

		Select Case source
			Case "custom-format"
				result = New JValue(FormatPatternText(MessageFormatPattern.Parse(mapping.Value(Of String)("pattern")), tagValue,
							customProperties, context))

			Case "sequence"
				result = GetSequenceValue(mapping, tagValue, fieldType, context)

			Case "tag-property"
				result = GetTagPropertyValue(mapping, tagValue, fieldType, customProperties)

			Case "constant"
				Dim constantValue As String = mapping.Value(Of String)("constantValue")
				Dim format As String = mapping.Value(Of String)("format")
				result = FormatConstantValue(constantValue, fieldType, format, mapping)

			Case "hierarchy"
				result = GetHierarchyValue(mapping, tagValue, fieldType)

			Case "system-timestamp"
				' Read on each call, so two such fields in one message can differ.
				result = FormatTimestamp(Date.UtcNow, fieldType, mapping.Value(Of String)("format"), mapping)

			Case "publish-timestamp"
				' Until the field is assigned this is Date's default, 0001-01-01.
				result = FormatTimestamp(m_PublishTriggerTimestamp, fieldType, mapping.Value(Of String)("format"), mapping)

			' Returns Nothing rather than a JSON null, so callers must handle both.
			Case "db-timestamp"
				' Database-generated timestamp: skipped at the generic mapping level.
				result = Nothing

			Case "uuid"
				result = FormatUuid(mapping.Value(Of String)("format"))

			Case "pipe-id", "channel-id", "stream-offset"
				' Pipe / channel / frame-header fields are populated by the
				' pipe-output block builder from the tag's unified addressing
				' properties (PipeID / ChannelID / FrameHeader* / channel-
				' scoped UNS sources). Skipped at the generic mapping level so
				' non-pipe schema formats that legitimately use the "pipeId" /
				' "channelId" name prefix don't pick up pipe-specific source types from
				' user-defined mappings copied from the Pipe Output default.
				result = Nothing

			' VB string comparison treats Nothing and "" as equal, so an empty source also lands
			' here.
			Case "null", Nothing
				result = GetEmptyValueForFieldType(fieldType)

			Case Else
				result = GetEmptyValueForFieldType(fieldType)
		End Select

		Return result
	End Function

	''' <summary>
	''' Generates a UUID value in the requested format. "uuid" produces the RFC 4122 string form,
	''' "uuid-compact" produces the same digits with the hyphen separators removed.
	''' </summary>
	Private Function FormatUuid(format As String) As JToken
		' Trimmed and case-insensitive; any other value gives the hyphenated 36-character form,
		' "uuid-compact" the 32-digit form.
		Dim normalized As String = If(format, "").Trim().ToLowerInvariant()
		Select Case normalized
			Case "uuid-compact"
				Return New JValue(Guid.NewGuid().ToString("N"))
			Case Else
				Return New JValue(Guid.NewGuid().ToString("D"))
		End Select
	End Function

	''' <summary>
	''' Returns the correct empty JToken for a given ISA-95 fieldType when no value is available.
	''' Used by sources like hierarchy, tag-property, sequence, and custom-format when the source
	''' returns nothing. This prevents type mismatches in downstream code that casts the result.
	''' </summary>
	Private Function GetEmptyValueForFieldType(fieldType As String) As JToken
		' Exact, case-insensitive match; a Nothing fieldType gives null.
		Select Case fieldType?.ToLowerInvariant()
			Case "map"
				Return New JObject()
			Case "array"
				Return New JArray()
			Case Else
				Return JValue.CreateNull()
		End Select
	End Function

	Private Function GetTagPropertyValue(mapping As JObject, tagValue As ClassClientTagData, fieldType As String, customProperties As Dictionary(Of String, Object)) As JToken
		Dim tagProperty As String = mapping.Value(Of String)("tagProperty")
		Dim format As String = mapping.Value(Of String)("format")

		Select Case tagProperty
			Case "Value"
				Return FormatTagValue(tagValue.Value, tagValue.Quality, fieldType, format, mapping)
			Case "Timestamp"
				Return FormatTimestamp(tagValue.TimeStamp, fieldType, format, mapping)

			Case "TagName"
				' For now, let's assume "GroupName.TagName" as Tag name could already have all of the previous setups in it
				Dim tagNameParts = tagValue.TagName.Split("."c)
				Dim formattedTagName As String

				If tagNameParts.Length >= 2 Then
					' "Area.Group.Tag" becomes "Group.Tag"; a name without dots is returned
					' unchanged.
					formattedTagName = tagNameParts(tagNameParts.Length - 2) & "." & tagNameParts(tagNameParts.Length - 1)
				Else
					formattedTagName = tagValue.TagName
				End If

				Return New JValue(formattedTagName)

			Case "TagPath"
				If fieldType IsNot Nothing AndAlso fieldType.Contains("array") Then
					' Create an array representation of the tag path
					Dim pathArray As New JArray()
					For Each pathPart In tagValue.TagName.Split("."c)
						pathArray.Add(pathPart)
					Next
					Return pathArray
				Else
					' Treat as a hierarchy string
					Return New JValue(tagValue.TagName)
				End If

			Case "GroupPath"
				Dim tagNameParts = tagValue.TagName.Split("."c)
				Dim groupNames As New JArray()
				' Drops the last two parts: "A.B.C.Tag" gives ["A","B"] or "A.B". Fewer than three
				' parts give an empty array or "".
				If tagNameParts.Length > 2 Then
					For f As Integer = 0 To tagNameParts.Length - 3
						groupNames.Add(tagNameParts(f))
					Next
				End If

				' As with TagPath, a Nothing fieldType gives the string form.
				If fieldType IsNot Nothing AndAlso fieldType.Contains("array") Then
					Return groupNames
				Else
					Return New JValue(String.Join(".", groupNames.Select(Function(t) t.ToString())))
				End If
			Case "Quality"
				Return FormatQuality(tagValue.Quality, tagValue.OPCQuality, fieldType, format, mapping)

			Case "QualitySeverity"
				' Ignores the mapping's format.
				Return New JValue(If(tagValue.Quality, "GOOD", "BAD"))

			Case "TagID"
				' For publish messages, use the generated PublishId instead of PLC's TagID
				' Messages queue per-tag so publish ID matches within a message
				Dim kafkaData = TryCast(tagValue, ClassKafkaPublishTagData)
				If kafkaData IsNot Nothing Then
					Return New JValue(kafkaData.PublishId)
				Else
					' Try to find Publish ID from our stored dictionary
					Dim publishId As String = Nothing
					' The dictionary is keyed by the full tag name; a missing or empty ID gives
					' null.
					If m_PublishTagIds.TryGetValue(tagValue.TagName, publishId) AndAlso Not String.IsNullOrEmpty(publishId) Then
						Return New JValue(publishId)
					End If
					' No publish ID found - return null
					Return JValue.CreateNull()
				End If
			Case "DataType"
				Dim oPLCDataType As String = DetermineISA95DataType(tagValue.Value)
				Return New JValue(oPLCDataType)

			Case "Custom"
				Dim customPropertyName As String = mapping.Value(Of String)("customPropertyName")
				If String.IsNullOrEmpty(customPropertyName) Then
					Return JValue.CreateNull()
				End If
				Dim customValue As Object = Nothing
				If customProperties IsNot Nothing AndAlso customProperties.TryGetValue(customPropertyName, customValue) Then
					If customValue Is Nothing Then Return JValue.CreateNull()
					' Passes quality True, so bad reading quality does not null a custom property.
					Return FormatTagValue(customValue, True, fieldType, format, mapping)
				End If
				Return JValue.CreateNull()

		End Select

		' Unknown properties get null even for map or array field types.
		Return JValue.CreateNull()
	End Function
	Private Function FormatTagValue(value As Object, quality As Boolean, fieldType As String, format As String, mapping As JObject) As JToken

		' Bad quality yields null for every format, including force-string and custom-bool.
		If value Is Nothing OrElse Not quality Then
			Return JValue.CreateNull
		End If

		Select Case format
			Case "as-is"
				Return JToken.FromObject(value)

			Case "force-string"
				' Force the value into a string no matter what
				Return New JValue(value.ToString())

			Case "parse-numeric"
				' Parse the value into a double, used for data that will come with CSV as strings but represent numbers
				Dim parsedValue As Double
				' CSV text writes a decimal point whatever the machine's culture, so the value is read
				' in the invariant culture. Unparsable text falls back to the raw value.
				If Double.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture, parsedValue) Then
					Return New JValue(parsedValue)
				Else
					Return JToken.FromObject(value)
				End If

			Case "round-int"
				' Round the value to the nearest integer
				Dim doubleValue As Double
				If Double.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture, doubleValue) Then
					' Math.Round uses banker's rounding by default, so 2.5 becomes 2 and 3.5
					' becomes 4; a double beyond the Long range makes CLng throw.
					Return New JValue(CLng(Math.Round(doubleValue)))
				Else
					Return JToken.FromObject(value)
				End If

			Case "bool-true-false"
				' Represent the value as a boolean true/false
				Return New JValue(CBool(value))

			Case "bool-0-1"
				' Digitals get represented as 0 and 1 instead of true/false
				Return New JValue(If(CBool(value), 1, 0))

			Case "custom-bool"
				' Give the user freedom to enter a string for True and False values at publish time
				Dim trueValue = mapping.Value(Of String)("customTrueValue")
				Dim falseValue = mapping.Value(Of String)("customFalseValue")
				Return New JValue(If(CBool(value), trueValue, falseValue))
			Case Else
				Return ConvertValueToFieldType(value, fieldType)

		End Select

	End Function

	Private Function ConvertValueToFieldType(value As Object, fieldType As String) As JToken
		If value Is Nothing Then
			Return JValue.CreateNull()
		End If
		' A union type such as ["null","double"] resolves to its first non-null entry, here
		' "double". Text that fails to parse keeps the raw string. An all-null array leaves the
		' JSON text, which falls to Case Else. fieldType must not be Nothing here.
		If fieldType.StartsWith("[") Then
			Dim fieldTypeArray As JArray
			Try
				fieldTypeArray = JArray.Parse(fieldType)
				For Each candidateType In fieldTypeArray
					If candidateType.ToString() <> "null" Then
						fieldType = candidateType.ToString()
						Exit For
					End If
				Next
			Catch
				' no-op, fieldType is not an array of data types but rather a single type
			End Try
		End If

		Select Case fieldType.ToLower()
			Case "double", "float"
				Dim doubleValue As Double
				If Double.TryParse(value.ToString(), doubleValue) Then
					Return New JValue(doubleValue)
				Else
					Return JValue.FromObject(value)
				End If

			Case "long", "int"
				Dim longValue As Long
				' "3.7" fails Long.TryParse and is passed through as-is rather than truncated.
				If Long.TryParse(value.ToString(), longValue) Then
					Return New JValue(longValue)
				Else
					Return JValue.FromObject(value)
				End If

			Case "boolean"
				Return New JValue(CBool(value))

			Case "string"
				Return New JValue(value.ToString())

			Case Else
				Return JValue.FromObject(value)

		End Select

	End Function

	Private Shared Function FormatISO8601RoundTrip(timestamp As Date) As String
		' Unspecified timestamps (e.g. signal timestamps read from the S7 wire)
		' are declared as UTC so their numeric time is emitted under a Z suffix.
		' Local and UTC timestamps are converted to UTC so the trailing "Z"
		' suffix matches the timestamp's actual moment.
		If timestamp.Kind = DateTimeKind.Unspecified Then
			' An Unspecified 10:00 is emitted as 10:00 with a Z suffix, with no shift.
			Return DateTime.SpecifyKind(timestamp, DateTimeKind.Utc).ToString("O")
		End If
		Return timestamp.ToUniversalTime().ToString("O")
	End Function

	Private Function FormatTimestamp(timestamp As Date, fieldType As String, format As String, mapping As JObject) As JToken
		Select Case format
			Case "iso8601"
				Return New JValue(FormatISO8601RoundTrip(timestamp))
			Case "epoch-sec"
				Dim unixEpoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
				' As in the iso8601 path, an Unspecified timestamp is taken as UTC. CLng also rounds
				' half-to-even, so 1.5 s becomes 2.
				Dim epochSeconds As Long = CLng((If(timestamp.Kind = DateTimeKind.Unspecified, DateTime.SpecifyKind(timestamp, DateTimeKind.Utc), timestamp).ToUniversalTime() - unixEpoch).TotalSeconds)
				Return New JValue(epochSeconds)
			Case "epoch-milli"
				Dim unixEpoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
				Dim epochMilliseconds As Long = CLng((If(timestamp.Kind = DateTimeKind.Unspecified, DateTime.SpecifyKind(timestamp, DateTimeKind.Utc), timestamp).ToUniversalTime() - unixEpoch).TotalMilliseconds)
				Return New JValue(epochMilliseconds)
			Case "ticks"
				' Raw 100-ns ticks since year 1, with no UTC conversion.
				Return New JValue(timestamp.Ticks)
			Case "custom"
				' Read the user-supplied .NET format string out of the mapping when present; the
				' mapping is optional so this also tolerates untouched default mappings.
				Dim customFormat As String = Nothing
				If mapping IsNot Nothing Then
					customFormat = mapping.Value(Of String)("customTimestampFormat")
				End If
				If String.IsNullOrEmpty(customFormat) Then
					Return New JValue(FormatISO8601RoundTrip(timestamp))
				End If
				' Uses the current culture and the timestamp's own Kind; an invalid pattern throws
				' FormatException.
				Return New JValue(timestamp.ToString(customFormat))
			Case Else
				' Substring match, so any type name containing "int" or "long" gets epoch
				' milliseconds. fieldType must not be Nothing.
				If fieldType.ToLower().Contains("long") OrElse fieldType.ToLower().Contains("int") Then
					Dim unixEpoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
					Dim epochMilliseconds As Long = CLng((If(timestamp.Kind = DateTimeKind.Unspecified, DateTime.SpecifyKind(timestamp, DateTimeKind.Utc), timestamp).ToUniversalTime() - unixEpoch).TotalMilliseconds)
					Return New JValue(epochMilliseconds)
				Else
					Return New JValue(FormatISO8601RoundTrip(timestamp))
				End If
		End Select
	End Function

	Private Function FormatQuality(quality As Boolean, opcQuality As Int16, fieldType As String, format As String, mapping As JObject) As JToken
		Select Case format
			Case "bool-true-false"
				Return New JValue(quality)
			Case "bool-0-1"
				Return New JValue(If(quality, 1, 0))
			Case "custom-bool"
				Dim trueValue = mapping.Value(Of String)("customTrueValue")
				Dim falseValue = mapping.Value(Of String)("customFalseValue")
				Return New JValue(If(quality, trueValue, falseValue))
			Case Else
				If fieldType.ToLower().Contains("boolean") Then
					Return New JValue(quality)
				ElseIf fieldType.ToLower().Contains("int") OrElse fieldType.ToLower().Contains("long") Then
					' The raw OPC quality code, not the boolean.
					Return New JValue(opcQuality)
				Else
					Return New JValue(If(quality, "GOOD", "BAD"))
				End If
		End Select
	End Function

End Class
