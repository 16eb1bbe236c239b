#Region "References"
Imports System.Text.Json

#End Region

''' <summary>
''' Manages Kafka schemas (ISA-95 Lite and custom schemas)
''' Uses singleton pattern to ensure schemas are loaded once and shared across all Kafka tasks
''' </summary>
Friend NotInheritable Class KafkaSchemaManager
	
	'Singleton instance
	Private Shared m_Instance As KafkaSchemaManager
	''' <summary>
	''' Guards creation of the instance only. Reads and LoadCustomSchema take no lock.
	''' </summary>
	Private Shared ReadOnly m_Lock As New Object()
	
	'ISA-95 Lite schemas
	Private m_ISA95Schemas As Dictionary(Of String, Newtonsoft.Json.Linq.JObject)
	''' <summary>
	''' Keyed exactly like m_ISA95Schemas and holds the unparsed text of the same schema.
	''' </summary>
	Private m_ISA95SchemasRaw As Dictionary(Of String, String)
	''' <summary>
	''' Keyed by ".map" file name, e.g. "isa-95-001.map". Values are JSON array text.
	''' </summary>
	Private m_ISA95Mappings As Dictionary(Of String, String)
	Private m_DefaultSchema As Newtonsoft.Json.Linq.JObject
	Private m_DefaultSchemaRaw As String
	Private m_DefaultMappings As String
	
	'Custom schemas loaded at runtime
	Private m_CustomSchemas As Dictionary(Of String, Newtonsoft.Json.Linq.JObject)
	
	'Error tracking
	Private m_SchemaLoadError As Exception
	''' <summary>
	''' Empty until the first ISA-95 record schema loads. It is only ever set together with an entry
	''' in m_ISA95Schemas.
	''' </summary>
	Private m_DefaultISA95SchemaName As String
	
	'Private constructor for singleton
	Private Sub New()
		m_ISA95Schemas = New Dictionary(Of String, Newtonsoft.Json.Linq.JObject)()
		m_ISA95SchemasRaw = New Dictionary(Of String, String)()
		m_ISA95Mappings = New Dictionary(Of String, String)()
		m_CustomSchemas = New Dictionary(Of String, Newtonsoft.Json.Linq.JObject)()
		LoadSchemas()
	End Sub
	
	''' <summary>
	''' Gets the singleton instance of KafkaSchemaManager
	''' </summary>
	Public Shared ReadOnly Property Instance() As KafkaSchemaManager
		Get
			' Double-checked creation, so schemas are read from the assembly once per process.
			' Later changes need a restart to be seen.
			If m_Instance Is Nothing Then
				SyncLock m_Lock
					If m_Instance Is Nothing Then
						m_Instance = New KafkaSchemaManager()
					End If
				End SyncLock
			End If
			Return m_Instance
		End Get
	End Property
	
	''' <summary>
	''' Gets the default ISA-95 Lite schema
	''' </summary>
	Public ReadOnly Property ISA95Schema() As Newtonsoft.Json.Linq.JObject
		Get
			If Not String.IsNullOrEmpty(m_DefaultISA95SchemaName) AndAlso m_ISA95Schemas.ContainsKey(m_DefaultISA95SchemaName) Then
				Return m_ISA95Schemas(m_DefaultISA95SchemaName)
			ElseIf m_ISA95Schemas.Count > 0 Then
				Return m_ISA95Schemas.Values.First()
			End If
			Return Nothing
		End Get
	End Property
	
	''' <summary>
	''' Gets the default ISA-95 Lite schema as raw string
	''' </summary>
	Public ReadOnly Property ISA95SchemaRaw() As String
		Get
			If Not String.IsNullOrEmpty(m_DefaultISA95SchemaName) AndAlso m_ISA95SchemasRaw.ContainsKey(m_DefaultISA95SchemaName) Then
				Return m_ISA95SchemasRaw(m_DefaultISA95SchemaName)
			ElseIf m_ISA95SchemasRaw.Count > 0 Then
				Return m_ISA95SchemasRaw.Values.First()
			End If
			Return Nothing
		End Get
	End Property
	
	''' <summary>
	''' Gets the default ISA-95 Lite field mappings
	''' </summary>
	Public ReadOnly Property ISA95FieldMappings() As String
		Get
			'Find mapping that matches the default schema name
			If Not String.IsNullOrEmpty(m_DefaultISA95SchemaName) Then
				' The mapping is found by file name: "isa-95-001.avsc" looks up "isa-95-001.map".
				' If there is no such map, the first mapping loaded is returned, and it may belong
				' to a different schema.
				Dim mapName As String = m_DefaultISA95SchemaName.Replace(".avsc", ".map")
				If m_ISA95Mappings.ContainsKey(mapName) Then
					Return m_ISA95Mappings(mapName)
				End If
			End If
			'Fallback to first available mapping
			If m_ISA95Mappings.Count > 0 Then
				Return m_ISA95Mappings.Values.First()
			End If
			Return Nothing
		End Get
	End Property
	
	''' <summary>
	''' Gets the default raw JSON schema
	''' </summary>
	Public ReadOnly Property DefaultSchema() As Newtonsoft.Json.Linq.JObject
		Get
			Return m_DefaultSchema
		End Get
	End Property
	
	''' <summary>
	''' Gets the default raw JSON schema as string
	''' </summary>
	Public ReadOnly Property DefaultSchemaRaw() As String
		Get
			Return m_DefaultSchemaRaw
		End Get
	End Property
	
	''' <summary>
	''' Gets the default field mappings JSON
	''' </summary>
	Public ReadOnly Property DefaultFieldMappings() As String
		Get
			Return m_DefaultMappings
		End Get
	End Property
	
	''' <summary>
	''' Gets whether schemas are initialized and available
	''' </summary>
	Public ReadOnly Property IsInitialized() As Boolean
		Get
			' True if either set loaded. LoadError is set only when neither did or listing the
			' resources failed.
			Return m_ISA95Schemas.Count > 0 OrElse m_DefaultSchema IsNot Nothing
		End Get
	End Property
	
	''' <summary>
	''' Gets list of all available ISA-95 schema names
	''' </summary>
	Public ReadOnly Property ISA95SchemaNames() As List(Of String)
		Get
			Return m_ISA95Schemas.Keys.ToList()
		End Get
	End Property
	
	''' <summary>
	''' Gets any error that occurred during schema loading
	''' </summary>
	Public ReadOnly Property LoadError() As Exception
		Get
			Return m_SchemaLoadError
		End Get
	End Property
	
	''' <summary>
	''' Load all schemas from embedded resources
	''' </summary>
	Private Sub LoadSchemas()
		Try
			' Resources are picked by case-sensitive substring and suffix tests on the full
			' manifest name, so ".AVSC" files are ignored. The folder or namespace part of the
			' name also counts toward the "isa-95-lite" and "default" matches.
			Dim allResources As String() = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()
			Dim isa95Count As Integer = 0
			Dim mapCount As Integer = 0

			For Each resourceName As String In allResources
				' Look for ISA-95 resources (isa-95-001.avsc, etc.)
				If resourceName.Contains("isa-95-lite") Then
					If resourceName.EndsWith(".avsc") Then
						Try
							Dim schemaContent As String = LoadEmbeddedResourceByFullName(resourceName)
							If Not String.IsNullOrEmpty(schemaContent) Then
								Dim schema As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(schemaContent)
								' Only Avro record schemas are kept. Other JSON and parse failures
								' are skipped without any error being recorded.
								If schema("type")?.ToString() = "record" Then
									' Extract the actual filename from the resource name (e.g., "isa-95-001.avsc")
									Dim parts As String() = resourceName.Split("."c)
									If parts.Length >= 2 Then
										' The key is the last two dot-separated parts of the
										' manifest name, so "x.isa-95-lite.isa-95-001.avsc" gives
										' "isa-95-001.avsc". A file name with an extra dot, such
										' as "isa-95.v2.avsc", gives "v2.avsc". Two resources that
										' end the same way share one key, and the later one
										' replaces the earlier.
										Dim schemaKey As String = $"{parts(parts.Length - 2)}.{parts(parts.Length - 1)}"  'e.g., "isa-95-001.avsc"
										m_ISA95Schemas(schemaKey) = schema
										m_ISA95SchemasRaw(schemaKey) = schemaContent
										isa95Count += 1

										' The default ISA-95 schema is the first record schema met
										' in the order GetManifestResourceNames returns. Later
										' schemas never replace it.
										If String.IsNullOrEmpty(m_DefaultISA95SchemaName) Then
											m_DefaultISA95SchemaName = schemaKey
										End If
									End If
								End If
							End If
						Catch ex As Exception
							'Skip non-schema files or parse errors
						End Try
					ElseIf resourceName.EndsWith(".map") Then
						Try
							' A map must parse as a JSON array. Anything else throws and is
							' skipped by the Catch below.
							Dim mapContent As String = LoadEmbeddedResourceByFullName(resourceName)
							If Not String.IsNullOrEmpty(mapContent) Then
								' Validate it's valid JSON
								Newtonsoft.Json.Linq.JArray.Parse(mapContent)
								' Extract the actual filename from the resource name (e.g., "isa-95-001.map")
								Dim parts As String() = resourceName.Split("."c)
								If parts.Length >= 2 Then
									Dim mapKey As String = $"{parts(parts.Length - 2)}.{parts(parts.Length - 1)}"  'e.g., "isa-95-001.map"
									m_ISA95Mappings(mapKey) = mapContent
									mapCount += 1
								End If
							End If
						Catch ex As Exception
							'Skip non-schema files or parse errors
						End Try
					End If
				End If

				' Default schema loading
				If resourceName.Contains("default") Then
					If resourceName.EndsWith(".avsc") Then
						Try
							Dim schemaContent As String = LoadEmbeddedResourceByFullName(resourceName)
							If Not String.IsNullOrEmpty(schemaContent) Then
								Dim schema As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(schemaContent)
								If schema("type")?.ToString() = "record" Then
									m_DefaultSchema = schema
									m_DefaultSchemaRaw = schemaContent
								End If
							End If
						Catch ex As Exception
							'Skip non-schema files or parse errors
						End Try
					ElseIf resourceName.EndsWith(".map") Then
						Try
							Dim mapContent As String = LoadEmbeddedResourceByFullName(resourceName)
							If Not String.IsNullOrEmpty(mapContent) Then
								' Validate it's valid JSON
								Newtonsoft.Json.Linq.JArray.Parse(mapContent)
								m_DefaultMappings = mapContent
							End If
						Catch ex As Exception
							'Skip non-schema files or parse errors
						End Try
					End If
				End If
			Next
			
			' If we didn't find any ISA-95 schemas, this is a critical error
			If isa95Count = 0 AndAlso m_DefaultSchema Is Nothing Then
				' This is thrown inside the outer Try, so it is only stored in LoadError and
				' logged. The constructor never throws. Callers must check IsInitialized or
				' LoadError rather than expect an exception from Instance.
				Throw New Exception("No schemas found in embedded resources")
			End If
		Catch ex As Exception
			m_SchemaLoadError = ex
			FENREVELLogs.LogSystemErrorWithStack(LogTypes.System, True, "Kafka", "SchemaManager", "Schema Loading", 1, "Failed to load Kafka schemas: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
		End Try
	End Sub
	
	''' <summary>
	''' Load an embedded resource by its full resource name
	''' Used for loading all files in the isa-95-lite folder
	''' </summary>
	Private Function LoadEmbeddedResourceByFullName(fullResourceName As String) As String
		Try
			Using stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(fullResourceName)
				If stream IsNot Nothing Then
					Using reader As New System.IO.StreamReader(stream)
						Return reader.ReadToEnd()
					End Using
				End If
			End Using
			' Nothing here means the resource name did not resolve to a stream. LoadSchemas treats
			' Nothing the same as empty content and skips the resource.
			Return Nothing
		Catch ex As Exception
			' A read failure is rethrown with the resource name. The caller's per-resource Catch
			' then skips only that resource.
			Throw New Exception($"Failed to load embedded resource '{fullResourceName}': {ex.Message}", ex)
		End Try
	End Function

	''' <summary>
	''' Load an embedded resource file as string
	''' </summary>
	Private Function LoadEmbeddedResource(fileName As String) As String
		Try
			Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
			
			'Try different possible resource name patterns
			Dim possibleNames As String() = {
				$"FENREVELEngine.Drivers.Kafka.{fileName}", 
				$"FENREVELEngine.{fileName}", 
				fileName
			}
			
			For Each resourceName In possibleNames
				Using stream As System.IO.Stream = assembly.GetManifestResourceStream(resourceName)
					If stream IsNot Nothing Then
						Using reader As New System.IO.StreamReader(stream)
							Return reader.ReadToEnd()
						End Using
					End If
				End Using
			Next
			
			'If still not found, search all resource names for the file name
			Dim allResourceNames As String() = assembly.GetManifestResourceNames()
			For Each resourceName In allResourceNames
				If resourceName.Contains(fileName) Then
					Using stream As System.IO.Stream = assembly.GetManifestResourceStream(resourceName)
						If stream IsNot Nothing Then
							Using reader As New System.IO.StreamReader(stream)
								Return reader.ReadToEnd()
							End Using
						End If
					End Using
				End If
			Next
			
			'If still not found, throw error with available resource names
			Dim kafkaResources As New List(Of String)
			For Each resourceName In allResourceNames
				If resourceName.ToLower().Contains("kafka") OrElse resourceName.ToLower().Contains("avsc") Then
					kafkaResources.Add(resourceName)
				End If
			Next
			Dim availableResources As String = String.Join(", ", kafkaResources)
				
			Throw New Exception($"Embedded resource '{fileName}' not found. Available Kafka resources: {availableResources}")
		Catch ex As Exception
			Throw New Exception($"Failed to load embedded resource '{fileName}': {ex.Message}", ex)
		End Try
	End Function
	
	''' <summary>
	''' Get a field definition from the ISA-95 schema by field name
	''' </summary>
	Public Function GetISA95Field(fieldName As String) As Newtonsoft.Json.Linq.JObject
		If ISA95Schema Is Nothing Then
			Return Nothing
		End If
		
		Try
			Dim fields As Newtonsoft.Json.Linq.JArray = ISA95Schema("fields")
			' If "fields" is missing, or an item is not an object, the loop throws and the caller
			' gets Nothing.
			For Each field As Newtonsoft.Json.Linq.JObject In fields
				If field("name")?.ToString() = fieldName Then
					Return field
				End If
			Next
		Catch
			'If parsing fails, return null
		End Try
		
		Return Nothing
	End Function
	
	''' <summary>
	''' Get all field names from the ISA-95 schema
	''' </summary>
	Public Function GetISA95FieldNames() As List(Of String)
		Dim fieldNames As New List(Of String)
		If ISA95Schema Is Nothing Then
			Return fieldNames
		End If
		
		Try
			Dim fields As Newtonsoft.Json.Linq.JArray = ISA95Schema("fields")
			For Each field As Newtonsoft.Json.Linq.JObject In fields
				Dim fieldName As String = field("name")?.ToString()
				If Not String.IsNullOrEmpty(fieldName) Then
					fieldNames.Add(fieldName)
				End If
			Next
		Catch
			'If parsing fails, return empty list
		End Try
		
		Return fieldNames
	End Function
	
	''' <summary>
	''' Create an empty ISA-95 message template with default values
	''' </summary>
	Public Function CreateEmptyISA95Message() As Newtonsoft.Json.Linq.JObject
		Dim message As New Newtonsoft.Json.Linq.JObject
		
		If ISA95Schema Is Nothing Then
			Return message
		End If
		
		' An exception partway through, such as a duplicate field name rejected by Add or a field
		' that is not an object, leaves the fields already added. The result is a partial
		' template, not an empty one.
		Try
			Dim fields As Newtonsoft.Json.Linq.JArray = ISA95Schema("fields")
			For Each field As Newtonsoft.Json.Linq.JObject In fields
				Dim fieldName As String = field("name")?.ToString()
				If Not String.IsNullOrEmpty(fieldName) Then
					'Check if field has a default value
					Dim defaultValue As Newtonsoft.Json.Linq.JToken = field("default")
					' An explicit "default": null is present as a null token, so it is used as-is.
					' The type-based fallback runs only when the "default" key is missing.
					If defaultValue IsNot Nothing Then
						'Use the schema default
						message.Add(fieldName, defaultValue)
					Else
						'No schema default - determine appropriate default based on type
						Dim fieldType As Newtonsoft.Json.Linq.JToken = field("type")
						
						' A union counts as optional when "null" appears anywhere in it, not only
						' in first place. Such fields get null even when another branch has a
						' natural default.
						If IsOptionalType(fieldType) Then
							'Optional fields get null
							message.Add(fieldName, Nothing)
						Else
							'Required fields get type-appropriate defaults
							Dim typeDefault As Object = GetTypeDefaultValue(fieldType)
							If typeDefault IsNot Nothing Then
								' Numbers become JSON integers or floats: 0 for "int" and "long",
								' and 0.0 for "float" and "double".
								message.Add(fieldName, Newtonsoft.Json.Linq.JToken.FromObject(typeDefault))
							Else
								message.Add(fieldName, Nothing)
							End If
						End If
					End If
				End If
			Next
		Catch ex As Exception
			'If parsing fails, return empty message
		End Try
		
		Return message
	End Function
	
	''' <summary>
	''' Gets the equipment hierarchy schema definition
	''' </summary>
	Public Function GetEquipmentHierarchySchema() As Newtonsoft.Json.Linq.JObject
		Dim equipmentHierarchyField = GetISA95Field("equipmentHierarchy")
		If equipmentHierarchyField Is Nothing Then
			Return Nothing
		End If
		
		'Get the type definition (array of records)
		Try
			Dim typeNode = equipmentHierarchyField("type")
			' The type is returned only when it is an object. A union array or a named type
			' reference returns Nothing.
			If TypeOf typeNode Is Newtonsoft.Json.Linq.JObject Then
				Return CType(typeNode, Newtonsoft.Json.Linq.JObject)
			End If
		Catch
			'If parsing fails, return null
		End Try
		
		Return Nothing
	End Function
	
	''' <summary>
	''' Gets all valid field names from the equipment hierarchy record type
	''' </summary>
	Public Function GetEquipmentHierarchyFieldNames() As List(Of String)
		Dim fieldNames As New List(Of String)
		
		Dim equipmentHierarchySchema = GetEquipmentHierarchySchema()
		If equipmentHierarchySchema Is Nothing Then
			Return fieldNames
		End If
		
		Try
			' Names come back only when the type object itself carries a "fields" array. Any other
			' shape gives an empty list.
			Dim fields As Newtonsoft.Json.Linq.JArray = equipmentHierarchySchema("fields")
			For Each field As Newtonsoft.Json.Linq.JObject In fields
				Dim fieldName As String = field("name")?.ToString()
				If Not String.IsNullOrEmpty(fieldName) Then
					fieldNames.Add(fieldName)
				End If
			Next
		Catch
			'If parsing fails, return empty list
		End Try
		
		Return fieldNames
	End Function
	
	''' <summary>
	''' Gets the enum symbols for a given enum field
	''' </summary>
	Public Function GetEnumSymbols(fieldName As String) As List(Of String)
		Dim symbols As New List(Of String)

		Dim field = GetISA95Field(fieldName)
		If field Is Nothing Then
			Return symbols
		End If

		Try
			Dim fieldType = field("type")

			'Handle union types (array)
			If TypeOf fieldType Is Newtonsoft.Json.Linq.JArray Then
				For Each typeItem In CType(fieldType, Newtonsoft.Json.Linq.JArray)
					If TypeOf typeItem Is Newtonsoft.Json.Linq.JObject Then
						Dim typeObj As Newtonsoft.Json.Linq.JObject = CType(typeItem, Newtonsoft.Json.Linq.JObject)
						If typeObj("type")?.ToString() = "enum" Then
							' A missing "symbols" array throws here and is caught, so the result
							' is an empty list.
							Dim symbolArray As Newtonsoft.Json.Linq.JArray = typeObj("symbols")
							For Each symbol In symbolArray
								symbols.Add(symbol.ToString())
							Next
							' Only the first enum branch of a union is read.
							Exit For
						End If
					End If
				Next
			ElseIf TypeOf fieldType Is Newtonsoft.Json.Linq.JObject Then
				Dim typeObj As Newtonsoft.Json.Linq.JObject = CType(fieldType, Newtonsoft.Json.Linq.JObject)
				If typeObj("type")?.ToString() = "enum" Then
					Dim symbolArray As Newtonsoft.Json.Linq.JArray = typeObj("symbols")
					For Each symbol In symbolArray
						symbols.Add(symbol.ToString())
					Next
				End If
			End If
		Catch
			'If parsing fails, return empty list
		End Try

		Return symbols
	End Function
	
	''' <summary>
	''' Check if a field type indicates an optional field (contains "null")
	''' </summary>
	Private Function IsOptionalType(fieldType As Newtonsoft.Json.Linq.JToken) As Boolean
		If TypeOf fieldType Is Newtonsoft.Json.Linq.JArray Then
			Dim arrayType = CType(fieldType, Newtonsoft.Json.Linq.JArray)
			For Each item In arrayType
				' Only a plain "null" string branch matches. Object branches never render as
				' "null".
				If item.ToString() = "null" Then
					Return True
				End If
			Next
		End If
		Return False
	End Function
	
	''' <summary>
	''' Get appropriate default value for a required field based on its Avro type
	''' </summary>
	Private Function GetTypeDefaultValue(fieldType As Newtonsoft.Json.Linq.JToken) As Object
		'Handle primitive types (strings like "string", "int", "long", etc.)
		If TypeOf fieldType Is Newtonsoft.Json.Linq.JValue Then
			' The type name is lowercased, so "String" is treated like "string". Types not listed
			' here, such as "bytes", return Nothing and the field is added as null.
			Dim typeName As String = fieldType.ToString().ToLower()

			Select Case typeName
				Case "string"
					Return "" 'Empty string for required string fields
				Case "int", "long"
					Return 0
				Case "float", "double"
					Return 0.0
				Case "boolean"
					Return False
				Case Else
					Return Nothing
			End Select
		ElseIf TypeOf fieldType Is Newtonsoft.Json.Linq.JArray Then
			'Handle union types - get first non-null type
			Dim arrayType = CType(fieldType, Newtonsoft.Json.Linq.JArray)
			' A union without "null" takes the default of its first branch, so ["string","int"]
			' gives "". A union made only of "null" falls through to Nothing.
			For Each item In arrayType
				If item.ToString() <> "null" Then
					Return GetTypeDefaultValue(item)
				End If
			Next
		ElseIf TypeOf fieldType Is Newtonsoft.Json.Linq.JObject Then
			'Handle complex types (records, arrays, maps, enums)
			Dim typeObj = CType(fieldType, Newtonsoft.Json.Linq.JObject)
			Dim avroType As String = typeObj("type")?.ToString()
			
			Select Case avroType
				' The record is not filled with its own nested fields or their defaults.
				Case "record"
					'For record types, return empty object (nested message)
					Return New Newtonsoft.Json.Linq.JObject()
				Case "array"
					'For array types, return empty array
					Return New Newtonsoft.Json.Linq.JArray()
				Case "map"
					'For map types, return empty object
					Return New Newtonsoft.Json.Linq.JObject()
				' An enum field with no schema default ends up null in the template.
				Case "enum"
					'For enum types, this is trickier - we can't know which symbol to default to
					'This should not happen since enums should have schema defaults
					Return Nothing
				Case Else
					Return Nothing
			End Select
		End If
		
		Return Nothing
	End Function
	
	#Region "Custom Schema Functions"
	
	''' <summary>
	''' Load a custom schema from JSON content
	''' </summary>
	''' <param name="schemaJson">The JSON content of the schema</param>
	''' <param name="schemaKey">Key to identify this custom schema</param>
	''' <returns>True if schema loaded successfully</returns>
	Public Function LoadCustomSchema(schemaJson As String, schemaKey As String) As Boolean
		' An empty key or empty JSON is rejected before parsing. Loading under an existing key
		' replaces that schema.
		If String.IsNullOrEmpty(schemaJson) OrElse String.IsNullOrEmpty(schemaKey) Then
			Return False
		End If
		
		Try
			Dim schema As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(schemaJson)
			
			Dim schemaType As String = schema("type")?.ToString()
			' Parse errors, non-record types and a missing name all end in the Catch. They return
			' False with no detail given.
			If schemaType <> "record" Then
				Throw New Exception("Custom schema must be an Avro record type")
			End If
			
			Dim schemaName As String = schema("name")?.ToString()
			If String.IsNullOrEmpty(schemaName) Then
				Throw New Exception("Custom schema must have a 'name' field")
			End If
			
			'Store the custom schema
			m_CustomSchemas(schemaKey) = schema
			Return True
			
		Catch ex As Exception
			' Invalid schema - don't throw
			Return False
		End Try
	End Function
	
	''' <summary>
	''' Get a custom schema by key
	''' </summary>
	''' <param name="schemaKey">The key identifying the custom schema</param>
	''' <returns>The schema object, or Nothing if not found</returns>
	Public Function GetCustomSchema(schemaKey As String) As Newtonsoft.Json.Linq.JObject
		If m_CustomSchemas.ContainsKey(schemaKey) Then
			Return m_CustomSchemas(schemaKey)
		End If
		Return Nothing
	End Function
	
	''' <summary>
	''' Create an empty message template for any schema with default values
	''' </summary>
	''' <param name="schema">The schema object</param>
	''' <returns>Empty message template with default values</returns>
	Public Function CreateEmptyMessage(schema As Newtonsoft.Json.Linq.JObject) As Newtonsoft.Json.Linq.JObject
		Dim message As New Newtonsoft.Json.Linq.JObject

		If schema Is Nothing Then
			Return message
		End If

		Try
			Dim fields As Newtonsoft.Json.Linq.JArray = schema("fields")
			For Each field As Newtonsoft.Json.Linq.JObject In fields
				Dim fieldName As String = field("name")?.ToString()
				If Not String.IsNullOrEmpty(fieldName) Then
					'Check if field has a default value
					Dim defaultValue As Newtonsoft.Json.Linq.JToken = field("default")
					If defaultValue IsNot Nothing Then
						'Use the schema default
						message.Add(fieldName, defaultValue)
					Else
						'No schema default - determine appropriate default based on type
						Dim fieldType As Newtonsoft.Json.Linq.JToken = field("type")

						If IsOptionalType(fieldType) Then
							'Optional fields get null
							message.Add(fieldName, Nothing)
						Else
							'Required fields get type-appropriate defaults
							Dim typeDefault As Object = GetTypeDefaultValue(fieldType)
							If typeDefault IsNot Nothing Then
								' Same conversion as the ISA-95 template, so 0 and 0.0 keep their
								' integer and float JSON forms.
								message.Add(fieldName, Newtonsoft.Json.Linq.JToken.FromObject(typeDefault))
							Else
								message.Add(fieldName, Nothing)
							End If
						End If
					End If
				End If
			Next
		Catch ex As Exception
			'If parsing fails, return empty message
		End Try

		Return message
	End Function
	
	''' <summary>
	''' Get a field definition from any schema by field name
	''' </summary>
	Public Function GetSchemaField(schema As Newtonsoft.Json.Linq.JObject, fieldName As String) As Newtonsoft.Json.Linq.JObject
		If schema Is Nothing Then
			Return Nothing
		End If
		
		Try
			Dim fields As Newtonsoft.Json.Linq.JArray = schema("fields")
			For Each field As Newtonsoft.Json.Linq.JObject In fields
				If field("name")?.ToString() = fieldName Then
					Return field
				End If
			Next
		Catch
			'If parsing fails, return null
		End Try
		
		Return Nothing
	End Function
	
	''' <summary>
	''' Get all field names from any schema
	''' </summary>
	Public Function GetSchemaFieldNames(schema As Newtonsoft.Json.Linq.JObject) As List(Of String)
		Dim fieldNames As New List(Of String)
		If schema Is Nothing Then
			Return fieldNames
		End If
		
		Try
			Dim fields As Newtonsoft.Json.Linq.JArray = schema("fields")
			For Each field As Newtonsoft.Json.Linq.JObject In fields
				Dim fieldName As String = field("name")?.ToString()
				If Not String.IsNullOrEmpty(fieldName) Then
					fieldNames.Add(fieldName)
				End If
			Next
		Catch
			'If parsing fails, return empty list
		End Try
		
		Return fieldNames
	End Function
	
	#End Region
	
End Class
