' Builds, once per schema and mapping text pair, a summary of a record-style JSON schema and its
' mapping rows, and keeps it in a shared cache that Get fills on a miss. The constructor parses
' both texts and walks the schema first. That walk records a simplified type for every field path
' and registers each field marked as a tag array or tag map. Only then are the mapping rows read,
' because ReadRow matches each row's fieldName against those collections and looks up field types.
' Each row becomes an outer row or a key, value or element row of a collection, and problems go
' into three finding lists that BlockingError and SaveError read in priority order.
Option Explicit On
Option Strict On
Imports System.Collections.Concurrent
Imports Newtonsoft.Json.Linq

''' <summary>
''' A one-pass analysis of an adapter Message Schema and Mapping, cached per schema/mapping pair.
''' 
''' It records where the tag arrays and tag maps are, what a tag property mapped inside one hangs on,
''' which field names are Custom Format properties, and which problems could be found.
''' 
''' Everything here is a fact about the configured schema and the configured mapping. None of it
''' depends on the data of one run, so it is safe to cache per schema and mapping pair.
''' </summary>
Friend NotInheritable Class MessageSchemaAnalysis

	Friend Const TagArrayAttribute As String = "oasTagArray"
	Friend Const TagMapAttribute As String = "oasTagMap"

	Private Const MaxCached As Integer = 200

	''' <summary>
	''' Keyed on the raw texts, with Nothing turned into "" by Get, so two spellings of the same
	''' JSON get separate entries.
	''' </summary>
	Private Shared ReadOnly m_Cache As New ConcurrentDictionary(Of (String, String), MessageSchemaAnalysis)
	''' <summary>
	''' Outer rows that take one of these tag properties (matched case-sensitively) add a batched
	''' finding, because each of them has one value per tag.
	''' </summary>
	Private Shared ReadOnly m_PerTagProperties As New HashSet(Of String)(New String() {
		"Value", "Timestamp", "Quality", "QualitySeverity",
		"DataType", "TagName", "TagPath", "TagID", "Custom"}, [StringComparer].Ordinal)
	''' <summary>
	''' The only accepted sequence selectors, matched regardless of case.
	''' </summary>
	Private Shared ReadOnly m_Sequences As New HashSet(Of String)(New String() {
		"seq0", "seq1", "tagSeq0", "tagSeq1"}, [StringComparer].OrdinalIgnoreCase)

	''' <summary>
	''' The innermost non-record container that Walk is currently inside. Once it is set to
	''' something other than None, nested walks keep it. For example, a record inside an array
	''' inside a union stays Union.
	''' </summary>
	Private Enum Container
		None
		PlainArray
		PlainMap
		Union
		TagArray
		TagMap
	End Enum

	''' <summary>
	''' Path is the dotted schema path of the marked field, such as "data.tags". ElementRows hold
	''' the rows under its element record, with fieldName made relative. ValueRow is a row aimed at
	''' the field itself. KeyRow is a map's row aimed at "path{}".
	''' </summary>
	Friend NotInheritable Class TagCollection
		Public Path As String = ""
		Public IsMap As Boolean
		Public ItemIsRecord As Boolean
		Public ItemSchema As JObject
		Public ElementRows As New JArray
		Public ValueRow As JObject
		Public KeyRow As JObject
		Public ReadOnly Property Label As String
			Get
				If Not IsMap Then Return "tag array"
				Return "tag map"
			End Get
		End Property
	End Class

	Friend NotInheritable Class Finding
		Public Field As String = ""
		Public Message As String = ""

		Public Overrides Function ToString() As String

			If Field <> "" Then Return Field & ": " & Message

			Return Message

		End Function

	End Class

	Friend ReadOnly Schema As JObject
	Friend ReadOnly Mappings As JArray

	Friend ReadOnly TagCollections As New List(Of TagCollection)
	Friend ReadOnly OuterRows As New JArray
	Friend ReadOnly StructureErrors As New List(Of Finding)
	Friend ReadOnly BatchedErrors As New List(Of Finding)
	Friend ReadOnly SaveErrors As New List(Of Finding)
	Friend ReadOnly OuterUsesGroup As Boolean
	Friend ReadOnly UsesTagCount As Boolean
	Friend ReadOnly UsesNewSources As Boolean
	Friend ReadOnly CustomPropertyNames As New List(Of String)
	Friend ReadOnly RecordName As String = ""

	''' <summary>
	''' Keys are paths joined with "." for records, "[]." for array items and "{}." for map values.
	''' For example, "tags[].Value" maps to "double".
	''' </summary>
	Private ReadOnly m_FieldTypes As New Dictionary(Of String, String)([StringComparer].Ordinal)

	Friend ReadOnly Property HasTagCollections As Boolean
		Get
			Return TagCollections.Count > 0
		End Get
	End Property

	''' <summary>
	''' Fills the cache on a miss. Two threads missing at once may both build an analysis, and the
	''' later write wins.
	''' </summary>
	Friend Shared Function [Get](ByVal localSchema As String, ByVal localMappings As String) As MessageSchemaAnalysis

		Dim key As (String, String) = (If(localSchema, ""), If(localMappings, ""))

		Dim value As MessageSchemaAnalysis = Nothing
		If m_Cache.TryGetValue(key, value) Then
			Return value
		End If

		value = New MessageSchemaAnalysis(key.Item1, key.Item2)
		' Reaching 200 entries empties the whole cache instead of evicting single entries.
		If m_Cache.Count >= MaxCached Then m_Cache.Clear()
		m_Cache(key) = value
		Return value

	End Function

	''' <summary>
	''' Structure errors always block. Batched errors block only when a message carries many tags
	''' and the schema has at least one tag collection.
	''' </summary>
	Friend Function BlockingError(ByVal manyTagsPerMessage As Boolean) As Finding

		If StructureErrors.Count > 0 Then Return StructureErrors(0)

		If manyTagsPerMessage AndAlso HasTagCollections AndAlso BatchedErrors.Count > 0 Then Return BatchedErrors(0)

		Return Nothing

	End Function

	''' <summary>
	''' Checks in the strictest mode, then SaveErrors, and returns only the first problem found, or
	''' "" when there is none.
	''' </summary>
	Friend Function SaveError() As String

		Dim problem As Finding = BlockingError(manyTagsPerMessage:=True)
		If problem Is Nothing AndAlso SaveErrors.Count > 0 Then problem = SaveErrors(0)
		If problem IsNot Nothing Then Return problem.ToString()

		Return ""

	End Function

	''' <summary>
	''' Returns "" for a path the walk never recorded, and for Nothing.
	''' </summary>
	Friend Function FieldType(ByVal localPath As String) As String

		Dim type As String = Nothing
		If Not m_FieldTypes.TryGetValue(If(localPath, ""), type) Then Return ""

		Return type

	End Function

	Private Sub New(ByVal localSchema As String, ByVal localMappings As String)

		Try
			' Text that does not parse, or whose root is not an object, leaves Schema as Nothing.
			' The same holds for Mappings, whose root must be an array.
			If Not String.IsNullOrWhiteSpace(localSchema) Then Schema = TryCast(JToken.Parse(localSchema), JObject)
		Catch
			Schema = Nothing
		End Try

		Try
			If Not String.IsNullOrWhiteSpace(localMappings) Then Mappings = TryCast(JToken.Parse(localMappings), JArray)
		Catch
			Mappings = Nothing
		End Try

		Try
			If Schema IsNot Nothing Then
				RecordName = If(TryCast(Schema("name"), JValue)?.Value?.ToString(), "")

				' Only a root whose "type" is "record" is walked. Any other root leaves
				' TagCollections and m_FieldTypes empty.
				If String.Equals(KindOf(Schema), "record", StringComparison.Ordinal) Then Walk(Schema, "", Container.None, Nothing)
			End If

			If Mappings IsNot Nothing Then

				' Entries that are not objects are skipped. The three flags only ever switch on,
				' so one matching row is enough to set each.
				For Each mapping In Mappings

					Dim localRow As JObject = TryCast(mapping, JObject)
					If localRow IsNot Nothing Then

						Dim usesGroup As Boolean = False
						Dim countsTags As Boolean = False
						Dim newSource As Boolean = False
						ReadRow(localRow, usesGroup, countsTags, newSource)
						If usesGroup Then OuterUsesGroup = True
						If countsTags Then UsesTagCount = True
						If newSource Then UsesNewSources = True

					End If

				Next

			End If

			' This check runs after all rows are read, since any row may supply the key. A key row
			' rejected in ReadRow also leads to this finding.
			For Each collection In TagCollections
				If collection.IsMap AndAlso collection.KeyRow Is Nothing Then
					StructureErrors.Add(New Finding() With {
						.Field = collection.Path & "{}",
						.Message = "The tag map has no key. Map this row to a tag property, a sequence or a Custom Format."})
				End If
			Next
		Catch ex As Exception
			' Any exception empties the collections, the outer rows, the three finding lists and
			' OuterUsesGroup.
			TagCollections.Clear()
			OuterRows.Clear()
			StructureErrors.Clear()
			BatchedErrors.Clear()
			SaveErrors.Clear()
			OuterUsesGroup = False
		End Try

	End Sub

	''' <summary>
	''' A JSON array counts as a union. An object gives its string "type", or "" when "type" is
	''' missing or not a string. A bare string is returned as it is.
	''' </summary>
	Private Shared Function KindOf(ByVal localType As JToken) As String

		If localType Is Nothing Then Return ""

		Select Case localType.Type

			Case JTokenType.Array
				Return "union"

			Case JTokenType.Object
				Dim kind As JToken = CType(localType, JObject)("type")
				If kind IsNot Nothing AndAlso kind.Type = JTokenType.String Then Return kind.Value(Of String)()
				Return ""

		End Select

		If localType.Type = JTokenType.String Then Return localType.Value(Of String)()

		Return ""

	End Function

	''' <summary>
	''' Gives readable names. {"type":"array","items":"double"} becomes "array&lt;double&gt;".
	''' ["null","string","int"] becomes "string | int", because null branches are dropped. A named
	''' record becomes its name.
	''' </summary>
	Friend Shared Function SimplifyType(ByVal localType As JToken) As String

		If localType Is Nothing Then Return "unknown"

		Select Case localType.Type

			Case JTokenType.Object

				Dim record As JObject = CType(localType, JObject)

				Select Case KindOf(record)

					Case "array"
						Return "array<" & SimplifyType(record("items")) & ">"

					Case "map"
						Return "map<" & SimplifyType(record("values")) & ">"

					Case "record"
						Dim name As String = TryCast(record("name"), JValue)?.Value?.ToString()
						If Not String.IsNullOrEmpty(name) Then Return name

						Return "record"

					Case "enum"
						Return "enum"

					Case "fixed"
						Return "fixed"

					Case ""
						Return "unknown"

					Case Else
						Return KindOf(record)

				End Select

			Case JTokenType.Array

				Dim parts As New List(Of String)

				For Each branch In CType(localType, JArray)
					Dim part As String = SimplifyType(branch)
					If part <> "null" Then parts.Add(part)
				Next

				Return String.Join(" | ", parts)

			Case JTokenType.String

				Return localType.Value(Of String)()

		End Select

		Return "unknown"

	End Function

	Private Shared Function IsMarked(ByVal localField As JObject, ByVal localAttribute As String) As Boolean

		Dim value As JToken = localField(localAttribute)

		' Only a JSON boolean true marks a field. The string "true" does not.
		Return value IsNot Nothing AndAlso value.Type = JTokenType.Boolean AndAlso value.Value(Of Boolean)()

	End Function

	Private Sub Walk(ByVal localRecord As JObject, ByVal localPrefix As String, ByVal localContainer As Container, ByVal localOwner As TagCollection)

		Dim fields As JArray = TryCast(localRecord("fields"), JArray)
		If fields Is Nothing Then Return

		For Each field In fields

			Dim local As JObject = TryCast(field, JObject)
			If local Is Nothing Then Continue For

			Dim name As String = TryCast(local("name"), JValue)?.Value?.ToString()
			If String.IsNullOrEmpty(name) Then Continue For

			Dim path As String = localPrefix & name
			Dim type As JToken = local("type")
			Dim kind As String = KindOf(type)
			' A union that contains an array does not count here, because the type must itself be
			' an object of kind "array".
			Dim isArray As Boolean = type IsNot Nothing AndAlso type.Type = JTokenType.Object AndAlso kind = "array"
			Dim isMap As Boolean = type IsNot Nothing AndAlso type.Type = JTokenType.Object AndAlso kind = "map"
			Dim isTagArray As Boolean = IsMarked(local, TagArrayAttribute)
			Dim isTagMap As Boolean = IsMarked(local, TagMapAttribute)

			m_FieldTypes(path) = SimplifyType(type)

			If isTagArray AndAlso Not isArray Then
				StructureErrors.Add(New Finding() With {.Field = path, .Message = """oasTagArray"" is set on a field that is not an array."})
				isTagArray = False
			End If

			If isTagMap AndAlso Not isMap Then
				StructureErrors.Add(New Finding() With {.Field = path, .Message = """oasTagMap"" is set on a field that is not a map."})
				isTagMap = False
			End If

			If type IsNot Nothing AndAlso type.Type = JTokenType.Object AndAlso kind = "record" Then

				' A nested record keeps the current container and owner, so a tag array can sit
				' inside plain records at any depth.
				Walk(CType(type, JObject), path & ".", localContainer, localOwner)

			ElseIf isArray Then

				Dim items As JToken = CType(type, JObject)("items")
				Dim itemKind As String = KindOf(items)
				' True for any object item type, including nested arrays and maps. The check below
				' relies on that.
				Dim itemIsRecord As Boolean = items IsNot Nothing AndAlso items.Type = JTokenType.Object
				Dim record As JObject = If(itemIsRecord AndAlso itemKind = "record", CType(items, JObject), Nothing)

				If localContainer = Container.TagArray OrElse localContainer = Container.TagMap Then

					StructureErrors.Add(New Finding() With {.Field = path, .Message = "An array inside a " & localOwner.Label & " is not supported."})

				ElseIf isTagArray Then

					If localContainer <> Container.None Then

						StructureErrors.Add(New Finding() With {.Field = path, .Message = "A tag array inside " & ContainerText(localContainer) & " is not supported."})

					Else

						Dim collection As New TagCollection() With {.Path = path, .IsMap = False}
						' The collection is registered before the item check, so a rejected tag
						' array still counts toward HasTagCollections.
						TagCollections.Add(collection)

						If itemIsRecord AndAlso (itemKind = "array" OrElse itemKind = "map") Then
							StructureErrors.Add(New Finding() With {.Field = path, .Message = "A tag array of " & itemKind & "s is not supported: each element is a record or one simple value."})
							Continue For
						End If

						If record IsNot Nothing Then
							collection.ItemIsRecord = True
							collection.ItemSchema = record
							Walk(record, path & "[].", Container.TagArray, collection)
						End If

					End If

				ElseIf record IsNot Nothing Then

					' Only record items are walked further. Arrays of simple values add no deeper
					' paths.
					Walk(record, path & "[].", If(localContainer = Container.None, Container.PlainArray, localContainer), Nothing)

				End If

			ElseIf isMap Then

				Dim values As JToken = CType(type, JObject)("values")
				Dim valuesKind As String = KindOf(values)
				Dim isValuesRecord As Boolean = values IsNot Nothing AndAlso values.Type = JTokenType.Object
				Dim ofRecords As JObject = If(isValuesRecord AndAlso valuesKind = "record", CType(values, JObject), Nothing)

				If localContainer = Container.TagMap Then

					StructureErrors.Add(New Finding() With {.Field = path, .Message = "A map inside a tag map is not supported."})

				ElseIf isTagMap Then

					If localContainer <> Container.None Then

						StructureErrors.Add(New Finding() With {.Field = path, .Message = "A tag map inside " & ContainerText(localContainer) & " is not supported."})

					Else

						Dim collection As New TagCollection() With {.Path = path, .IsMap = True}
						TagCollections.Add(collection)

						If isValuesRecord AndAlso (valuesKind = "array" OrElse valuesKind = "map") Then
							StructureErrors.Add(New Finding() With {.Field = path, .Message = "A tag map of " & valuesKind & "s is not supported: each entry is a record or one simple value."})
							Continue For
						End If

						If ofRecords IsNot Nothing Then
							collection.ItemIsRecord = True
							collection.ItemSchema = ofRecords
							Walk(ofRecords, path & "{}.", Container.TagMap, collection)
						End If

					End If

				ElseIf ofRecords IsNot Nothing AndAlso localContainer <> Container.TagArray Then

					Walk(ofRecords, path & "{}.", If(localContainer = Container.None, Container.PlainMap, localContainer), Nothing)

				End If

			ElseIf kind = "union" Then

				For Each branch In CType(type, JArray)
					' Record branches are walked under the field's own path with no branch marker.
					' If two branches share a field name, the later type overwrites the earlier
					' one in m_FieldTypes.
					If branch.Type = JTokenType.Object AndAlso KindOf(branch) = "record" AndAlso localContainer <> Container.TagArray AndAlso localContainer <> Container.TagMap Then
						Walk(CType(branch, JObject), path & ".", If(localContainer = Container.None, Container.Union, localContainer), Nothing)
					End If
				Next

			End If

		Next

	End Sub

	Private Shared Function ContainerText(ByVal localContainer As Container) As String

		Select Case localContainer

			Case Container.PlainArray
				Return "an array"

			Case Container.PlainMap
				Return "a map"

			Case Container.Union
				Return "a union"

			Case Container.TagArray
				Return "a tag array"

			Case Container.TagMap
				Return "a tag map"

			Case Else
				Return "another field"

		End Select

	End Function

	''' <summary>
	''' Sorts one mapping row. The ByRef flags tell the constructor whether the row uses group data,
	''' counts tags, or uses a newer source.
	''' </summary>
	Private Sub ReadRow(ByVal localRow As JObject, ByRef usesGroup As Boolean, ByRef countsTags As Boolean, ByRef newSource As Boolean)

		Dim path As String = TryCast(localRow("fieldName"), JValue)?.Value?.ToString()
		If String.IsNullOrEmpty(path) Then Return
		Dim source As String = TryCast(localRow("source"), JValue)?.Value?.ToString()

		Dim collection As TagCollection = Nothing
		Dim onKey As Boolean = False
		Dim onValue As Boolean = False
		Dim relative As String = ""

		' The first matching collection wins. For collection "tags", "tags[].Value" is an element
		' row with relative "Value", "tags{}" is a map key, and "tags" is the value row.
		For Each item In TagCollections
			Dim prefix As String = item.Path & If(item.IsMap, "{}", "[]")
			If item.IsMap AndAlso path = prefix Then
				collection = item
				onKey = True
				Exit For
			ElseIf path.StartsWith(prefix & ".", StringComparison.Ordinal) Then
				collection = item
				relative = path.Substring(prefix.Length + 1)
				Exit For
			ElseIf path = item.Path Then
				collection = item
				onValue = True
				Exit For
			End If
		Next

		' A row aimed straight at a collection whose items are records is ignored without a
		' finding.
		If onValue AndAlso collection.ItemIsRecord Then Return

		' Element rows of a collection whose items are simple values fail this test and are
		' dropped without a finding.
		If collection Is Nothing OrElse onKey OrElse onValue OrElse collection.ItemIsRecord Then

			Dim format As MessageFormatPattern = Nothing

			If source = "custom-format" Then

				newSource = True
				format = MessageFormatPattern.Parse(TryCast(localRow("pattern"), JValue)?.Value?.ToString())
				' Only the first unknown variable is reported.
				If format.UnknownVariables.Count > 0 Then StructureErrors.Add(New Finding() With {.Field = path, .Message = format.UnknownVariables(0) & " is not a variable."})
				If format.UsesTagCount Then countsTags = True
				For Each propertyName In format.PropertyNames
					AddPropertyName(propertyName)
				Next
				' Key rows skip the text check. Value rows check the collection's item type, and
				' other rows check their recorded field type. An unknown field gives "" and is not
				' checked.
				If Not onKey AndAlso Schema IsNot Nothing Then
					Dim type As String = FieldType(path)
					If onValue Then type = ElementType(collection)
					If type <> "" AndAlso Not IsTextType(type) Then SaveErrors.Add(New Finding() With {.Field = path, .Message = "Custom Format can only fill a text field."})
				End If

			ElseIf source = "sequence" Then

				newSource = True
				Dim selector As String = TryCast(localRow("sequence"), JValue)?.Value?.ToString()
				' A missing or empty selector passes this check.
				If Not String.IsNullOrEmpty(selector) AndAlso Not m_Sequences.Contains(selector) Then
					StructureErrors.Add(New Finding() With {.Field = path, .Message = "'" & selector & "' is not a sequence."})
				End If

			ElseIf source = "tag-property" Then

				If TryCast(localRow("tagProperty"), JValue)?.Value?.ToString() = "Custom" Then AddPropertyName(TryCast(localRow("customPropertyName"), JValue)?.Value?.ToString())

			End If

			If collection Is Nothing Then

				' Outer rows are kept as deep copies, so later edits to the mapping objects do not
				' reach them.
				OuterRows.Add(localRow.DeepClone())

				If source = "tag-property" Then

					Dim selector As String = TryCast(localRow("tagProperty"), JValue)?.Value?.ToString()
					If selector = "GroupPath" Then

						usesGroup = True

					ElseIf selector IsNot Nothing AndAlso m_PerTagProperties.Contains(selector) Then

						BatchedErrors.Add(New Finding() With {.Field = path, .Message = "This field is filled once per message, and " & PropertyText(selector) & " belongs to one tag. Move it into a tag array or tag map."})

					End If

				ElseIf source = "hierarchy" Then

					usesGroup = True

				ElseIf source = "sequence" Then

					StructureErrors.Add(New Finding() With {.Field = path, .Message = "A sequence can only be used inside a tag array or tag map."})

				ElseIf source = "custom-format" Then

					' format is always set here, because it was parsed above whenever the source
					' is "custom-format".
					If format.UsesEntryVariable Then StructureErrors.Add(New Finding() With {.Field = path, .Message = format.FirstEntryVariable & " can only be used inside a tag array or tag map."})
					If format.UsesTagVariable Then BatchedErrors.Add(New Finding() With {.Field = path, .Message = "This field is filled once per message, and " & format.FirstTagVariable & " belongs to one tag. Move it into a tag array or tag map."})
					If format.UsesGroupVariable Then usesGroup = True

				End If

				Return

			End If

			If onKey Then
				If source <> "tag-property" AndAlso source <> "sequence" AndAlso source <> "custom-format" Then
					StructureErrors.Add(New Finding() With {.Field = path, .Message = "The key of a tag map comes from a tag property, a sequence or a Custom Format."})
					Return
				End If
				' The key is always treated as text, whatever fieldType the row declared. A later
				' key row replaces an earlier one.
				Dim copy As JObject = CType(localRow.DeepClone(), JObject)
				copy("fieldType") = "string"
				collection.KeyRow = copy
				Return
			End If

			If onValue Then
				Dim copy As JObject = CType(localRow.DeepClone(), JObject)
				' The value row gets the item type of the collection. As with keys, the last row
				' wins.
				copy("fieldType") = ElementType(collection)
				collection.ValueRow = copy
				Return
			End If

			Dim element As JObject = CType(localRow.DeepClone(), JObject)
			element("fieldName") = relative
			collection.ElementRows.Add(element)

		End If

	End Sub

	''' <summary>
	''' Follows the collection path through the record "fields" by name, then simplifies its "items"
	''' or "values". Any missing step, or a type of "" or "unknown", gives "string". For "data.tags"
	''' with items "double", the result is "double".
	''' </summary>
	Private Function ElementType(ByVal localCollection As TagCollection) As String

		Dim token As JToken = Schema
		For Each part In localCollection.Path.Split("."c)
			Dim record As JObject = TryCast(token, JObject)
			Dim fields As JArray = TryCast(If(TypeOf token Is JObject, record("fields"), Nothing), JArray)
			If fields Is Nothing Then Return "string"
			Dim found As JToken = Nothing
			For Each child In fields
				Dim entry As JObject = TryCast(child, JObject)
				If TryCast(If(TypeOf child Is JObject, entry("name"), Nothing), JValue)?.Value?.ToString() = part Then
					found = CType(child, JObject)("type")
					Exit For
				End If
			Next
			If found Is Nothing Then Return "string"
			token = found
		Next
		Dim collectionType As JObject = TryCast(token, JObject)
		Dim localType As String = SimplifyType(If(TypeOf token Is JObject, collectionType(If(Not localCollection.IsMap, "items", "values")), Nothing))

		Return If(localType <> "" AndAlso localType <> "unknown", localType, "string")

	End Function

	''' <summary>
	''' True if any union part is "string". "string | int" passes, but "array&lt;string&gt;" does
	''' not.
	''' </summary>
	Private Shared Function IsTextType(ByVal localType As String) As Boolean

		For Each part In localType.Split("|"c)
			If part.Trim() = "string" Then Return True
		Next

		Return False

	End Function

	Private Sub AddPropertyName(ByVal localName As String)

		If String.IsNullOrWhiteSpace(localName) Then Return

		localName = localName.Trim()
		' Names are trimmed and duplicates are ignored regardless of case, so the first spelling
		' is kept.
		If Not CustomPropertyNames.Contains(localName, [StringComparer].OrdinalIgnoreCase) Then CustomPropertyNames.Add(localName)

	End Sub

	Private Shared Function PropertyText(ByVal localProperty As String) As String

		Select Case localProperty

			Case "Value"
				Return "the tag's value"

			Case "Timestamp"
				Return "the tag's timestamp"

			Case "Quality", "QualitySeverity"
				Return "the tag's quality"

			Case "DataType"
				Return "the tag's data type"

			Case "TagName"
				Return "the tag name"

			Case "TagPath"
				Return "the tag path"

			Case "TagID"
				Return "the tag Id"

		End Select

		' "Custom" and any name not listed above fall back to this wording.
		Return "a tag property"

	End Function

End Class
