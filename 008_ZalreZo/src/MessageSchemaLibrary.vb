Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' The library of Message Schemas (an AVRO schema and its field mapping) that the drivers and
''' the MQTT broker write tag messages in. The built-in "Default" and "ISA-95 Lite" come from
''' KafkaSchemaManager; the user's schemas are files in Folder(): [name].avsc holds the schema,
''' [name].map the mapping. A schema is named in topics by TopicName, its name trimmed and in
''' lower case, the form a schema topic's last level is read in.
''' </summary>
Friend NotInheritable Class MessageSchemaLibrary

    Private Const SchemaExtension As String = ".avsc"
    Private Const MappingExtension As String = ".map"
    Private Shared ReadOnly m_Lock As New Object
    Private Shared m_ChangeCount As Integer = 0

    ''' <summary>One schema of the library.</summary>
    Friend NotInheritable Class Entry
        Friend Name As String = ""
        Friend BuiltIn As Boolean
        Friend Schema As String = ""
        Friend Mappings As String = ""
        Friend RecordName As String = ""
        Friend FieldCount As Integer
        ''' <summary>The schema holds a tag array or map, so one message carries many tags.</summary>
        Friend ManyTags As Boolean
        Friend Modified As DateTime = DateTime.MinValue
        ''' <summary>Why the schema cannot be used, or "".</summary>
        Friend ErrorText As String = ""
    End Class

    ''' <summary>Goes up with every save and delete, so users of the library know to read it again.</summary>
    Friend Shared ReadOnly Property ChangeCount As Integer
        Get
            Return Volatile.Read(m_ChangeCount)
        End Get
    End Property

    Friend Shared Function Folder() As String
        Return Path.Combine(OASSystem.configFilesDir, "MessageSchemas")
    End Function

    ''' <summary>The name a schema goes by in topics: trimmed, lower case.</summary>
    Friend Shared Function TopicName(ByVal Name As String) As String
        Return If(Name, "").Trim().ToLowerInvariant()
    End Function

    Private Shared Function NewEntry(ByVal Name As String, ByVal BuiltIn As Boolean, ByVal Schema As String, ByVal Mappings As String, ByVal Modified As DateTime) As Entry
        Dim Result As New Entry With {.Name = Name, .BuiltIn = BuiltIn, .Schema = If(Schema, ""), .Mappings = If(Mappings, ""), .Modified = Modified}
        Try
            If Result.Schema.Trim() = "" Then
                Result.ErrorText = If(BuiltIn, "The built-in schema is not available in this engine build.", "The schema is empty.")
                Return Result
            End If
            Dim Parsed As JObject = JObject.Parse(Result.Schema)
            Result.RecordName = If(Parsed.Value(Of String)("name"), "")
            Dim Fields As JArray = TryCast(Parsed("fields"), JArray)
            Result.FieldCount = If(Fields Is Nothing, 0, Fields.Count)
            If Not TypeOf Avro.Schema.Parse(Result.Schema) Is Avro.RecordSchema Then Result.ErrorText = "The schema is not an AVRO record schema." : Return Result
            Dim Analysis As MessageSchemaAnalysis = MessageSchemaAnalysis.Get(Result.Schema, Result.Mappings)
            Result.ManyTags = Analysis.HasTagCollections
            Result.ErrorText = Analysis.SaveError()
        Catch ex As Exception
            Result.ErrorText = ex.Message
        End Try
        Return Result
    End Function

    Private Shared Function BuiltInEntries() As List(Of Entry)
        Dim Manager As KafkaSchemaManager = KafkaSchemaManager.Instance
        Return New List(Of Entry) From {
            NewEntry("Default", True, Manager.DefaultSchemaRaw, Manager.DefaultFieldMappings, DateTime.MinValue),
            NewEntry("ISA-95 Lite", True, Manager.ISA95SchemaRaw, Manager.ISA95FieldMappings, DateTime.MinValue)}
    End Function

    Private Shared Function ReadFileEntry(ByVal SchemaFile As String) As Entry
        Dim Name As String = Path.GetFileNameWithoutExtension(SchemaFile)
        Dim MapFile As String = Path.ChangeExtension(SchemaFile, MappingExtension)
        Dim Mappings As String = If(File.Exists(MapFile), File.ReadAllText(MapFile), "")
        Return NewEntry(Name, False, File.ReadAllText(SchemaFile), Mappings, File.GetLastWriteTimeUtc(SchemaFile))
    End Function

    ''' <summary>The built-in schemas, then the user's in name order.</summary>
    Friend Shared Function List() As List(Of Entry)
        SyncLock m_Lock
            Dim Result As List(Of Entry) = BuiltInEntries()
            If Directory.Exists(Folder()) Then
                For Each SchemaFile As String In Directory.GetFiles(Folder(), "*" & SchemaExtension).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
                    Try
                        Result.Add(ReadFileEntry(SchemaFile))
                    Catch ex As Exception
                        Result.Add(New Entry With {.Name = Path.GetFileNameWithoutExtension(SchemaFile), .ErrorText = ex.Message})
                    End Try
                Next
            End If
            Return Result
        End SyncLock
    End Function

    ''' <summary>The schema of that name (any case), or Nothing.</summary>
    Friend Shared Function GetEntry(ByVal Name As String) As Entry
        Return GetEntryForTopic(TopicName(Name))
    End Function

    ''' <summary>The schema whose TopicName is the key, or Nothing.</summary>
    Friend Shared Function GetEntryForTopic(ByVal Key As String) As Entry
        If String.IsNullOrEmpty(Key) Then Return Nothing
        Return List().FirstOrDefault(Function(e) TopicName(e.Name) = Key)
    End Function

    Private Shared Function CheckName(ByVal Name As String, ByRef Reason As String) As Boolean
        If Name = "" Then
            Reason = "The schema needs a name."
            Return False
        End If
        If Name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse Name.IndexOfAny(New Char() {"/"c, "\"c, "+"c, "#"c, "$"c}) >= 0 OrElse Name.StartsWith(".") Then
            Reason = "The schema name '" & Name & "' holds a character a file or topic name cannot hold."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Saves the user's schema under Name; with OriginalName it replaces (renames) that one. The
    ''' built-in schemas cannot be saved over. False, with the reason, when nothing was saved.
    ''' </summary>
    Friend Shared Function Save(ByVal Name As String, ByVal Schema As String, ByVal Mappings As String, ByVal OriginalName As String, ByRef ErrorText As String) As Boolean
        Try
            Name = If(Name, "").Trim()
            OriginalName = If(OriginalName, "").Trim()
            If Not CheckName(Name, ErrorText) Then Return False
            SyncLock m_Lock
                Dim Existing As Entry = GetEntry(Name)
                If Existing IsNot Nothing AndAlso Existing.BuiltIn Then
                    ErrorText = "'" & Existing.Name & "' is a built-in schema and cannot be changed. Save it under another name."
                    Return False
                End If
                If Existing IsNot Nothing AndAlso TopicName(Existing.Name) <> TopicName(OriginalName) Then
                    ErrorText = "A schema named '" & Existing.Name & "' is already in the library."
                    Return False
                End If
                If String.IsNullOrWhiteSpace(Schema) Then
                    ErrorText = "The schema is empty."
                    Return False
                End If
                Try
                    If Not TypeOf Avro.Schema.Parse(Schema) Is Avro.RecordSchema Then
                        ErrorText = "The schema is not an AVRO record schema."
                        Return False
                    End If
                Catch ex As Exception
                    ErrorText = "The schema is not a valid AVRO schema: " & ex.Message
                    Return False
                End Try

                Directory.CreateDirectory(Folder())
                If OriginalName <> "" AndAlso TopicName(OriginalName) <> TopicName(Name) Then
                    Dim Original As Entry = GetEntry(OriginalName)
                    If Original IsNot Nothing AndAlso Not Original.BuiltIn Then DeleteFiles(Original.Name)
                ElseIf Existing IsNot Nothing Then
                    DeleteFiles(Existing.Name)
                End If
                File.WriteAllText(Path.Combine(Folder(), Name & SchemaExtension), Schema)
                File.WriteAllText(Path.Combine(Folder(), Name & MappingExtension), If(Mappings, ""))
                Interlocked.Increment(m_ChangeCount)
            End SyncLock
            ErrorText = ""
            Return True
        Catch ex As Exception
            ErrorText = "The schema could not be saved: " & ex.Message
            Return False
        End Try
    End Function

    Private Shared Sub DeleteFiles(ByVal Name As String)
        For Each Extension As String In New String() {SchemaExtension, MappingExtension}
            Dim FilePath As String = Path.Combine(Folder(), Name & Extension)
            If File.Exists(FilePath) Then File.Delete(FilePath)
        Next
    End Sub

    ''' <summary>Deletes the user's schema of that name; False, with the reason, when it cannot.</summary>
    Friend Shared Function Delete(ByVal Name As String, ByRef ErrorText As String) As Boolean
        Try
            SyncLock m_Lock
                Dim Existing As Entry = GetEntry(Name)
                If Existing Is Nothing Then
                    ErrorText = "Schema '" & If(Name, "").Trim() & "' is not in the library."
                    Return False
                End If
                If Existing.BuiltIn Then
                    ErrorText = "'" & Existing.Name & "' is a built-in schema and cannot be deleted."
                    Return False
                End If
                DeleteFiles(Existing.Name)
                Interlocked.Increment(m_ChangeCount)
            End SyncLock
            ErrorText = ""
            Return True
        Catch ex As Exception
            ErrorText = "The schema could not be deleted: " & ex.Message
            Return False
        End Try
    End Function

End Class
