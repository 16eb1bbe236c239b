Imports System.Globalization
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ''' <summary>
    ''' One alarm record as an oBIX server gives it in an alarm query or feed: an obj implementing
    ''' obix:Alarm (oBIX 1.1, Alarming) - a <c>source</c> ref and a <c>timestamp</c> - and, by the
    ''' contracts it lists, obix:StatefulAlarm (<c>normalTimestamp</c>), obix:AckAlarm
    ''' (<c>ackTimestamp</c>, <c>ackUser</c> and the <c>ack</c> op) and obix:PointAlarm
    ''' (<c>alarmValue</c>).
    ''' </summary>
    ''' <remarks>Immutable; the object it was read from is kept, so the mapping can read the server's
    ''' other children (<see cref="Other"/>).</remarks>
    Friend NotInheritable Class ObixAlarmRecord

        Private Const AlarmContract As String = "obix:Alarm"
        Private Const StatefulContract As String = "obix:StatefulAlarm"
        Private Const AckContract As String = "obix:AckAlarm"
        Private Const PointContract As String = "obix:PointAlarm"

        Private ReadOnly m_Object As ObixObject

        Private Sub New(obj As ObixObject)
            m_Object = obj
        End Sub

        ''' <summary>The absolute URI of the alarm instance; Nothing when the record has no href.</summary>
        Public ReadOnly Property Uri As Uri

        ''' <summary>The source key of the record's <c>source</c> ref; Nothing when it names none.</summary>
        Public ReadOnly Property Source As String

        ''' <summary>The display name the <c>source</c> ref carries; Nothing when it carries none.</summary>
        Public ReadOnly Property SourceDisplayName As String

        ''' <summary>When the alarm was raised.</summary>
        Public ReadOnly Property Timestamp As DateTimeOffset

        ''' <summary>When the source returned to normal; Nothing while it is still in alarm, or for
        ''' a record that is not stateful.</summary>
        Public ReadOnly Property NormalTimestamp As DateTimeOffset?

        ''' <summary>When the alarm was acknowledged; Nothing while it is not.</summary>
        Public ReadOnly Property AckTimestamp As DateTimeOffset?

        ''' <summary>Who acknowledged the alarm; Nothing while no one has.</summary>
        Public ReadOnly Property AckUser As String

        ''' <summary>The absolute URI of the record's <c>ack</c> op; Nothing when it has none.</summary>
        Public ReadOnly Property AckUri As Uri

        ''' <summary>True for an obix:StatefulAlarm, whose end the <c>normalTimestamp</c> tells.</summary>
        Public ReadOnly Property IsStateful As Boolean

        ''' <summary>True for an obix:AckAlarm with an <c>ack</c> op on the Lobby's server.</summary>
        Public ReadOnly Property CanAck As Boolean

        ''' <summary>True for an obix:PointAlarm, which carries the value in alarm.</summary>
        Public ReadOnly Property IsPoint As Boolean

        ''' <summary>The <c>alarmValue</c> child; Nothing when there is none.</summary>
        Public ReadOnly Property AlarmValue As ObixObject

        ''' <summary>The record's display text.</summary>
        Public ReadOnly Property Display As String

        ''' <summary>The record's status facet.</summary>
        Public ReadOnly Property Status As String

        ''' <summary>The record's child of that name, for the server's own extensions.</summary>
        Public Function Other(name As String) As ObixObject
            Return m_Object.Child(name)
        End Function

        ''' <summary>Reads one alarm record.</summary>
        ''' <param name="item">The object the query or feed listed.</param>
        ''' <param name="baseUri">The base its hrefs resolve against.</param>
        ''' <param name="lobbyUri">The Lobby, which source keys and the ack op are judged against.</param>
        ''' <param name="refusal">Why the object is no record, when Nothing is returned.</param>
        ''' <returns>The record, or Nothing when the object is no readable alarm.</returns>
        Friend Shared Function Read(item As ObixObject, baseUri As Uri, lobbyUri As Uri, ByRef refusal As String) As ObixAlarmRecord
            refusal = Nothing
            If item Is Nothing Then
                refusal = "the answer holds no alarm object"
                Return Nothing
            End If
            If item.Kind <> ObixKind.Obj Then
                refusal = "a " & ObixKinds.ToName(item.Kind) & " is no alarm" & Where(item)
                Return Nothing
            End If
            Dim stateful As Boolean = ObixContracts.Implements(item, StatefulContract)
            Dim ackable As Boolean = ObixContracts.Implements(item, AckContract)
            Dim point As Boolean = ObixContracts.Implements(item, PointContract)
            ' Each of the three alarm contracts extends obix:Alarm, so naming one of them is enough.
            If Not (stateful OrElse ackable OrElse point OrElse ObixContracts.Implements(item, AlarmContract)) Then
                refusal = "the object does not implement obix:Alarm" & Where(item)
                Return Nothing
            End If

            Dim raised As DateTimeOffset? = Nothing
            If Not ReadTime(item.Child("timestamp"), raised) OrElse Not raised.HasValue Then
                refusal = "the alarm has no readable timestamp" & Where(item)
                Return Nothing
            End If
            Dim normal As DateTimeOffset? = Nothing
            If Not ReadTime(item.Child("normalTimestamp"), normal) Then
                refusal = "the alarm's normalTimestamp is not a time" & Where(item)
                Return Nothing
            End If
            Dim acked As DateTimeOffset? = Nothing
            If Not ReadTime(item.Child("ackTimestamp"), acked) Then
                refusal = "the alarm's ackTimestamp is not a time" & Where(item)
                Return Nothing
            End If

            Dim ackOp As ObixObject = item.Child("ack")
            Dim ackUri As Uri = Nothing
            If ackOp IsNot Nothing AndAlso ackOp.Kind = ObixKind.Op Then ackUri = ResolveOn(baseUri, ackOp.Href)

            Dim record As New ObixAlarmRecord(item) With {
                ._Uri = ResolveOn(baseUri, item.Href),
                ._Timestamp = raised.Value,
                ._NormalTimestamp = normal,
                ._AckTimestamp = acked,
                ._AckUri = ackUri,
                ._IsStateful = stateful,
                ._IsPoint = point,
                ._Display = item.Display,
                ._Status = item.Status,
                ._AlarmValue = item.Child("alarmValue")}
            ' The ack op must stay on the Lobby's server, the only one a write may go to.
            record._CanAck = ackable AndAlso ackUri IsNot Nothing AndAlso
                (lobbyUri Is Nothing OrElse ObixHrefs.SameServer(lobbyUri, ackUri))

            Dim user As ObixObject = item.Child("ackUser")
            If user IsNot Nothing AndAlso Not user.IsNull Then record._AckUser = user.Val

            Dim source As ObixObject = item.Child("source")
            If source IsNot Nothing Then
                Dim sourceUri As Uri = ResolveOn(baseUri, source.Href)
                If sourceUri IsNot Nothing Then record._Source = SourceKey(lobbyUri, sourceUri, sourceUri.AbsoluteUri)
                record._SourceDisplayName = If(String.IsNullOrEmpty(source.Display), source.DisplayName, source.Display)
            End If
            Return record
        End Function

        ''' <summary>Reads an abstime child.</summary>
        ''' <param name="obj">The child, or Nothing.</param>
        ''' <param name="time">The time read; Nothing for a missing or null child.</param>
        ''' <returns>False when the child is there but is no readable abstime.</returns>
        Friend Shared Function ReadTime(obj As ObixObject, ByRef time As DateTimeOffset?) As Boolean
            time = Nothing
            If obj Is Nothing OrElse obj.IsNull Then Return True
            If obj.Kind <> ObixKind.Abstime Then Return False
            If obj.Val Is Nothing Then Return True
            Dim moment As DateTimeOffset
            ' A time without an offset is taken as UTC, as the value converter reads it.
            If Not DateTimeOffset.TryParse(obj.Val, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, moment) Then Return False
            time = moment
            Return True
        End Function

        ''' <summary>
        ''' The source key of an object: its path when it is on the Lobby's server, so the same source
        ''' read through another base gives the same key, otherwise <paramref name="fallback"/>.
        ''' </summary>
        ''' <returns>The key, or <paramref name="fallback"/> when <paramref name="uri"/> is Nothing.</returns>
        Friend Shared Function SourceKey(lobbyUri As Uri, uri As Uri, fallback As String) As String
            If uri Is Nothing OrElse Not uri.IsAbsoluteUri Then Return fallback
            If lobbyUri IsNot Nothing AndAlso ObixHrefs.SameServer(lobbyUri, uri) Then Return uri.AbsolutePath
            Return fallback
        End Function

        Private Shared Function ResolveOn(baseUri As Uri, href As String) As Uri
            If String.IsNullOrEmpty(href) Then Return Nothing
            If baseUri Is Nothing Then
                Dim absolute As Uri = Nothing
                Return If(System.Uri.TryCreate(href, UriKind.Absolute, absolute), absolute, Nothing)
            End If
            Return ObixHrefs.Resolve(baseUri, href)
        End Function

        Private Shared Function Where(item As ObixObject) As String
            Return If(String.IsNullOrEmpty(item.Href), "", " at " & item.Href)
        End Function

    End Class

End Namespace
