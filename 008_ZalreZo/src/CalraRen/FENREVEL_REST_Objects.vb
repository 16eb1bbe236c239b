' Plain data holders for request and tag-node payloads, with no methods and no shared state; each
' class only carries values between callers. Members start as Nothing or their type's default
' unless an initializer is shown.
Option Explicit On
Option Strict On
Option Infer On

Imports System.IO
Imports System.Runtime.ExceptionServices
Imports System.Text.Json
Imports Newtonsoft.Json
Imports BrateRa
Imports BrateRa.REST_API
Imports BrateRa.REST_API.REST_Functions
Imports CallaTec.TagService
Imports CallaTec.Utilities
Imports NormeTra.UaBase

Namespace CalraRen
    Public Class TagNode
        Public Property path As String
        Public Property label As String
        ''' <summary>
        ''' Nullable, so quality has three states: True, False, or Nothing when no reading has been
        ''' set.
        ''' </summary>
        Public Property quality As Boolean?
        ''' <summary>
        ''' Starts at zero for each new node because of the explicit initializer.
        ''' </summary>
        Public Property badCount As Integer = 0
    End Class
    Public Class ConfigProperty
        Public Property name As String
        Public Property description As String
        Public Property help As String
        Public Property type As String
        Public Property inputType As Integer
        Public Property units As String
        Public Property binding As String
        ''' <summary>
        ''' Typed as Object so any value fits; with Option Strict On, readers must convert it
        ''' explicitly before use.
        ''' </summary>
        Public Property value As Object
        ''' <summary>
        ''' No list is created here, so this stays Nothing until assigned.
        ''' </summary>
        Public Property enumOptions As List(Of String)
    End Class

    Public Class SetPropertiesRequest
        Public Property item As String
        ''' <summary>
        ''' Held apart from values; nothing in this class keeps the two arrays the same length.
        ''' </summary>
        Public Property propertyNames As String()
        Public Property values As String()
        ''' <summary>
        ''' Nullable, so an unset flag stays distinct from False.
        ''' </summary>
        Public Property adding As Boolean?
    End Class
    Public Class KafkaSchemaPreviewRequest
        Public Property schema As String
        Public Property mappings As String
        Public Property tag As String
        Public Property tagsToPublish As String()
        Public Property tags As String()
        ''' <summary>
        ''' Nullable, unlike topicPerTag below, which reads False when never set.
        ''' </summary>
        Public Property batched As Boolean?
        ''' <summary>
        ''' A plain Integer, so it reads 0 when never set.
        ''' </summary>
        Public Property maxTagsPerMessage As Integer
        Public Property driverName As String
        Public Property schemaName As String
        Public Property topic As String
        Public Property publishTopic As String
        Public Property topicPerTag As Boolean
        Public Property driverType As String
    End Class

    Public Class PublishTopicPreviewRequest
        Public Property topic As String
        Public Property tag As String
        Public Property tagsToPublish As String()
        Public Property driverName As String
        Public Property schemaFormat As Boolean 'true if kafka scheme, false is regular
        Public Property schema As String
        Public Property mappings As String
        Public Property driverType As String
    End Class
    Public Class MessageSchemaCheckRequest
        Public Property schema As String
        Public Property mappings As String
    End Class

    Public Class MessageSchemaSaveRequest
        Public Property name As String
        Public Property schema As String
        Public Property mappings As String
        Public Property originalName As String ' Optional original save file name
    End Class
    Public Class BulkSetRequest
        Public Property configType As String ' e.g. "opcTag" or "opcNode"
        Public Property tags As String() ' full paths
        Public Property props As BulkProp() ' 1-3 flat props
    End Class
    Public Class BulkProp
        Public Property name As String ' e.g. "opcEnable"
        Public Property value As String ' raw string form (client serializes to JSON-of-JSON-string to preserve existing file format)
    End Class

    Public Class PrefsRequest
        Public Property prefs As String ' JSON string from localStorage
    End Class
    Public Class CsvDataLogRequest
        Public Property mainCsv As String ' raw CSV string of the collected data log rows
        ''' <summary>
        ''' Not initialized here; it is Nothing until a caller assigns a dictionary.
        ''' </summary>
        Public Property fields As Dictionary(Of String, String)
    End Class
End Namespace
