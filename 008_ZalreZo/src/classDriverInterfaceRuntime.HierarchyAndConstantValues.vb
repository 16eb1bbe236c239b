' Turns a tag's dotted path into ISA-95 hierarchy values, formats constant field values and
' timestamps for Kafka output, fills in missing nested record and map fields from an Avro-style
' JSON schema, and applies oBIX property settings. GetHierarchyValue and BuildEquipmentHierarchy
' share the same path handling: they drop the last two path segments, then test each remaining
' prefix against OASTagGroups.GetGroupFromBase, starting from the deepest one and moving toward
' the root. Groups whose level is Unassigned are ignored. FormatConstantValue and
' ConvertConstantToType pass anything they don't handle themselves to ConvertValueToFieldType.
' SetProperties_oBIX writes the m_oBIX_ fields, and oBIXReconnectSignature reads a subset of those
' fields to build a single comparable string.
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports MTConnect
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports Avro.Generic
Imports Azure
Imports Azure.Data.SchemaRegistry
Imports Azure.Identity
Imports Azure.Messaging.EventHubs
Imports Azure.Messaging.EventHubs.Producer
Imports Confluent.Kafka
Imports Confluent.SchemaRegistry
Imports Microsoft.Azure.Data.SchemaRegistry.ApacheAvro
Imports Microsoft.Azure.Devices
Imports Microsoft.Azure.Devices.Client
Imports Microsoft.Win32

Imports NModbus

Imports BrateRa

Partial Public Class ClassDriverInterfaceRuntime

#Region "Entry - GetHierarchyValue Function - helper function to determine hierarchy field value"

    ' Extracts hierarchy value from tag path based on configured hierarchy level
    Private Function GetHierarchyValue(mapping As JObject, tagValue As ClassClientTagData, fieldType As String) As JToken
        ' Get the configured hierarchy level
        Dim hierarchyLevel As String = mapping.Value(Of String)("hierarchyLevel")
        ' A missing key gives Nothing from Value(Of String), so both an absent and a blank
        ' hierarchyLevel select the Enterprise lookup.
        If String.IsNullOrWhiteSpace(hierarchyLevel) Then
            hierarchyLevel = "Enterprise"
        End If
        ' Split tag name by dots
        Dim TagPath() As String = tagValue.TagName.Split("."c)

        ' Check if tag has deep enough structure
        If TagPath.Length <= 2 Then
            ' A name with only a group and a tag, such as "G.Tag", has no parent groups, so there
            ' is nothing to resolve and the result is JSON null.
            Return JValue.CreateNull()
        End If

        ' Build list of parent path segments (excluding last 2 elements: tagGroup and tagName)
        Dim parentSegments As New List(Of String)
        ' Collects every segment except the last two. For "Site1.Line1.G.Tag" this leaves Site1
        ' and Line1, because the upper bound Length-3 keeps indices 0 and 1 of 4.
        For i As Integer = 0 To TagPath.Length - 3
            parentSegments.Add(TagPath(i))
        Next

        ' Handle TagGroupPath special case
        If hierarchyLevel = "TagGroupPath" Then
            ' TagGroupPath skips all group lookups and returns the joined parents as they are,
            ' empty segments included; the example above gives "Site1.Line1".
            Return New JValue(String.Join(".", parentSegments))
        End If

        ' Find hierarchy value by walking up the group path
        For i As Integer = parentSegments.Count - 1 To 0 Step -1
            ' Builds prefixes from the deepest outward: first "Site1.Line1", then "Site1". The
            ' first prefix that matches returns, so the nearest ancestor at the requested level
            ' wins.
            Dim currentPath As String = String.Join(".", parentSegments.Take(i + 1))
            Dim currentGroup As ClassGroup = OASTagGroups.GetGroupFromBase(currentPath)

            ' If group exists and has valid level
            If currentGroup IsNot Nothing AndAlso currentGroup.Isa95Level <> Isa95Level.Unassigned Then
                ' Determine the name to use
                Dim groupName As String = If(String.IsNullOrEmpty(currentGroup.ExportNameOverride),
                                            currentGroup.Name, currentGroup.ExportNameOverride)

                ' Check if this group's level matches the configured level
                Dim levelMatches As Boolean = False
                ' The default output is the export name override when it is set, otherwise the
                ' group name; only the ID and Type cases below replace it.
                Dim outputValue As String = groupName

                ' An unrecognised hierarchyLevel string matches none of these cases, so
                ' levelMatches stays False for every group and the function ends with JSON null.
                Select Case hierarchyLevel
                    Case "Enterprise"
                        levelMatches = (currentGroup.Isa95Level = Isa95Level.Enterprise)
                    Case "Site"
                        levelMatches = (currentGroup.Isa95Level = Isa95Level.Site)
                    Case "SiteID"
                        If currentGroup.Isa95Level = Isa95Level.Site Then
                            levelMatches = True
                            ' SiteID falls back to Name, not ExportNameOverride, so a site with an
                            ' override but no SiteId outputs its raw name here and its override
                            ' under "Site".
                            outputValue = If(String.IsNullOrEmpty(currentGroup.SiteId), currentGroup.Name, currentGroup.SiteId)
                        End If
                    Case "Area"
                        levelMatches = (currentGroup.Isa95Level = Isa95Level.Area)
                    Case "WorkCenter"
                        levelMatches = (currentGroup.Isa95Level = Isa95Level.WorkCenter)
                    Case "WorkCenterType"
                        If currentGroup.Isa95Level = Isa95Level.WorkCenter Then
                            levelMatches = True
                            ' A WorkCenter group without a type still counts as a match and
                            ' returns an empty string rather than null, which ends the walk at
                            ' that group.
                            outputValue = If(currentGroup.Isa95WorkCenterType.HasValue,
                                            currentGroup.Isa95WorkCenterType.Value.ToString(), "")
                        End If
                    Case "WorkUnit"
                        levelMatches = (currentGroup.Isa95Level = Isa95Level.WorkUnit)
                    Case "WorkUnitType"
                        If currentGroup.Isa95Level = Isa95Level.WorkUnit Then
                            levelMatches = True
                            ' Same rule as WorkCenterType: an untyped WorkUnit yields "" and stops
                            ' the search at the first WorkUnit ancestor.
                            outputValue = If(currentGroup.Isa95WorkUnitType.HasValue,
                                            currentGroup.Isa95WorkUnitType.Value.ToString(), "")
                        End If
                    Case "WorkUnitID"
                        If currentGroup.Isa95Level = Isa95Level.WorkUnit Then
                            levelMatches = True
                            outputValue = If(String.IsNullOrEmpty(currentGroup.WorkUnitId),
                                            currentGroup.Name, currentGroup.WorkUnitId)
                        End If
                    Case "EquipmentModule"
                        levelMatches = (currentGroup.Isa95Level = Isa95Level.EquipmentModule)
                    Case "EquipmentModuleID"
                        If currentGroup.Isa95Level = Isa95Level.EquipmentModule Then
                            levelMatches = True
                            outputValue = If(String.IsNullOrEmpty(currentGroup.EquipmentModuleId),
                                            currentGroup.Name, currentGroup.EquipmentModuleId)
                        End If
                    Case "ControlModule"
                        levelMatches = (currentGroup.Isa95Level = Isa95Level.ControlModule)
                    Case "ControlModuleID"
                        If currentGroup.Isa95Level = Isa95Level.ControlModule Then
                            levelMatches = True
                            outputValue = If(String.IsNullOrEmpty(currentGroup.ControlModuleId),
                                            currentGroup.Name, currentGroup.ControlModuleId)
                        End If
                End Select

                ' When the level doesn't match, the loop moves on to the next shorter prefix
                ' rather than returning.
                If levelMatches Then
                    Return New JValue(outputValue)
                End If
            End If
        Next

        ' No matching group found
        Return JValue.CreateNull()
    End Function

#End Region

#Region "Entry - FormatConstantValue Function - Format constant value according to format option"

    ' Formats a constant value according to the specified format option
    Private Function FormatConstantValue(constantValue As String, fieldType As String, format As String, mapping As JObject) As JToken
        ' Handle empty constant
        If String.IsNullOrEmpty(constantValue) Then
            ' Null or empty constants become JSON null before the format is considered, so no
            ' format option ever sees an empty string.
            Return JValue.CreateNull()
        End If

        ' Apply format option
        Select Case format
            ' A missing format (Nothing or "") is treated the same as "as-is", so the value is
            ' converted by field type.
            Case "as-is", Nothing, ""
                Return ConvertValueToFieldType(constantValue, fieldType)

            Case "force-string"
                Return New JValue(constantValue)

            Case "parse-numeric"
                Dim numericValue As Double
                ' Double.TryParse uses the current culture. Text that doesn't parse is emitted
                ' unchanged as a string rather than failing.
                If Double.TryParse(constantValue, numericValue) Then
                    Return New JValue(numericValue)
                Else
                    Return New JValue(constantValue)
                End If

            Case "round-int"
                Dim numericValue As Double
                If Double.TryParse(constantValue, numericValue) Then
                    ' CLng rounds to the nearest whole number with ties going to the even number,
                    ' so "2.5" gives 2, "3.5" gives 4 and "-1.7" gives -2.
                    Return New JValue(CLng(numericValue))
                Else
                    Return New JValue(constantValue)
                End If

            Case "bool-true-false"
                Dim boolValue As Boolean
                ' Boolean.TryParse accepts only "True" or "False" in any letter case. Otherwise
                ' any nonzero number is true, so "0" gives false and "2" gives true, and
                ' non-numeric text such as "yes" gives false.
                If Boolean.TryParse(constantValue, boolValue) Then
                    Return New JValue(boolValue)
                End If
                ' Handle numeric input
                Dim numericValue As Double
                If Double.TryParse(constantValue, numericValue) Then
                    Return New JValue(numericValue <> 0)
                End If
                Return New JValue(False)

            Case "bool-0-1"
                Dim boolValue As Boolean
                If Boolean.TryParse(constantValue, boolValue) Then
                    ' Uses the same parsing as bool-true-false but emits Long 1 or 0. For example
                    ' "True" gives 1, "0.0" gives 0 and unparseable text gives 0.
                    Return New JValue(If(boolValue, 1L, 0L))
                End If
                ' Handle numeric input
                Dim numericValue As Double
                If Double.TryParse(constantValue, numericValue) Then
                    Return New JValue(If(numericValue <> 0, 1L, 0L))
                End If
                Return New JValue(0L)

            Case "custom-bool"
                ' The replacement strings come from the same mapping object on every call, so each
                ' mapping can define its own true and false outputs.
                Dim customTrueValue As String = mapping.Value(Of String)("customTrueValue")
                Dim customFalseValue As String = mapping.Value(Of String)("customFalseValue")
                Dim boolValue As Boolean
                If Boolean.TryParse(constantValue, boolValue) Then
                    Return New JValue(If(boolValue, customTrueValue, customFalseValue))
                End If
                ' Handle numeric input
                Dim numericValue As Double
                If Double.TryParse(constantValue, numericValue) Then
                    Return New JValue(If(numericValue <> 0, customTrueValue, customFalseValue))
                End If
                ' Text that is neither a boolean nor a number falls back to the false value,
                ' matching the other boolean formats.
                Return New JValue(customFalseValue)

            Case Else
                Return ConvertValueToFieldType(constantValue, fieldType)
        End Select
    End Function

    ' Converts a constant value to the field type
    Private Function ConvertConstantToType(constantValue As String, fieldType As String) As JToken
        ' Applies the same empty-to-null rule as FormatConstantValue but does no format handling.
        If String.IsNullOrEmpty(constantValue) Then
            Return JValue.CreateNull()
        End If

        Return ConvertValueToFieldType(constantValue, fieldType)
    End Function

#End Region

#Region "Entry - EnsureNestedRecordsExist Function - ensure parent record structure exists for nested fields"

    ' Ensures JSON structure has required nested records for Avro compliance
    ' When a field name contains dots (e.g., "valueTrait.value"), this ensures the parent "valueTrait" record exists
    Private Sub EnsureNestedRecordsExist(record As JObject, schemaObject As JObject)
        ' With no schema, or a schema without a fields array, the record is left unchanged.
        If schemaObject Is Nothing Then Exit Sub

        ' Get fields array from schema
        Dim fieldsArray As JArray = TryCast(schemaObject("fields"), JArray)
        If fieldsArray Is Nothing Then Exit Sub

        ' Check each field that might be a nested record
        For Each schemaFieldToken As JToken In fieldsArray
            ' Each entry in fields is expected to be a JSON object; DirectCast throws if an entry
            ' is anything else.
            Dim schemaField As JObject = DirectCast(schemaFieldToken, JObject)

            ' Get field name and type
            Dim fieldName As String = schemaField.Value(Of String)("name")
            Dim fieldTypeToken As JToken = schemaField("type")

            ' Check if this field is a record type
            Dim isRecordType As Boolean = False
            Dim recordType As JObject = Nothing

            ' Only an inline type object with "type": "record" counts. A field whose type is a
            ' string name or a union array is never given a nested object here.
            If TypeOf fieldTypeToken Is JObject Then
                Dim typeObj As JObject = DirectCast(fieldTypeToken, JObject)
                Dim typeName As String = typeObj.Value(Of String)("type")
                If typeName = "record" Then
                    isRecordType = True
                    recordType = typeObj
                End If
            End If

            ' If this is a record type and not present in our data, create it
            If isRecordType AndAlso record(fieldName) Is Nothing Then
                ' Create empty object for the nested record
                Dim nestedRecord As New JObject

                ' Add all fields to the nested record with null values
                Dim nestedFieldsArray As JArray = TryCast(recordType("fields"), JArray)
                ' The check above uses record(fieldName) Is Nothing, which is true only when the
                ' key is absent. A field already present, even with an explicit JSON null, is left
                ' untouched.
                If nestedFieldsArray IsNot Nothing Then
                    For Each nestedFieldToken As JToken In nestedFieldsArray
                        Dim nestedField As JObject = DirectCast(nestedFieldToken, JObject)
                        Dim nestedFieldName As String = nestedField.Value(Of String)("name")

                        Dim nestedFieldType As JToken = nestedField("type")
                        ' Every nested field is set to null whatever its type. Only one level is
                        ' created: a record nested inside the nested record gets null, not an
                        ' object.
                        If TypeOf nestedFieldType Is JArray Then
                            ' Union type - set to null
                            nestedRecord(nestedFieldName) = JValue.CreateNull
                        Else
                            ' Simple or complex type - set to null
                            nestedRecord(nestedFieldName) = JValue.CreateNull
                        End If
                    Next
                End If

                ' Attach the nested record to the parent record
                record(fieldName) = nestedRecord
            End If

            ' Check if this field is a map type and not present in our data, create empty object
            Dim isMapType As Boolean = False

            ' Map detection is a separate check on the same type token, so a field is handled as a
            ' record or as a map depending on its "type" value.
            If TypeOf fieldTypeToken Is JObject Then
                Dim typeObj As JObject = DirectCast(fieldTypeToken, JObject)
                Dim typeName As String = typeObj.Value(Of String)("type")
                If typeName = "map" Then
                    isMapType = True
                End If
            End If

            ' If this is a map type and not present in our data, create empty object for maps
            If isMapType AndAlso record(fieldName) Is Nothing Then
                ' Create empty object for the map (valid JSON for maps)
                Dim mapObject As New JObject()
                ' An empty object is a valid value for an empty map, whereas null would not be
                ' allowed unless the schema lists null in a union.
                record(fieldName) = mapObject
            End If
        Next
    End Sub

#End Region

#Region "Entry - FormatISO8601Timestamp Function - format timestamps in ISO 8601 format"

    ' Helper function to format timestamps as ISO 8601 in UTC
    Private Shared Function FormatISO8601Timestamp(timestamp As DateTime) As String
        ' Only Local times are converted. Utc and Unspecified values are formatted as they are
        ' with "Z" appended, so Unspecified is taken to be UTC. The "fff" pattern keeps
        ' milliseconds and drops any finer fraction.
        If timestamp.Kind = DateTimeKind.Local Then
            Return timestamp.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "Z"
        End If

        Return timestamp.ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "Z"
    End Function

#End Region

#Region "Entry - FormatKafkaTimestamp Function - formats timestamp based on configured type"

    ' Formats timestamp according to configured type for Kafka
    Private Function FormatKafkaTimestamp(timestamp As DateTime, timestampType As ClassOASProperties.TimestampTypes, timestampFormat As String) As Object
        ' The result is a String, Integer or Long depending on the type, so callers receive it as
        ' Object.
        Select Case timestampType
            Case ClassOASProperties.TimestampTypes.ISO_x_8601
                Return FormatISO8601Timestamp(timestamp)

            Case ClassOASProperties.TimestampTypes.Unix
                Dim unixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
                ' As in FormatISO8601Timestamp, an Unspecified kind is taken as UTC. CInt rounds
                ' to the nearest second rather than truncating.
                Return CInt((If(timestamp.Kind = DateTimeKind.Unspecified, DateTime.SpecifyKind(timestamp, DateTimeKind.Utc), timestamp).ToUniversalTime() - unixEpoch).TotalSeconds)

            Case ClassOASProperties.TimestampTypes.Unix_x_ms
                Dim unixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
                ' Same conversion as Unix but in milliseconds; CLng rounds any fraction of a
                ' millisecond to the nearest whole value.
                Return CLng((If(timestamp.Kind = DateTimeKind.Unspecified, DateTime.SpecifyKind(timestamp, DateTimeKind.Utc), timestamp).ToUniversalTime() - unixEpoch).TotalMilliseconds)

            Case ClassOASProperties.TimestampTypes.Ticks
                ' Ticks are returned raw with no kind conversion, so a Local timestamp yields
                ' local ticks, unlike the Unix options.
                Return timestamp.Ticks

            Case ClassOASProperties.TimestampTypes.Custom
                Try
                    ' The custom pattern is applied to the timestamp as given, without conversion
                    ' to UTC, and uses the current culture. An invalid pattern throws
                    ' FormatException, which is caught below.
                    Return timestamp.ToString(timestampFormat)
                Catch
                    ' Fallback to ISO 8601 if custom format fails
                    Return FormatISO8601Timestamp(timestamp)
                End Try

            Case Else
                ' Any other timestamp type uses the same ISO 8601 output as ISO_x_8601.
                Return FormatISO8601Timestamp(timestamp)
        End Select
    End Function

#End Region

#Region "Entry - BuildEquipmentHierarchy Function - builds equipment hierarchy JSON object with only existing fields"

    ' Builds equipment hierarchy JSON object with only fields that exist in the schema
    Private Function BuildEquipmentHierarchy(tagPath As String, schemaManager As KafkaSchemaManager) As JObject
        ' The object contains only the hierarchy fields the schema lists, so output never has keys
        ' that the schema doesn't know about.
        Dim hierarchyObject As New JObject()

        ' Get list of equipment hierarchy field names from schema
        Dim equipmentFields As List(Of String) = schemaManager.GetEquipmentHierarchyFieldNames()

        ' Initialize all hierarchy fields that exist in the schema to null
        For Each fieldName As String In equipmentFields
            ' Every listed field starts with a null value, so a level with no matching group still
            ' appears in the output as null.
            hierarchyObject.Add(fieldName, Nothing)
        Next

        ' Extract hierarchy values from tag path
        Try
            Dim pathParts() As String = tagPath.Split("."c)

            ' Must have at least tagGroup and tagName
            If pathParts.Length <= 2 Then
                ' Paths with only a group and a tag return the object with all fields still null.
                Return hierarchyObject
            End If

            ' Build hierarchy from parent segments (walking up from deepest)
            Dim parentSegments As New List(Of String)
            For i As Integer = 0 To pathParts.Length - 3
                parentSegments.Add(pathParts(i))
            Next

            ' Walk up the hierarchy to find matching levels
            For i As Integer = parentSegments.Count - 1 To 0 Step -1
                Dim currentPath As String = String.Join(".", parentSegments.Take(i + 1))
                Dim currentGroup As ClassGroup = OASTagGroups.GetGroupFromBase(currentPath)

                ' Unknown prefixes and groups with Unassigned level add nothing, so gaps in the
                ' group tree leave the corresponding fields null.
                If currentGroup IsNot Nothing AndAlso currentGroup.Isa95Level <> Isa95Level.Unassigned Then
                    Dim groupName As String = If(String.IsNullOrEmpty(currentGroup.ExportNameOverride),
                                                currentGroup.Name,
                                                currentGroup.ExportNameOverride)

                    ' Map group to hierarchy field and populate if field exists in schema
                    Select Case currentGroup.Isa95Level
                        Case Isa95Level.Enterprise
                            If equipmentFields.Contains("enterprise") Then
                                hierarchyObject("enterprise") = groupName
                            End If

                        Case Isa95Level.Site
                            If equipmentFields.Contains("site") Then
                                hierarchyObject("site") = groupName
                            End If
                            ' The ID fields are written only when non-empty. Unlike
                            ' GetHierarchyValue's SiteID case there is no fallback to the group
                            ' name, so a site without a SiteId leaves siteId null.
                            If Not String.IsNullOrEmpty(currentGroup.SiteId) AndAlso equipmentFields.Contains("siteId") Then
                                hierarchyObject("siteId") = currentGroup.SiteId
                            End If

                        Case Isa95Level.Area
                            If equipmentFields.Contains("area") Then
                                hierarchyObject("area") = groupName
                            End If

                        Case Isa95Level.WorkCenter
                            If equipmentFields.Contains("workCenter") Then
                                hierarchyObject("workCenter") = groupName
                            End If
                            If currentGroup.Isa95WorkCenterType.HasValue AndAlso equipmentFields.Contains("workCenterType") Then
                                ' The type enum is written by its name through ToString; an
                                ' untyped WorkCenter leaves workCenterType null, not an empty
                                ' string.
                                hierarchyObject("workCenterType") = currentGroup.Isa95WorkCenterType.Value.ToString()
                            End If

                        Case Isa95Level.WorkUnit
                            If equipmentFields.Contains("workUnit") Then
                                hierarchyObject("workUnit") = groupName
                            End If
                            If currentGroup.Isa95WorkUnitType.HasValue AndAlso equipmentFields.Contains("workUnitType") Then
                                hierarchyObject("workUnitType") = currentGroup.Isa95WorkUnitType.Value.ToString()
                            End If
                            If Not String.IsNullOrEmpty(currentGroup.WorkUnitId) AndAlso equipmentFields.Contains("workUnitId") Then
                                ' workUnit, workUnitType and workUnitId are each set
                                ' independently, so a schema can include any subset of them.
                                hierarchyObject("workUnitId") = currentGroup.WorkUnitId
                            End If

                        Case Isa95Level.EquipmentModule
                            If equipmentFields.Contains("equipmentModule") Then
                                hierarchyObject("equipmentModule") = groupName
                            End If
                            If Not String.IsNullOrEmpty(currentGroup.EquipmentModuleId) AndAlso equipmentFields.Contains("equipmentModuleId") Then
                                hierarchyObject("equipmentModuleId") = currentGroup.EquipmentModuleId
                            End If

                        Case Isa95Level.ControlModule
                            If equipmentFields.Contains("controlModule") Then
                                hierarchyObject("controlModule") = groupName
                            End If
                            If Not String.IsNullOrEmpty(currentGroup.ControlModuleId) AndAlso equipmentFields.Contains("controlModuleId") Then
                                hierarchyObject("controlModuleId") = currentGroup.ControlModuleId
                            End If
                    End Select
                End If
            Next

        Catch ex As Exception
            ' Errors are logged rather than thrown, and the fields filled before the failure are
            ' kept in the returned object.
            OASLogs.LogSystemErrorWithStack(ErrorBehavior.WriteToLog,
                                     True,
                                     SchemaLogCategory,
                                     m_Name,
                                     "BuildEquipmentHierarchy",
                                     1,
                                     "Error building equipment hierarchy for tag " & tagPath & ": " & ex.Message,
                                     False, False, "", New StackFrame(0, True))
        End Try

        Return hierarchyObject
    End Function

    ' Builds groupPath array for Kafka schema JSON
    ' Extracts group hierarchy from tag path (excludes tagGroup and tagName)
    Private Function BuildGroupPath(tagPath As String) As JArray
        ' Empty segments are dropped, so "A..B.G.Tag" gives ["A","B"]. GetHierarchyValue's
        ' TagGroupPath output, by contrast, keeps the empty segment and gives "A..B".
        Dim groupPathArray As New JArray()

        Try
            Dim pathParts() As String = tagPath.Split("."c)

            ' Build group path array from the segments before the last 2 elements
            If pathParts.Length > 2 Then
                ' Same bound as the hierarchy walk: the last two segments, the group and the tag,
                ' are always excluded.
                For i As Integer = 0 To pathParts.Length - 3
                    If Not String.IsNullOrEmpty(pathParts(i)) Then
                        groupPathArray.Add(pathParts(i))
                    End If
                Next
            End If

        Catch ex As Exception
            ' On error the log entry names the tag, and whatever elements were added so far are
            ' returned.
            OASLogs.LogSystemErrorWithStack(ErrorBehavior.WriteToLog,
                                     True,
                                     SchemaLogCategory,
                                     m_Name,
                                     "BuildGroupPath",
                                     1,
                                     "Error building group path for tag " & tagPath & ": " & ex.Message,
                                     False, False, "", New StackFrame(0, True))
        End Try

        Return groupPathArray
    End Function

#End Region

#Region "Entry - SetProperties_oBIX Sub - set oBIX runtime properties"

    Private Sub SetProperties_oBIX(PropertyName As String, Value As Object)

        ' Property names not listed here are ignored with no error, so this sub only reacts to the
        ' oBIX names.
        Select Case PropertyName
            Case "oBIX_LobbyUrl" : m_oBIX_LobbyUrl = CType(Value, String)
            Case "Failover_oBIX_LobbyUrl" : m_Failover_oBIX_LobbyUrl = CType(Value, String)
            ' Enum properties are converted by ClassDriverInterface.oBIXEnumValue, which is given
            ' the field's current value along with the incoming value.
            Case "oBIX_Version" : m_oBIX_Version = ClassDriverInterface.oBIXEnumValue(Of ClassOASProperties.oBIXVersions)(Value, m_oBIX_Version)
            Case "oBIX_Binding" : m_oBIX_Binding = ClassDriverInterface.oBIXEnumValue(Of ClassOASProperties.oBIXBindings)(Value, m_oBIX_Binding)
            Case "oBIX_Encoding" : m_oBIX_Encoding = ClassDriverInterface.oBIXEnumValue(Of ClassOASProperties.oBIXEncodings)(Value, m_oBIX_Encoding)
            Case "oBIX_ReadMode" : m_oBIX_ReadMode = ClassDriverInterface.oBIXEnumValue(Of ClassOASProperties.oBIXReadModes)(Value, m_oBIX_ReadMode)
            ' CType to Int32 or Boolean throws InvalidCastException when the value can't be
            ' converted; the field keeps its old value in that case.
            Case "oBIX_WatchLease" : m_oBIX_WatchLease = CType(Value, Int32)
            Case "oBIX_MaxItemsPerRequest" : m_oBIX_MaxItemsPerRequest = CType(Value, Int32)
            ' Import-alarms and alarm-type both go through oBIXAlarmSettingsSet, each passing the
            ' other setting's current value, so the two always reach it as a pair.
            Case "oBIX_ImportAlarms" : oBIXAlarmSettingsSet(CType(Value, Boolean), m_oBIX_AlarmType)
            Case "oBIX_AlarmSubjectHref" : m_oBIX_AlarmSubjectHref = CType(Value, String)
            Case "oBIX_AlarmType" : oBIXAlarmSettingsSet(m_oBIX_ImportAlarms, ClassDriverInterface.oBIXEnumValue(Of ClassOASProperties.AEAlarmTypes)(Value, m_oBIX_AlarmType))
            Case "oBIX_AlarmGroupSource" : m_oBIX_AlarmGroupSource = ClassDriverInterface.oBIXEnumValue(Of ClassOASProperties.oBIXAlarmGroupSources)(Value, m_oBIX_AlarmGroupSource)
            Case "oBIX_AlarmGroup" : m_oBIX_AlarmGroup = CType(Value, String)
            Case "oBIX_AlarmGroupChild" : m_oBIX_AlarmGroupChild = CType(Value, String)
            Case "oBIX_AlarmPriorityChild" : m_oBIX_AlarmPriorityChild = CType(Value, String)
            Case "oBIX_AlarmDefaultPriority" : m_oBIX_AlarmDefaultPriority = CType(Value, Int32)
            Case "oBIX_AlarmAckRemote" : m_oBIX_AlarmAckRemote = CType(Value, Boolean)
        End Select

    End Sub

#End Region

#Region "Entry - oBIXReconnectSignature Function - generates a connection-settings signature for IsReconnectRequired"

    Private Function oBIXReconnectSignature() As String
        ' The null-character separator keeps adjacent values from running together, so "ab"+"c"
        ' and "a"+"bc" give different signatures. Watch lease, max items per request and the alarm
        ' group and priority settings are not included, so changing only those leaves the
        ' signature unchanged.
        Return String.Join(vbNullChar, New String() {m_oBIX_LobbyUrl, m_Failover_oBIX_LobbyUrl, m_oBIX_Version.ToString, m_oBIX_Binding.ToString, m_oBIX_Encoding.ToString, m_oBIX_ReadMode.ToString, m_oBIX_ImportAlarms.ToString, m_oBIX_AlarmSubjectHref, m_oBIX_AlarmType.ToString})
    End Function

#End Region

End Class
