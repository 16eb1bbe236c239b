Imports System.Globalization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ''' <summary>
    ''' The value of an AlarmRecord tag: the latest alarm record of the source the tag's href names,
    ''' as JSON, with the count of the source's open records.
    ''' </summary>
    Friend NotInheritable Class ObixAlarmRecordTag

        Private Sub New()
        End Sub

        ''' <summary>The JSON of a record: its source, times, ack state, text and value.</summary>
        ''' <param name="record">The record.</param>
        ''' <param name="source">The source the record is kept under.</param>
        ''' <param name="activeCount">The open records of the source.</param>
        Friend Shared Function Render(record As ObixAlarmRecord, source As String, activeCount As Integer) As String
            ArgumentNullException.ThrowIfNull(record, NameOf(record))
            Dim json As New JObject From {
                {"source", source},
                {"sourceDisplayName", record.SourceDisplayName},
                {"uri", record.Uri?.AbsoluteUri},
                {"timestamp", TimeText(record.Timestamp)},
                {"normalTimestamp", TimeText(record.NormalTimestamp)},
                {"ackTimestamp", TimeText(record.AckTimestamp)},
                {"ackUser", record.AckUser},
                {"stateful", record.IsStateful},
                {"ackable", record.CanAck},
                {"display", record.Display},
                {"status", record.Status},
                {"value", ValueToken(record)},
                {"activeCount", activeCount}}
            Return json.ToString(Formatting.None)
        End Function

        ''' <summary>True when two records render the same, whatever source and count they are kept with.</summary>
        Friend Shared Function SameJson(a As ObixAlarmRecord, b As ObixAlarmRecord) As Boolean
            If a Is b Then Return True
            If a Is Nothing OrElse b Is Nothing Then Return False
            Return String.Equals(Render(a, Nothing, 0), Render(b, Nothing, 0), StringComparison.Ordinal)
        End Function

        ''' <summary>The tag value for an AlarmRecord tag whose href, relative to the Lobby, names a source.</summary>
        ''' <param name="tracker">The interface's alarm tracker; Nothing when alarms are not imported.</param>
        ''' <param name="lobbyUri">The Lobby the href is relative to.</param>
        ''' <param name="href">The tag's href.</param>
        ''' <param name="dataType">The tag's data type: the JSON is text, so only text types take it.</param>
        ''' <returns>"{}" when the source carries no record.</returns>
        Friend Shared Function ValueFor(tracker As ObixAlarmTracker, lobbyUri As Uri, href As String, dataType As ClassFENREVELProperties.DataType) As ObixValue
            If tracker Is Nothing Then Return ObixValue.Bad("alarms are not imported on this interface")
            Select Case dataType
                Case ClassFENREVELProperties.DataType.JSON, ClassFENREVELProperties.DataType.String, ClassFENREVELProperties.DataType.Object
                Case Else
                    Return ObixValue.Mismatch("an AlarmRecord tag gives JSON text, which does not convert to the data type " & dataType.ToString().Replace("_x_", " "))
            End Select
            If lobbyUri Is Nothing Then Return ObixValue.Bad("the interface has no Lobby")
            Dim uri As Uri = ObixHrefs.Resolve(lobbyUri, If(href, ""))
            If uri Is Nothing Then Return ObixValue.Bad("the href " & href & " is not a URI")
            Return ObixValue.Ok(tracker.RecordJson(ObixAlarmRecord.SourceKey(lobbyUri, uri, uri.AbsoluteUri)))
        End Function

        Private Shared Function TimeText(time As DateTimeOffset?) As String
            If Not time.HasValue Then Return Nothing
            Return time.Value.ToString("yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The alarm value: a number where it reads as a finite one, a truth value for a
        ''' bool, otherwise its text; null for a record that is no point alarm.</summary>
        Private Shared Function ValueToken(record As ObixAlarmRecord) As JToken
            Dim value As ObixObject = record.AlarmValue
            If Not record.IsPoint OrElse value Is Nothing OrElse value.IsNull OrElse value.Val Is Nothing Then Return JValue.CreateNull()
            If value.Kind = ObixKind.Bool AndAlso value.BoolValue.HasValue Then Return New JValue(value.BoolValue.Value)
            Dim real As Double? = value.RealValue
            If real.HasValue AndAlso Double.IsFinite(real.Value) Then Return New JValue(real.Value)
            Return New JValue(value.Val)
        End Function

    End Class

End Namespace
