Namespace oBIXServer

''' <summary>
''' One reading of a point: the value the engine gave it, whether that value is good, and
''' the time the value was taken. It is immutable. A bad reading carries no value and no
''' time, and takes the shared Bad value rather than allocating one; Timestamp is Nothing
''' when the tag has no source timestamp.
''' </summary>
Friend NotInheritable Class ObixServerReading
    Private _Value As Object
    Private _Good As Boolean
    Private _Timestamp As DateTimeOffset?
    Private Shared _Bad As New ObixServerReading(Nothing, False)
    ''' <summary>
    ''' Source times before this instant are read as untimed.
    ''' </summary>
    Private Shared ReadOnly s_Epoch As New DateTime(1970, 1, 2, 0, 0, 0, DateTimeKind.Unspecified)

    ''' <param name="value">The value the engine gave the point.</param>
    ''' <param name="good">True when the value is good, false when the engine gave it a bad code or no value.</param>
    ''' <param name="timestamp">
    ''' The time the value was taken, or Nothing when the tag has no source timestamp.
    ''' </param>
    Friend Sub New(value As Object, good As Boolean, Optional timestamp As DateTimeOffset? = Nothing)
        _Value = value
        _Good = good
        _Timestamp = timestamp
    End Sub

    ''' <summary>
    ''' The value the engine gave the point; Nothing when the reading is bad.
    ''' </summary>
    Friend ReadOnly Property Value As Object
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>True when the value is good, false when the engine gave it a bad code or no value.</summary>
    Friend ReadOnly Property Good As Boolean
        Get
            Return _Good
        End Get
    End Property

    ''' <summary>
    ''' The time the value was taken, or Nothing when the tag has no source timestamp; a
    ''' bad reading carries none.
    ''' </summary>
    Friend ReadOnly Property Timestamp As DateTimeOffset?
        Get
            Return _Timestamp
        End Get
    End Property

    ''' <summary>
    ''' The bad reading, which is not allocated for each bad return; it carries no value
    ''' and no time.
    ''' </summary>
    Friend Shared ReadOnly Property Bad As ObixServerReading
        Get
            Return _Bad
        End Get
    End Property

    ''' <summary>
    ''' The readings one engine result carries. A result holds the values in part 1, the
    ''' quality codes in part 2, and, when present, the source times in part 3; they line
    ''' up by index with the full names the request sent. A slot without a value or code
    ''' is a bad reading, and a slot without a time is an untimed reading.
    ''' </summary>
    ''' <param name="result">The engine's result.</param>
    ''' <param name="count">The number of readings to take.</param>
    ''' <param name="utc">
    ''' True when the times are reported in UTC, false when in the host clock's local time.
    ''' </param>
    ''' <param name="zone">
    ''' The host clock's time zone, or Nothing to use the host's local time zone.
    ''' </param>
    ''' <returns>The readings, of length count; every slot that took no reading is bad.</returns>
    Friend Shared Function FromEngine(result As Object(), count As Integer, utc As Boolean, zone As TimeZoneInfo) As IReadOnlyList(Of ObixServerReading)
        If result Is Nothing Then
            ' A missing result throws, unlike a malformed one, which yields all-bad readings.
            Throw New ObixServerEngineException("The engine gave no answer.")
        End If
        ' Parts 1 to 3 are read by position. A part of the wrong type reads as Nothing, just as a
        ' missing part does.
        Dim values As Object() = If(result.Length > 1, TryCast(result(1), Object()), Nothing)
        Dim codes As Integer() = If(result.Length > 2, TryCast(result(2), Integer()), Nothing)
        Dim times As DateTime() = If(result.Length > 3, TryCast(result(3), DateTime()), Nothing)
        ' A count of 0 gives an empty array.
        Dim readings(count - 1) As ObixServerReading
        For i As Integer = 0 To count - 1
            ' Without values or codes every slot is bad. A short times part only drops the time.
            If values Is Nothing OrElse codes Is Nothing OrElse i >= values.Length OrElse i >= codes.Length Then
                readings(i) = Bad
            Else
                Dim taken As DateTimeOffset? = Nothing
                If times IsNot Nothing AndAlso i < times.Length Then
                    taken = InstantOf(times(i), utc, zone)
                End If
                ' Code 0 is good and any other code is not. The value and time are kept even then,
                ' unlike the shared Bad reading.
                readings(i) = New ObixServerReading(values(i), codes(i) = 0, taken)
            End If
        Next
        Return readings
    End Function

    ''' <summary>
    ''' One source time as the time its value was taken, with the offset of UTC or of the
    ''' given time zone; a time before the untimed mark is no time.
    ''' </summary>
    ''' <param name="time">The engine's date and time.</param>
    ''' <param name="utc">
    ''' True when the time is reported in UTC, false when in the host clock's local time.
    ''' </param>
    ''' <param name="zone">
    ''' The host clock's time zone, or Nothing to use the host's local time zone.
    ''' </param>
    ''' <returns>The time the value was taken, or Nothing when the reading carries none.</returns>
    Friend Shared Function InstantOf(time As Date, utc As Boolean, zone As TimeZoneInfo) As DateTimeOffset?
        ' This compares ticks only and ignores Kind.
        If time < s_Epoch Then
            Return Nothing
        End If

        ' The DateTimeOffset constructor throws when a Utc or Local kind disagrees with the offset
        ' given, so Kind is cleared first.
        Dim value As DateTime = DateTime.SpecifyKind(time, DateTimeKind.Unspecified)
        If utc Then
            Return New DateTimeOffset(value, TimeSpan.Zero)
        Else
            ' A Nothing zone falls back to the host's local zone.
            Dim timeZone As TimeZoneInfo = If(zone, TimeZoneInfo.Local)
            ' The offset is the one in force at that date, so daylight time applies; the same
            ' clock time in winter and summer can get different offsets.
            Return New DateTimeOffset(value, timeZone.GetUtcOffset(value))
        End If
    End Function
End Class

End Namespace
