' Declares nested data holders for building JSON messages from tag values: options describe the
' request, a format context holds per-message fields, buckets group payloads and value arrays by
' key, and each output message records the tag indexes it carries. An exception type carries the
' name of a tag whose variable had no value.
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Newtonsoft.Json.Linq
Imports BrateRa.OAS_Driver
Imports BrilaRel

Partial Public Class ClassDriverInterfaceRuntime

    Private NotInheritable Class PublishTopicBuckets
        Public Template As JObject
        Public Current As String
        Public ReadOnly Order As New List(Of String)()
        ''' <summary>
        ''' The ordinal comparer is case-sensitive, so keys that differ only in letter case stay as
        ''' separate entries; Values uses the same rule.
        ''' </summary>
        Public ReadOnly Payloads As New Dictionary(Of String, JObject)(StringComparer.Ordinal)
        Public ReadOnly Values As New Dictionary(Of String, JArray)(StringComparer.Ordinal)
    End Class

    Private NotInheritable Class EmptyVariableException
        Inherits Exception
        Public ReadOnly TagName As String
        Public Sub New(variable As String, tagName As String)
            ' The tag name is also kept in its own field, so a handler can read it without parsing
            ' the message text.
            MyBase.New(variable & " has no value for tag " & tagName)
            Me.TagName = tagName
        End Sub
    End Class

#Region "JSON Message Schema"

    Friend NotInheritable Class SchemaMessageOptions

        Public Batched As Boolean

        Public MaxTagsPerMessage As Integer

        Public Topic As String = ""

        Public SchemaName As String = ""

        Public DriverName As String

        Public TagPositions As Dictionary(Of String, Integer)

    End Class

    Friend NotInheritable Class SchemaMessage
        Public Json As String = ""
        Public Topic As String = ""
        Public TagIndexes As New List(Of Integer)
    End Class

    Private NotInheritable Class SchemaFormatContext
        Public Topic As String = ""
        Public SchemaName As String = ""
        Public DriverName As String = ""
        Public TagPositions As Dictionary(Of String, Integer)
        Public PublishTime As Date
        Public Sequence As Integer = -1
        Public TagCount As Integer = 1

        Private m_Uuid As String
        Public ReadOnly Property Uuid As String
            Get
                ' The GUID is created on the first read and then reused, so every read from one
                ' context returns the same 36-character hyphenated "D" string.
                If m_Uuid Is Nothing Then
                    m_Uuid = Guid.NewGuid().ToString("D")
                End If
                Return m_Uuid
            End Get
        End Property
    End Class

#End Region

End Class
