Option Strict On
Option Explicit On

Imports System.Net.Http
Imports System.Text
Imports System.Xml

Imports ZalreZo.oBIXCore

Namespace oBIXDriver


  ''' <summary>
  ''' Reads and appends to oBIX histories: queries, rollups, feeds and appends, over the
  ''' ops a history gives on the Lobby's own server.
  ''' </summary>
  Friend NotInheritable Class ObixHistory

    ''' <summary>Most records one query, rollup or append handles.</summary>
    Friend Const MaxRecords As Integer = 5000

    Private ReadOnly m_Session As IObixTransport
    Private ReadOnly m_LobbyUri As Uri
    Private ReadOnly m_Ranges As ObixRangeCache

    Private ReadOnly m_Read As ObixValueConverter
    Private ReadOnly m_Write As ObixWriteValueConverter

    Private ReadOnly m_Counters As ObixDriverCounters


    Friend Sub New(session As IObixTransport, lobbyUri As Uri, ranges As ObixRangeCache, Optional counters As ObixDriverCounters = Nothing)

      ArgumentNullException.ThrowIfNull(session, NameOf(session))
      ArgumentNullException.ThrowIfNull(lobbyUri, NameOf(lobbyUri))
      ArgumentNullException.ThrowIfNull(ranges, NameOf(ranges))

      ' Without counters, a private set is made and the counts go nowhere else.
      m_Counters = If(counters, New ObixDriverCounters())

      m_Session = session
      m_LobbyUri = lobbyUri
      m_Ranges = ranges

      ' Both converters share the range cache, so a range that ConvertAsync reads is seen by both.
      m_Read = New ObixValueConverter(ranges)
      m_Write = New ObixWriteValueConverter(ranges)

    End Sub


    ''' <summary>
    ''' The value element of a history's prototype, or Nothing where the history has no
    ''' prototype value or its value is not a value kind.
    ''' </summary>
    Private Shared Function PrototypeValue(history As ObixObject) As ObixObject
      Dim prototypeElement = history.Child("prototype")
      Dim value = If(prototypeElement Is Nothing, Nothing, prototypeElement.Child("value"))
      Return If(value IsNot Nothing AndAlso ObixValueConverter.IsValueKind(value.Kind), value, Nothing)
    End Function

    ''' <summary>
    ''' Read one whole HistoryRecord the server returned over a path. A record without a
    ''' timestamp, or with a timestamp that cannot be read, is not a record.
    ''' </summary>
    Private Function ReadItem(item As ObixObject, root As ObixObject, baseUri As Uri) As ObixHistoryRecord
      Dim time As DateTimeOffset? = Nothing

      Dim timeElement = item.Child("timestamp")
      ' The timestamp must be an abstime that reads to a value. Otherwise the item is not a record
      ' and the caller counts it as skipped.
      If timeElement Is Nothing OrElse timeElement.Kind <> ObixKind.Abstime OrElse
         Not ObixAlarmRecord.ReadTime(timeElement, time) OrElse Not time.HasValue Then
        Return Nothing
      End If

      Return ReadRecord(item, time.Value, root, baseUri)
    End Function

    ''' <summary>
    ''' Read the value of a HistoryRecord whose time is known.
    ''' </summary>
    Private Function ReadRecord(item As ObixObject, time As DateTimeOffset, root As ObixObject, baseUri As Uri) As ObixHistoryRecord
      Dim record As New ObixHistoryRecord() With {.Timestamp = time}

      Dim valueElement = item.Child("value")
      If valueElement Is Nothing Then
        ' A record without a value is still returned, with a reason, rather than skipped.
        record.Reason = "the record has no value"
        Return record
      End If

      Dim converted = m_Read.Convert(valueElement, root, baseUri, ClassFENREVELProperties.oBIXTagFields.Value, "", ClassFENREVELProperties.DataType.Object)

      record.Value = converted.Value
      ' A discarded value is kept on the record but marked not good.
      record.Good = converted.Good AndAlso Not converted.Discarded
      record.Reason = converted.Reason

      Return record
    End Function

    ''' <summary>
    ''' The data list of a reply, or the reason it gives none.
    ''' </summary>
    Private Shared Function DataOf(reply As ObixResponse, ByRef data As ObixObject) As String
      data = Nothing

      If Not reply.Succeeded OrElse reply.Document Is Nothing Then Return ObixReplies.Describe(reply)

      Dim root = reply.Document.Root

      Dim dataElement = root.Child("data")
      If dataElement IsNot Nothing AndAlso dataElement.Kind = ObixKind.List Then
        data = dataElement
        Return Nothing
      End If

      ' A dataRef is only looked at when there is no data element. A data element that is not a
      ' list falls through to the failure below.
      If dataElement Is Nothing AndAlso root.Child("dataRef") IsNot Nothing Then
        Return "the answer gives its records only through a dataRef, which is not read"
      End If

      If dataElement Is Nothing Then
        Dim count = root.Child("count")?.IntValue
        ' A reply with no data list but a count of 0 is an empty answer, not a failure.
        If count.HasValue AndAlso count.Value = 0 Then Return Nothing
      End If

      Return "the answer has no data list"
    End Function

    ''' <summary>
    ''' Whether the reply reports that the history holds more records than the list gives.
    ''' </summary>
    Private Shared Function ReportsMore(root As ObixObject, data As ObixObject) As Boolean
      Dim count = root.Child("count")?.IntValue
      ' For example, a count of 120 against a list of 101 items reports more records.
      Return count.HasValue AndAlso count.Value > data.Children.Count
    End Function

    ''' <summary>
    ''' Make one oBIX parameter object, a filter, a rollup input, a feed filter: a list of
    ''' named children. A value the object does not give is not made; the server reads an
    ''' absent value as the default.
    ''' </summary>
    Private Shared Function Filter(contract As String, start As DateTimeOffset?, until As DateTimeOffset?, limit As Integer?, interval As TimeSpan?, Optional name As String = Nothing) As ObixObject
      Dim filterBuilder As New ObixObjectBuilder(ObixKind.Obj) With {.Name = name}
      filterBuilder.Is.Add(contract)

      If limit.HasValue Then
        filterBuilder.Children.Add(New ObixObjectBuilder(ObixKind.Int) With {
                                   .Name = "limit", .Val = limit.Value.ToString(Globalization.CultureInfo.InvariantCulture)}.Build())
      End If

      If start.HasValue Then
        filterBuilder.Children.Add(New ObixObjectBuilder(ObixKind.Abstime) With {
                                   .Name = "start", .Val = ObixWriteValueConverter.AbstimeText(start.Value)}.Build())
      End If

      If until.HasValue Then
        filterBuilder.Children.Add(New ObixObjectBuilder(ObixKind.Abstime) With {
                                   .Name = "end", .Val = ObixWriteValueConverter.AbstimeText(until.Value)}.Build())
      End If

      If interval.HasValue Then
        filterBuilder.Children.Add(New ObixObjectBuilder(ObixKind.Reltime) With {
                                   .Name = "interval", .Val = XmlConvert.ToString(interval.Value)}.Build())
      End If

      Return filterBuilder.Build()
    End Function


    ''' <summary>
    ''' Read the records a history's feed delivered; an item that is not a record is
    ''' counted as skipped.
    ''' </summary>
    Friend Function ReadFeed(value As ObixReadValue, ByRef skipped As Integer) As List(Of ObixHistoryRecord)
      Dim records As New List(Of ObixHistoryRecord)
      ' skipped is only added to, so a caller can total it across several feeds.
      For Each item In value.Addressed.Children
        Dim record = ReadItem(item, value.DocumentRoot, value.BaseUri)
        If record Is Nothing Then
          skipped += 1
          Continue For
        End If
        records.Add(record)
      Next
      Return records
    End Function

    ''' <summary>
    ''' The filter a history's feed is watched with: the records from the start on.
    ''' </summary>
    Friend Shared Function FeedFilter(start As DateTimeOffset?) As ObixObject
      ' A feed filter gives only a start, with no end and no limit. The name "in" makes it the
      ' op's input.
      Return Filter("obix:HistoryFilter", start, Nothing, Nothing, Nothing, "in")
    End Function


    ''' <summary>
    ''' Read one whole HistoryRollup, the server's rollup of the records in one interval.
    ''' </summary>
    Private Shared Function ReadRollup(item As ObixObject) As ObixRollupRecord
      Dim start As DateTimeOffset? = Nothing
      Dim [end] As DateTimeOffset? = Nothing

      ' A rollup needs a start, an end and a count of zero or more. min, max, avg and sum may each
      ' be absent or null.
      If Not ObixAlarmRecord.ReadTime(item.Child("start"), start) OrElse Not start.HasValue Then Return Nothing
      If Not ObixAlarmRecord.ReadTime(item.Child("end"), [end]) OrElse Not [end].HasValue Then Return Nothing

      Dim count = item.Child("count")?.IntValue
      If Not count.HasValue OrElse count.Value < 0 Then Return Nothing

      Return New ObixRollupRecord() With {
        .Start = start.Value,
        .End = [end].Value,
        .Count = count.Value,
        .Min = Figure(item, "min"),
        .Max = Figure(item, "max"),
        .Avg = Figure(item, "avg"),
        .Sum = Figure(item, "sum")
      }
    End Function

    Private Shared Function Figure(item As ObixObject, name As String) As Double?
      Dim figureElement = item.Child(name)
      Return If(figureElement Is Nothing OrElse figureElement.IsNull, CType(Nothing, Double?), figureElement.RealValue)
    End Function


    ''' <summary>
    ''' The oBIX value kind of a value the service sends, read from its type. A type that
    ''' says no kind gives Nothing.
    ''' </summary>
    Private Shared Function KindOf(value As Object) As ObixKind?
      If value Is Nothing Then Return Nothing
      ' BigInteger and DateTimeOffset are checked first because both have the type code Object. An
      ' enum takes the type code of its underlying integer and so maps to Int.
      If TypeOf value Is Numerics.BigInteger Then Return ObixKind.Int
      If TypeOf value Is DateTimeOffset Then Return ObixKind.Abstime

      Select Case Type.GetTypeCode(value.GetType())
        Case TypeCode.Boolean : Return ObixKind.Bool
        Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16,
             TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return ObixKind.Int
        Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return ObixKind.Real
        Case TypeCode.String : Return ObixKind.Str
        Case TypeCode.DateTime : Return ObixKind.Abstime
      End Select

      ' Char, Object and DBNull values give no kind.
      Return Nothing
    End Function

    Private Shared Function TimeText(time As DateTimeOffset) As String
      Return ObixWriteValueConverter.AbstimeText(time)
    End Function


#Region "Reading the operations of a history"

    ''' <summary>
    ''' The history read at a path and the op asked for; an op another server holds is
    ''' not followed. Nothing in Failure says the op was found; BaseUri is the base the
    ''' history's hrefs resolve against.
    ''' </summary>
    Private NotInheritable Class Found
      Friend Failure As String
      Friend Root As ObixObject
      Friend BaseUri As Uri
      Friend OpUri As Uri
    End Class

    Private Async Function FindAsync(href As String, opName As String, ct As Threading.CancellationToken) As Task(Of Found)

      Dim reply = Await m_Session.AsideAsync(HttpMethod.Get, href, Nothing, ct).ConfigureAwait(False)
      If Not reply.Succeeded OrElse reply.Document Is Nothing Then
        Return New Found() With {.Failure = "the history could not be read, " & ObixReplies.Describe(reply)}
      End If

      Dim found As New Found() With {.Root = reply.Document.Root, .BaseUri = ObixReplies.BaseOf(reply)}

      Dim opElement = found.Root.Child(opName)
      ' The op must be an Op element with a non-empty href, or it is not sent.
      If opElement Is Nothing OrElse opElement.Kind <> ObixKind.Op OrElse String.IsNullOrEmpty(opElement.Href) Then
        found.Failure = "the history has no " & opName & " op; not sent"
        Return found
      End If

      Dim opUri = ObixHrefs.Resolve(found.BaseUri, opElement.Href)
      If opUri Is Nothing Then
        found.Failure = "the history's " & opName & " op href, " & opElement.Href & ", is not a URI; not sent"
        Return found
      End If

      ' An op that resolves to another server than the Lobby is never requested.
      If Not ObixHrefs.SameServer(m_LobbyUri, opUri) Then
        found.Failure = "the history's " & opName & " op, " & opUri.AbsoluteUri & ", is on another server than the Lobby; not sent"
        Return found
      End If

      found.OpUri = opUri
      Return found
    End Function

    ''' <summary>
    ''' Read the records a history holds in a range of time, the oldest first: the op is
    ''' asked for one record more than the driver returns, to tell whether it holds more
    ''' to give.
    ''' </summary>
    Friend Async Function QueryAsync(href As String, start As DateTimeOffset?, until As DateTimeOffset?, limit As Integer, ct As Threading.CancellationToken) As Task(Of ObixHistoryQueryResult)
      ' limit runs from 1 to MaxRecords.
      If limit < 1 OrElse limit > MaxRecords Then Throw New ArgumentOutOfRangeException(NameOf(limit))

      Dim result As New ObixHistoryQueryResult()

      Dim found = Await FindAsync(href, "query", ct).ConfigureAwait(False)
      If found.Failure IsNot Nothing Then
        result.Failure = found.Failure
        Return result
      End If

      Return Await QueryAtAsync(found.OpUri, start, until, limit, ct).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Read the records a history's query op returns in a range of time, from the op's
    ''' own address: the oldest first. The op is asked for one record more than the driver
    ''' returns, to tell whether it holds more to give.
    ''' </summary>
    Friend Async Function QueryAtAsync(opUri As Uri, start As DateTimeOffset?, until As DateTimeOffset?, limit As Integer, ct As Threading.CancellationToken) As Task(Of ObixHistoryQueryResult)
      If limit < 1 OrElse limit > MaxRecords Then Throw New ArgumentOutOfRangeException(NameOf(limit))

      Dim result As New ObixHistoryQueryResult()

      ' The op is asked for limit + 1 records. For example, with limit 100 it asks for 101, and a
      ' 101st record in range marks the result incomplete. Because limit is at most MaxRecords,
      ' the sum is at most 5001.
      Dim reply = Await m_Session.AsideAsync(HttpMethod.Post, opUri.AbsoluteUri, Filter("obix:HistoryFilter", start, until, limit + 1, Nothing), ct).ConfigureAwait(False)
      Dim data As ObixObject = Nothing
      result.Failure = DataOf(reply, data)
      ' Failure is Nothing with data Nothing only when the reply has no data list and its count is
      ' 0. That is an empty answer, and it is returned as complete.
      If result.Failure IsNot Nothing OrElse data Is Nothing Then
        result.Complete = result.Failure Is Nothing
        Return result
      End If

      Dim root = reply.Document.Root
      Dim baseUri = ObixReplies.BaseOf(reply)

      Dim records As New List(Of ObixHistoryRecord)
      For Each item In data.Children
        Dim record = ReadItem(item, root, baseUri)
        If record Is Nothing Then
          result.Skipped += 1
          Continue For
        End If

        ' A record outside the range asked for is left out.
        If start.HasValue AndAlso record.Timestamp < start.Value Then Continue For
        If until.HasValue AndAlso record.Timestamp > until.Value Then Continue For

        records.Add(record)
      Next

      ' Records are sorted by time whatever order the server sent them in, so Take keeps the
      ' oldest.
      Dim ordered = records.OrderBy(Function(r) r.Timestamp).ToList()
      result.Records.AddRange(ordered.Take(limit))
      m_Counters.HistoryRecordsRead(result.Records.Count)

      ' Complete needs both checks. No more than limit records may remain after the range filter,
      ' and the server's count must not exceed the list it sent. Records skipped as unreadable or
      ' out of range do not add to ordered.Count.
      result.Complete = ordered.Count <= limit AndAlso Not ReportsMore(root, data)

      Return result
    End Function

    ''' <summary>
    ''' Read what the history gives on its own: its query op, its end and its feed; a
    ''' feed another server holds is not followed.
    ''' </summary>
    Friend Async Function TailOpsAsync(href As String, ct As Threading.CancellationToken) As Task(Of ObixHistoryTailOps)
      Dim found = Await FindAsync(href, "query", ct).ConfigureAwait(False)

      ' When the op is not found, QueryUri is Nothing and Failure says why.
      Dim result As New ObixHistoryTailOps() With {.Failure = found.Failure, .QueryUri = found.OpUri}
      If found.Failure IsNot Nothing Then Return result

      Dim [end] As DateTimeOffset? = Nothing
      ' An end that cannot be read leaves End unset without failing the result.
      If ObixAlarmRecord.ReadTime(found.Root.Child("end"), [end]) Then result.End = [end]

      Dim feedElement = found.Root.Child("feed")
      If feedElement IsNot Nothing AndAlso feedElement.Kind = ObixKind.Feed AndAlso
         Not String.IsNullOrEmpty(feedElement.Href) Then
        Dim feedUri = ObixHrefs.Resolve(found.BaseUri, feedElement.Href)
        ' A feed that cannot be resolved, or that lies on another server, leaves FeedUri unset
        ' while Failure stays Nothing.
        If feedUri IsNot Nothing AndAlso ObixHrefs.SameServer(m_LobbyUri, feedUri) Then result.FeedUri = feedUri
      End If

      Return result
    End Function

    ''' <summary>
    ''' Read the rollup a history's rollup op gives for a range of time, in intervals of
    ''' the length given; an item that is not a rollup is counted as skipped.
    ''' </summary>
    Friend Async Function RollupAsync(href As String, start As DateTimeOffset?, until As DateTimeOffset?, interval As TimeSpan, ct As Threading.CancellationToken) As Task(Of ObixHistoryRollupResult)
      ' An interval under one second throws before any request is made.
      If interval < TimeSpan.FromSeconds(1) Then Throw New ArgumentOutOfRangeException(NameOf(interval))

      Dim result As New ObixHistoryRollupResult()

      Dim found = Await FindAsync(href, "rollup", ct).ConfigureAwait(False)
      If found.Failure IsNot Nothing Then
        result.Failure = found.Failure
        Return result
      End If

      Dim prototype = PrototypeValue(found.Root)
      ' A history without a prototype is still rolled up. Only a known kind that is neither Int
      ' nor Real stops the rollup.
      If prototype IsNot Nothing AndAlso prototype.Kind <> ObixKind.Int AndAlso
         prototype.Kind <> ObixKind.Real Then
        result.Failure = "the history holds " & ObixKinds.ToName(prototype.Kind) & " values, and a rollup is numeric only; not sent"
        Return result
      End If

      Dim reply = Await m_Session.AsideAsync(HttpMethod.Post, found.OpUri.AbsoluteUri, Filter("obix:HistoryRollupIn", start, until, Nothing, interval), ct).ConfigureAwait(False)
      Dim data As ObixObject = Nothing
      result.Failure = DataOf(reply, data)
      If result.Failure IsNot Nothing OrElse data Is Nothing Then
        result.Complete = result.Failure Is Nothing
        Return result
      End If

      Dim records As New List(Of ObixRollupRecord)
      For Each item In data.Children
        Dim record = ReadRollup(item)
        If record Is Nothing Then
          result.Skipped += 1
          Continue For
        End If
        records.Add(record)
      Next

      Dim ordered = records.OrderBy(Function(r) r.Start).ToList()
      ' At most MaxRecords rollups are kept, the earliest first. Any more leave the result
      ' incomplete.
      result.Records.AddRange(ordered.Take(MaxRecords))
      result.Complete = ordered.Count <= MaxRecords AndAlso Not ReportsMore(reply.Document.Root, data)

      Return result
    End Function

    ''' <summary>
    ''' Add records to a history over its append op, each record appended as a whole
    ''' HistoryRecord: a record at or before the history's end is not sent. The server
    ''' orders the records by the time they carry, and works out the history's start, end
    ''' and count.
    ''' </summary>
    Friend Async Function AppendAsync(href As String, records As IReadOnlyList(Of ObixHistoryAppendItem), ct As Threading.CancellationToken) As Task(Of ObixHistoryAppendResult)
      Dim result As New ObixHistoryAppendResult()

      If records Is Nothing OrElse records.Count = 0 Then
        result.Failure = "there are no records to append; not sent"
        Return result
      End If

      If records.Count > MaxRecords Then
        result.Failure = "there are more than " & MaxRecords.ToString(Globalization.CultureInfo.InvariantCulture) & " records; not sent"
        Return result
      End If

      ' Sorting first means that a duplicate time is always in the adjacent record. DateTimeOffset
      ' equality compares instants, so 10:00+01:00 and 09:00Z count as the same time.
      Dim ordered = records.OrderBy(Function(r) r.Timestamp).ToList()
      For i = 1 To ordered.Count - 1
        If ordered(i).Timestamp = ordered(i - 1).Timestamp Then
          result.Failure = "two records are at " & TimeText(ordered(i).Timestamp) & "; not sent"
          Return result
        End If
      Next

      Dim found = Await FindAsync(href, "append", ct).ConfigureAwait(False)
      If found.Failure IsNot Nothing Then
        result.Failure = found.Failure
        Return result
      End If

      ' A record at or before the end is a record the history already has: not sent.
      Dim [end] As DateTimeOffset? = Nothing
      ' When the history gives no end, or an end that cannot be read, no record is held back.
      If ObixAlarmRecord.ReadTime(found.Root.Child("end"), [end]) AndAlso [end].HasValue Then
        ' Since the records are sorted, only the earliest can be at or before the end.
        If ordered(0).Timestamp <= [end].Value Then
          result.Failure = "the record at " & TimeText(ordered(0).Timestamp) & " is not after the history's end, " & TimeText([end].Value) & "; not sent"
          Return result
        End If
      End If

      Dim prototype = PrototypeValue(found.Root)
      ' With no prototype, the kind comes from the first record's value alone. Every later record
      ' is then converted against that same kind.
      If prototype Is Nothing Then
        Dim valueKind = KindOf(ordered(0).Value)
        If Not valueKind.HasValue Then
          Dim valueType = If(ordered(0).Value Is Nothing, "null", ordered(0).Value.GetType().Name)
          result.Failure = "the record at " & TimeText(ordered(0).Timestamp) & ": the history has no prototype, and a " & valueType & " value says no kind; not sent"
          Return result
        End If
        prototype = New ObixObjectBuilder(valueKind.Value).Build()
      End If

      Dim dataBuilder As New ObixObjectBuilder(ObixKind.List) With {.Name = "data"}
      dataBuilder.Of.Add("obix:HistoryRecord")

      For Each item In ordered
        Dim converted = Await ConvertAsync(item.Value, prototype, found.Root, found.BaseUri, ct).ConfigureAwait(False)
        ' One record that cannot be converted stops the whole append, and nothing is sent.
        If converted.Val Is Nothing Then
          result.Failure = "the record at " & TimeText(item.Timestamp) & ": " & converted.Reason & "; not sent"
          Return result
        End If

        Dim recordBuilder As New ObixObjectBuilder(ObixKind.Obj)
        recordBuilder.Is.Add("obix:HistoryRecord")
        recordBuilder.Children.Add(New ObixObjectBuilder(ObixKind.Abstime) With {
                                   .Name = "timestamp", .Val = TimeText(item.Timestamp)}.Build())
        recordBuilder.Children.Add(New ObixObjectBuilder(converted.Kind) With {
                                   .Name = "value", .Val = converted.Val}.Build())
        dataBuilder.Children.Add(recordBuilder.Build())
      Next

      Dim appendBuilder As New ObixObjectBuilder(ObixKind.Obj)
      appendBuilder.Is.Add("obix:HistoryAppendIn")
      appendBuilder.Children.Add(dataBuilder.Build())

      ' A failed reply below still carries Sent, the number of records that went out.
      result.Sent = ordered.Count

      Dim reply = Await m_Session.WriteAsync(HttpMethod.Post, found.OpUri.AbsoluteUri, appendBuilder.Build(), ct).ConfigureAwait(False)
      If Not reply.Succeeded OrElse reply.Document Is Nothing Then
        result.Failure = ObixReplies.Describe(reply)
        Return result
      End If

      Dim root = reply.Document.Root

      ' What the server added. Until it reports that, the records sent are not known to
      ' be in the history.

      Dim numAdded = root.Child("numAdded")?.IntValue
      ' For example, with Sent 10, a numAdded of 12 or -1 is a failure, and Added stays unset.
      If Not numAdded.HasValue OrElse numAdded.Value < 0 OrElse numAdded.Value > result.Sent Then
        result.Failure = "the answer has no numAdded from 0 to " & result.Sent.ToString(Globalization.CultureInfo.InvariantCulture) & ", so what the server added is not known"
        Return result
      End If

      result.Added = numAdded.Value
      result.NewCount = root.Child("newCount")?.IntValue

      Dim newTime As DateTimeOffset? = Nothing
      If ObixAlarmRecord.ReadTime(root.Child("newStart"), newTime) Then result.NewStart = newTime
      ' newTime is reused. NewStart and NewEnd are set only where their element reads.
      If ObixAlarmRecord.ReadTime(root.Child("newEnd"), newTime) Then result.NewEnd = newTime

      Return result
    End Function

    ''' <summary>
    ''' Turn a value into an oBIX value of the element a record is given in.
    ''' </summary>
    Private Async Function ConvertAsync(value As Object, primitive As ObixObject, root As ObixObject, baseUri As Uri, ct As Threading.CancellationToken) As Task(Of ObixWriteValue)
      ' The first conversion may need a range that is not cached yet. In that case the range is
      ' read, cached, and the value converted once more.
      Dim converted = m_Write.Convert(value, ClassFENREVELProperties.DataType.Object, primitive, root, baseUri, Nothing)
      Dim rangeUri = converted.NeedsRange
      If rangeUri Is Nothing Then Return converted

      Dim reply = Await m_Session.GetAsync(rangeUri.AbsoluteUri, ct).ConfigureAwait(False)
      If reply.Succeeded AndAlso reply.Document IsNot Nothing Then
        m_Ranges.Add(rangeUri, reply.Document.Root)
      ElseIf Not ObixHttpSession.MayCure(reply) Then
        m_Ranges.AddMissing(rangeUri)
      End If

      converted = m_Write.Convert(value, ClassFENREVELProperties.DataType.Object, primitive, root, baseUri, Nothing)
      ' A range that is still needed after the read means the read failed.
      If converted.NeedsRange Is Nothing Then Return converted
      Return ObixWriteValue.Failed("the range " & rangeUri.AbsoluteUri & " could not be read, " & ObixReplies.Describe(reply))
    End Function

#End Region

  End Class

End Namespace
