Imports System
Imports System.Collections.Generic
Imports System.Text.Json
Imports System.Buffers
Imports NModbus.Serial
Imports Confluent.Kafka
Imports MTConnect.Clients

Imports System.Collections.Concurrent
Imports System.IO.Ports
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Globalization
Imports BrilaRel.BACnet
Imports ZalreZo.FENREVELGlobalPath
Imports System.Threading.Channels
Imports ZalreZo.SchemaPayload
Imports ZalreZo.SchemaSequence
Imports ZalreZo.SchemaIdentifiers

Partial Public Class ClassDriverInterfaceRuntime

#Region "Publish"

#Region "Sequence values"

    ''' <summary>
    ''' Produces the sequence token for a schema mapping row, or JValue.CreateNull()
    ''' when the sequence cannot be produced.
    ''' </summary>
    Private Function GetSequenceValue(ByVal mapping As JObject, ByVal tagValue As ClassClientTagData, ByVal fieldType As String, ByVal context As SchemaFormatContext) As JToken
        ' Appending an empty string turns a missing "sequence" value into empty text before
        ' Trim, and lower-casing makes "SEQ1" and "seq1" the same name. A blank name falls
        ' back to "seq1".
        Dim localSequenceName As String = CStr(mapping.Value(Of String)("sequence") & "").Trim.ToLowerInvariant
        If localSequenceName = "" Then localSequenceName = "seq1"

        Dim localIdentifier As Integer = SequenceNumber(localSequenceName, tagValue, context)

        ' A negative number means no sequence could be produced, so the field becomes JSON
        ' null rather than a number.
        If localIdentifier < 0 Then Return JValue.CreateNull

        Dim localTypeText As String = CStr(fieldType & "").ToLowerInvariant
        ' Only a type naming "string" without "int" or "long" gets text. For example, "string"
        ' gives "42", while "longstring", "int" or an empty type give the number 42.
        If localTypeText.Contains("string") AndAlso Not localTypeText.Contains("int") AndAlso Not localTypeText.Contains("long") Then
            Return New JValue(localIdentifier.ToString(CultureInfo.InvariantCulture))
        Else
            Return New JValue(CLng(localIdentifier))
        End If
    End Function

#End Region

#Region "Hierarchy"

    ''' <summary>
    ''' The names of the groups along a tag's path that carry an ISA-95 level, using the
    ''' export name where one is set.
    ''' </summary>
    Private Shared Function HierarchyPathNames(ByVal tagName As String) As List(Of String)
        Dim localNames As New List(Of String)
        Dim localParts As String() = GroupPathParts(tagName)
        For localIndex As Integer = 0 To localParts.Length - 1
            ' Looks up each cumulative prefix in turn. For "A.B.C" that is "A", "A.B", then
            ' "A.B.C". Groups with level 0 are skipped, and the result runs from root to leaf.
            Dim localGroup As ClassGroup = FENREVELTagGroups.GetGroupFromBase(String.Join(".", localParts.Take(localIndex + 1)))
            If localGroup IsNot Nothing AndAlso localGroup.Isa95Level <> 0 Then
                localNames.Add(If(String.IsNullOrEmpty(localGroup.ExportNameOverride), localGroup.Name, localGroup.ExportNameOverride))
            End If
        Next
        Return localNames
    End Function

#End Region

#Region "Message values and text"

    ''' <summary>
    ''' The value form, for messages: text as it is, booleans in lower case, dates in
    ''' ISO 8601 round-trip form, arrays as compact JSON, anything else in the invariant culture.
    ''' </summary>
    Private Shared Function VariableText(ByVal localValue As Object) As String
        If localValue Is Nothing OrElse localValue Is DBNull.Value Then Return ""
        If TypeOf localValue Is String Then Return "" & CStr(localValue)
        ' Lower case matches JSON literals instead of the VB "True"/"False".
        If TypeOf localValue Is Boolean Then Return If(CBool(localValue), "true", "false")
        If TypeOf localValue Is Date Then Return FormatISO8601RoundTrip(CDate(localValue))
        ' Arrays are tested before the general fallback so their elements are written out as
        ' JSON.
        If TypeOf localValue Is Array Then Return JToken.FromObject(localValue).ToString(Formatting.None)
        Return Convert.ToString(localValue, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The value form of a schema token: NULL reads as empty, and a string token
    ''' reads unquoted, like a text value.
    ''' </summary>
    Private Shared Function TokenText(ByVal localToken As JToken) As String
        ' JSON null and a missing token both give empty text, like a Nothing value. Objects
        ' and arrays come out as compact JSON.
        If localToken Is Nothing OrElse localToken.Type = JTokenType.Null Then Return ""
        Dim localValue As JValue = TryCast(localToken, JValue)
        If localValue IsNot Nothing Then Return VariableText(localValue.Value)
        Return localToken.ToString(Formatting.None)
    End Function

#End Region

#Region "Schema analysis and problem logging"

    ''' <summary>
    ''' Logs that this schema refuses the structure it was given and that nothing is
    ''' published with it. Logged once per distinct refusal.
    ''' </summary>
    Private Sub LogSchemaRefused(ByVal localFinding As MessageSchemaAnalysis.Finding)
        ' The "refused|" prefix keeps these keys apart from other problem keys that share the
        ' same text.
        LogSchemaProblemOnce("refused|" & localFinding.ToString,
                             "Nothing is published with this schema. " & localFinding.ToString)
    End Sub

    ''' <summary>
    ''' Some integrations log their schema problems under a category naming the
    ''' integration itself; the others share the message-schema category.
    ''' </summary>
    Private ReadOnly Property SchemaLogCategory As String
        Get
            Select Case m_Driver
                Case DriverTypes.Database, DriverTypes.Kafka, DriverTypes.Snowflake
                    Return m_Driver.ToString
                Case Else
                    Return "Message Schemas"
            End Select
        End Get
    End Property

    Private Sub LogSchemaProblemOnce(ByVal localKey As String, ByVal localMessage As String, Optional ByVal localSource As String = "BuildSchemaMessages")
        ' In preview mode, messages are gathered without duplicates and never logged, so they
        ' do not count toward the cap.
        If m_SchemaPreviewNotes IsNot Nothing Then
            If Not m_SchemaPreviewNotes.Contains(localMessage) Then m_SchemaPreviewNotes.Add(localMessage)
            Exit Sub
        End If
        SyncLock m_SchemaProblemsLogged
            ' Repeated keys never count. The key that brings the set to 200 is logged with a
            ' notice, and everything after it is dropped.
            If m_SchemaProblemsLogged.Count >= MaxSchemaProblemsLogged Then Exit Sub
            If Not m_SchemaProblemsLogged.Add(localKey) Then Exit Sub
            If m_SchemaProblemsLogged.Count = MaxSchemaProblemsLogged Then
                localMessage &= " (No further schema problems are logged for this driver until it is restarted.)"
            End If
        End SyncLock
        FENREVELLogs.LogSystemError(0, True, SchemaLogCategory, m_Name, localSource, 1, localMessage,
                               False, False, "")
    End Sub

#End Region

#End Region

End Class
