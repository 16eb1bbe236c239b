Imports System.Xml

Namespace oBIXServer

    ''' <summary>
    ''' A history feed for one target. It keeps a mark so that a re-read yields only the rows after it.
    ''' </summary>
    Friend NotInheritable Class ObixServerHistoryFeed

        Friend ReadOnly Property Target As ObixServerTarget
        Friend ReadOnly Property Filter As ObixServerHistoryFilter

        ''' <summary>
        ''' Gets the time of the mark.
        ''' </summary>
        Friend ReadOnly Property MarkTime As DateTimeOffset?

        ''' <summary>
        ''' Gets how many rows sit on the mark.
        ''' </summary>
        Friend ReadOnly Property AtMark As Integer

        ''' <summary>
        ''' Cached by KindFor. It stays unset while every row seen has been Nothing or DBNull.
        ''' </summary>
        Private m_Kind? As ZalreZo.oBIXCore.ObixKind

        Friend Sub New(target As ObixServerTarget, filter As ObixServerHistoryFilter)

            ArgumentNullException.ThrowIfNull(target, NameOf(target))
            ArgumentNullException.ThrowIfNull(filter, NameOf(filter))

            Me.Target = target
            Me.Filter = filter
        End Sub

        ''' <summary>
        ''' Advances the mark past the given rows.
        ''' </summary>
        Friend Function Advance(records As IEnumerable(Of ObixServerHistoryRecord)) As Integer

            ArgumentNullException.ThrowIfNull(records, NameOf(records))

            Dim passed As Integer = 0

            ' Each row replaces the mark unless it shares the mark's time, so rows must arrive in
            ' time order or the mark can move backward. Continuing the example, the mark ends at
            ' 10:01 with AtMark 1. An empty list leaves the mark unchanged and returns 0.
            For Each record As ObixServerHistoryRecord In records

                If _MarkTime.HasValue AndAlso record.Timestamp = _MarkTime.Value Then
                    _AtMark += 1
                Else
                    _MarkTime = record.Timestamp
                    _AtMark = 1
                End If

                passed += 1
            Next

            Return passed
        End Function

        ''' <summary>
        ''' Folds in a re-read and reports how many rows were gained.
        ''' </summary>
        Friend Function Refreshed(records As IReadOnlyList(Of ObixServerHistoryRecord)) As Integer

            ArgumentNullException.ThrowIfNull(records, NameOf(records))

            Dim fresh As New List(Of ObixServerHistoryRecord)()
            Dim skipped As Integer = 0

            For Each record As ObixServerHistoryRecord In records

                ' A row counts as new if it is later than the mark. A row at the mark's own time
                ' is new only after the first AtMark such rows, which were already returned. Rows
                ' earlier than the mark are dropped. Example: the mark is 10:00 with AtMark 2, and
                ' a re-read gives 09:59, 10:00, 10:00, 10:00, 10:01. Only the third 10:00 row and
                ' the 10:01 row are new, so this returns 2.
                If Not _MarkTime.HasValue OrElse record.Timestamp > _MarkTime.Value Then
                    fresh.Add(record)
                ElseIf record.Timestamp = _MarkTime.Value Then
                    skipped += 1
                    If skipped > _AtMark Then
                        fresh.Add(record)
                    End If
                End If
            Next

            Return Advance(fresh)
        End Function

        ''' <summary>
        ''' Gets the value kind.
        ''' </summary>
        Friend Function KindFor(records As IReadOnlyList(Of ObixServerHistoryRecord)) As ZalreZo.oBIXCore.ObixKind

            ArgumentNullException.ThrowIfNull(records, NameOf(records))

            ' The kind is fixed only once some row holds a real value. Until then Real is returned
            ' without being cached, so a later read that has values can still set it.
            If Not m_Kind.HasValue Then
                If records.Any(Function(record) record.Value IsNot Nothing _
                                    AndAlso Not TypeOf record.Value Is DBNull) Then

                    m_Kind = ObixServerHistories.KindOf(records)
                End If
            End If

            Return If(m_Kind, ZalreZo.oBIXCore.ObixKind.Real)
        End Function
    End Class


    ''' <summary>
    ''' The client half of a history read.
    ''' </summary>
    Friend NotInheritable Class ObixServerHistoryFilter

        ''' <summary>
        ''' Gets the most records a read should return.
        ''' </summary>
        Friend Property Limit As Long?

        ''' <summary>
        ''' The start of the read.
        ''' </summary>
        Friend Property Start As DateTimeOffset?

        ''' <summary>
        ''' The end of the read.
        ''' </summary>
        Friend Property [End] As DateTimeOffset?


        ''' <summary>
        ''' The requested format.
        ''' </summary>
        Friend Property Format As String

        ''' <summary>
        ''' Creates a history filter that sets nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Client filter
        ''' </summary>
        Friend Shared Function Read(body As ZalreZo.oBIXCore.ObixObject, zone As TimeZoneInfo, readFormat As Boolean,
                                    ByRef failure As String) As ObixServerHistoryFilter

            Dim limited As Long? = Nothing
            Dim moment As DateTimeOffset? = Nothing
            failure = Nothing

            Dim result As New ObixServerHistoryFilter()

            ' A missing body, or a null obj below, means no filter at all and gives an empty
            ' filter, not a failure.
            If body Is Nothing Then
                Return result
            End If

            ' Any other kind fails, and Nothing is returned with failure set.
            If body.Kind <> ZalreZo.oBIXCore.ObixKind.Obj Then
                failure = "The body is " & ZalreZo.oBIXCore.ObixKinds.ToName(body.Kind) & ", but the filter is an obj."
                Return Nothing
            End If

            If body.IsNull Then
                Return result
            End If

            If Not ObixServerAlarmFilter.IntOf(body, "limit", limited, failure) Then
                Return Nothing
            End If

            ' Zero is accepted; only a negative limit fails.
            If limited.HasValue AndAlso limited.Value < 0 Then
                failure = "The limit may not be less than zero."
                Return Nothing
            End If

            result.Limit = limited

            If Not ObixServerAlarmFilter.AbstimeOf(body, "start", zone, moment, failure) Then
                Return Nothing
            End If

            result.Start = moment

            If Not ObixServerAlarmFilter.AbstimeOf(body, "end", zone, moment, failure) Then
                Return Nothing
            End If

            result.End = moment

            ' The format is read only when the caller asks for it, otherwise Format stays Nothing.
            If readFormat Then
                Dim layout As String = Nothing
                If Not ObixServerAlarmFilter.StrOf(body, "format", layout, failure) Then
                    Return Nothing
                End If
                result.Format = layout
            End If

            Return result
        End Function

        ''' <summary>
        ''' Reads the interval.
        ''' </summary>
        Friend Shared Function IntervalOf(body As ZalreZo.oBIXCore.ObixObject, ByRef interval As TimeSpan,
                                          ByRef failure As String) As Boolean

            interval = TimeSpan.Zero
            failure = Nothing

            Dim element As ZalreZo.oBIXCore.ObixObject = Nothing
            ' When the body is Nothing, not an obj, or null, the child is never looked up, so
            ' element stays Nothing and the read fails as not set.
            If body IsNot Nothing AndAlso body.Kind = ZalreZo.oBIXCore.ObixKind.Obj AndAlso Not body.IsNull _
                AndAlso Not ObixServerAlarmFilter.ChildOf(body, "interval", ZalreZo.oBIXCore.ObixKind.Reltime, element, failure) Then

                Return False
            End If

            If element Is Nothing Then
                failure = "The rollup's interval is not set."
                Return False
            End If

            Dim text As String = If(element.Val, "").Trim()
            Try
                ' XmlConvert reads an xs:duration such as "PT15M", which gives 15 minutes.
                interval = XmlConvert.ToTimeSpan(text)

            Catch overflow As OverflowException
                ' A negative overflow is still not positive, so it fails. A positive overflow is
                ' clamped to TimeSpan.MaxValue and accepted, which skips the zero check below.
                If text.StartsWith("-", StringComparison.Ordinal) Then
                    failure = IntervalNotPositive
                    Return False
                End If
                interval = TimeSpan.MaxValue
                Return True

            Catch problem As FormatException
                failure = "The filter's interval is not a reltime."
                Return False
            End Try

            ' A zero duration such as "PT0S" parses but is rejected, along with negative ones.
            If interval <= TimeSpan.Zero Then
                failure = IntervalNotPositive
                Return False
            End If

            Return True
        End Function

        Private Const IntervalNotPositive As String = "The interval must be more than zero."

    End Class

    ''' <summary>
    ''' One history rollup over a time span: the count, bounds and sum of its numeric values.
    ''' </summary>
    Friend NotInheritable Class ObixServerRollup

        ''' <summary>
        ''' Creates a rollup over the given time span.
        ''' </summary>
        ''' <param name="start">The start of the time span.</param>
        ''' <param name="end">The end of the time span.</param>
        Friend Sub New(start As DateTimeOffset, [end] As DateTimeOffset)
            _Start = start
            _End = [end]
        End Sub

        ''' <summary>
        ''' Gets the start of the rollup's time span.
        ''' </summary>
        Friend ReadOnly Property Start As DateTimeOffset

        ''' <summary>
        ''' Gets the end of the rollup's time span.
        ''' </summary>
        Friend ReadOnly Property [End] As DateTimeOffset

        ''' <summary>
        ''' Gets how many are counted.
        ''' </summary>
        Friend Property Count As Long

        ''' <summary>
        ''' Gets the minimum.
        ''' </summary>
        Friend Property Min As Double

        ''' <summary>
        ''' Gets the maximum.
        ''' </summary>
        Friend Property Max As Double

        ''' <summary>
        ''' Gets the sum.
        ''' </summary>
        Friend Property Sum As Double

        ''' <summary>
        ''' Gets the average, or NaN when nothing is counted.
        ''' </summary>
        Friend ReadOnly Property Avg As Double
            Get

                If Me.Count = 0 Then
                    Return Double.NaN
                End If

                Return Me.Sum / Me.Count
            End Get
        End Property

        ''' <summary>
        ''' Folds in a given value, keeping the bounds and the totals.
        ''' </summary>
        ''' <param name="value">The value to fold in.</param>
        Friend Sub Add(value As Object)

            ' Booleans and strings are not counted even though they could convert to a number.
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse TypeOf value Is Boolean OrElse TypeOf value Is String Then
                Return
            End If

            ' Only the built-in numeric types are counted. Any other type is ignored without
            ' error.
            If Not (TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal OrElse TypeOf value Is Int64 OrElse TypeOf value Is Int32 OrElse TypeOf value Is Int16 OrElse
                    TypeOf value Is SByte OrElse TypeOf value Is UInt64 OrElse TypeOf value Is UInt32 OrElse TypeOf value Is UInt16 OrElse TypeOf value Is Byte) Then

                Return
            End If

            Dim number As Double = Convert.ToDouble(value, System.Globalization.CultureInfo.InvariantCulture)

            ' NaN is skipped so it cannot spoil the bounds or the sum. Infinities are still
            ' counted.
            If Double.IsNaN(number) Then
                Return
            End If

            ' The first value sets Min, Max and Sum, so their default of zero never takes part in
            ' a bound. Example: 2, 5 and 8 give Count 3, Min 2, Max 8, Sum 15 and Avg 5.
            If Me.Count = 0 Then
                Me.Min = number
                Me.Max = number
                Me.Sum = number
            Else
                If number < Me.Min Then Me.Min = number
                If number > Me.Max Then Me.Max = number
                Me.Sum += number
            End If

            Me.Count += 1
        End Sub

    End Class

    ''' <summary>
    ''' One CSV download kept for a later fetch.
    ''' </summary>
    Friend NotInheritable Class ObixServerDownload

        ''' <summary>
        ''' Creates a download to keep.
        ''' </summary>
        ''' <param name="id">The random id.</param>
        ''' <param name="owner">The owner user.</param>
        ''' <param name="version">The version of the request.</param>
        ''' <param name="logName">The name of the log.</param>
        ''' <param name="tagPath">The full path of the tag.</param>
        ''' <param name="csv">The CSV bytes.</param>
        ''' <param name="made">When the download was made.</param>
        Friend Sub New(id As String, owner As String, version As oBIXCore.ObixVersion, logName As String, tagPath As String, csv As Byte(), made As TimeSpan)
            _Id = id
            _Owner = owner
            _Version = version
            _LogName = logName
            _TagPath = tagPath
            _Csv = csv
            _Made = made
        End Sub

        ''' <summary>
        ''' Gets the random id.
        ''' </summary>
        Friend ReadOnly Property Id As String

        ''' <summary>
        ''' Gets the owner user.
        ''' </summary>
        Friend ReadOnly Property Owner As String

        ''' <summary>
        ''' Gets the oBIX version.
        ''' </summary>
        Friend ReadOnly Property Version As oBIXCore.ObixVersion

        ''' <summary>
        ''' Gets the name of the log.
        ''' </summary>
        Friend ReadOnly Property LogName As String

        ''' <summary>
        ''' Gets the full path of the tag.
        ''' </summary>
        Friend ReadOnly Property TagPath As String

        ''' <summary>
        ''' Gets the CSV bytes.
        ''' </summary>
        Friend ReadOnly Property Csv As Byte()

        ''' <summary>
        ''' Gets when the download was made.
        ''' </summary>
        Friend ReadOnly Property Made As TimeSpan

        ''' <summary>
        ''' Gets whether a download has expired at the given time.
        ''' </summary>
        ''' <param name="now">The current time.</param>
        Friend Function ExpiredAt(now As TimeSpan) As Boolean
            ' Made and now must come from the same clock. A download expires at exactly Lifetime,
            ' for example made at 100 s and checked at 400 s.
            Return now - Made >= ObixServerDownloads.Lifetime
        End Function

    End Class

    ''' <summary>
    ''' Holds the CSV downloads: an expired one is never returned, and the oldest is dropped to hold
    '''   the cap.
    ''' </summary>
    Friend NotInheritable Class ObixServerDownloads

        Private ReadOnly m_Lock As New Object()

        Private ReadOnly m_Held As New List(Of ObixServerDownload)()

        ''' <summary>
        ''' The lifetime of a download.
        ''' </summary>
        Friend Shared ReadOnly Lifetime As TimeSpan = TimeSpan.FromMinutes(5)

        Friend Const MaxHeld As Integer = 32

        Private Const IdBytes As Integer = 16

        ''' <summary>
        ''' Gets how many downloads are held.
        ''' </summary>
        Friend ReadOnly Property Count As Integer
            Get
                SyncLock m_Lock
                    Return m_Held.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Makes a download and keeps it.
        ''' </summary>
        Friend Function Make(user As ObixServerUser, version As oBIXCore.ObixVersion, logName As String, tagPath As String, csv As Byte(), now As TimeSpan) As ObixServerDownload

            ArgumentNullException.ThrowIfNull(user, NameOf(user))
            ArgumentNullException.ThrowIfNull(csv, NameOf(csv))

            SyncLock m_Lock

                ' Expired downloads are dropped first, so the cap below counts only live ones.
                Drop(now)

                ' Downloads are appended in order, so index 0 is the oldest. Stopping below
                ' MaxHeld leaves room for the new one, so at most 32 are held after the add.
                While m_Held.Count >= MaxHeld
                    m_Held.RemoveAt(0)
                End While

                Dim id As String

                Do

                    ' 16 random bytes give a 32-character lowercase hex id. The loop draws again
                    ' only if the id matches one already held.
                    id = Convert.ToHexString([System].Security.Cryptography.RandomNumberGenerator.GetBytes(IdBytes)).ToLowerInvariant()

                Loop While m_Held.Exists(Function(held) held.Id = id)

                Dim download As New ObixServerDownload(id, user.Name, version, logName, tagPath, csv, now)

                m_Held.Add(download)

                Return download
            End SyncLock

        End Function

        Friend Function Find(id As String, user As ObixServerUser, version As oBIXCore.ObixVersion, logName As String, tagPath As String, now As TimeSpan) As ObixServerDownload

            ArgumentNullException.ThrowIfNull(user, NameOf(user))

            ' An empty or missing id never matches any download.
            If String.IsNullOrEmpty(id) Then
                Return Nothing
            End If

            SyncLock m_Lock
                ' Drop runs under the lock, so an expired download cannot be returned.
                Drop(now)
                ' Every field must match with ordinal comparison, so an id used by another user,
                ' another version, or another log or tag yields Nothing.
                Return m_Held.Find(Function(d) String.Equals(d.Id, id, StringComparison.Ordinal) AndAlso d.Version = version _
                    AndAlso String.Equals(d.Owner, user.Name, StringComparison.Ordinal) _
                    AndAlso String.Equals(d.LogName, logName, StringComparison.Ordinal) _
                    AndAlso String.Equals(d.TagPath, tagPath, StringComparison.Ordinal))
            End SyncLock

        End Function

        Private Sub Drop(now As TimeSpan)
            m_Held.RemoveAll(Function(d) d.ExpiredAt(now))
        End Sub

    End Class

    ''' <summary>
    ''' The snapshot of one configured listener: its port and whether it serves HTTPS.
    ''' </summary>
    Friend NotInheritable Class ObixServerListener

        ''' <summary>
        ''' Gets the port.
        ''' </summary>
        Friend ReadOnly Property Port As Integer

        ''' <summary>
        ''' Gets whether the port serves HTTPS.
        ''' </summary>
        Friend ReadOnly Property Https As Boolean

        ''' <summary>
        ''' Creates a listener's snapshot.
        ''' </summary>
        ''' <param name="port">The port.</param>
        ''' <param name="https">Whether the port serves HTTPS.</param>
        Friend Sub New(port As Integer, https As Boolean)
            Me.Port = port
            Me.Https = https
        End Sub

        ''' <summary>
        ''' Gets the display name (HTTPS/HTTP + " port " + Port).
        ''' </summary>
        Friend ReadOnly Property Name As String
            Get
                ' Example: Https set and Port 443 give "HTTPS port 443".
                Return If(Me.Https, "HTTPS", "HTTP") + " port " + Me.Port.ToString()
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The certificate chosen for HTTPS, or the reason none could be.
    ''' </summary>
    Friend NotInheritable Class ObixServerCertChoice

        ''' <summary>
        ''' Creates the choice.
        ''' </summary>
        ''' <param name="certificate">Null when none can bind.</param>
        ''' <param name="fromFile">Whether the certificate is one read from the configured path, else the cached one.</param>
        ''' <param name="problem">Why certificate is null, or empty when a certificate is held.</param>
        Friend Sub New(certificate As System.Security.Cryptography.X509Certificates.X509Certificate2, fromFile As Boolean, problem As String)
            _Certificate = certificate
            _FromFile = fromFile
            ' A null problem is stored as "", so Problem is never Nothing.
            _Problem = If(problem, "")
        End Sub

        ''' <summary>
        ''' Gets the certificate HTTPS binds, or Nothing when there is none.
        ''' </summary>
        Friend ReadOnly Property Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2

        ''' <summary>
        ''' Gets whether certificate is read from the configured path, or the cached one.
        ''' </summary>
        Friend ReadOnly Property FromFile As Boolean

        ''' <summary>
        ''' Gets the human-readable reason certificate is Nothing, or "" when it is set.
        ''' </summary>
        Friend ReadOnly Property Problem As String

    End Class

End Namespace
