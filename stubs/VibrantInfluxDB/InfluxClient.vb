' Stands in for the client of Vibrant.InfluxDB.Client that the engine's InfluxDB 1.x data logger
' (ClassInfluxDBDatabaseConnection_45) calls: InfluxQL statements through the server's /query endpoint (JSON
' results into rows), points through /write in line protocol, which InfluxDB.Client's PointData encodes.
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports InfluxDB.Client.Api.Domain
Imports InfluxDB.Client.Writes
Imports Vibrant.InfluxDB.Client.Rows

Namespace Vibrant.InfluxDB.Client

    Public Class InfluxSeries(Of TInfluxRow)
        Public Property Name As String
        Public ReadOnly Property Rows As New List(Of TInfluxRow)
    End Class

    Public Class InfluxResult(Of TInfluxRow)
        Public Property StatementId As Integer
        Public Property ErrorMessage As String
        Public ReadOnly Property Succeeded As Boolean
            Get
                Return ErrorMessage Is Nothing
            End Get
        End Property
        Public ReadOnly Property Series As New List(Of InfluxSeries(Of TInfluxRow))
    End Class

    Public Class InfluxResultSet(Of TInfluxRow)
        Public ReadOnly Property Results As New List(Of InfluxResult(Of TInfluxRow))
    End Class

    Public Class InfluxClient
        Implements IDisposable

        Private ReadOnly m_Http As HttpClient

        Public Sub New(endpoint As Uri, username As String, password As String)
            m_Http = New HttpClient With {.BaseAddress = endpoint}
            If Not String.IsNullOrEmpty(username) Then
                m_Http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic",
                    Convert.ToBase64String(Encoding.UTF8.GetBytes(username & ":" & password)))
            End If
        End Sub

        ''' <summary>
        ''' Runs the statement(s); a statement the server refuses throws with the server's message.
        ''' The column "time" becomes the row's timestamp, every other non-null column a field, and
        ''' the tags a series is grouped by become the row's tags.
        ''' </summary>
        Public Async Function ReadAsync(Of TInfluxRow As {IInfluxRow, New})(db As String, query As String) As Task(Of InfluxResultSet(Of TInfluxRow))
            Dim resultSet = Await QueryAsync(Of TInfluxRow)(db, query).ConfigureAwait(False)
            Dim failed = resultSet.Results.FirstOrDefault(Function(r) Not r.Succeeded)
            If failed IsNot Nothing Then Throw New InvalidOperationException("InfluxDB: " & failed.ErrorMessage)
            Return resultSet
        End Function

        ''' <summary>Writes the rows as points of the measurement (POST /write, nanosecond timestamps).</summary>
        Public Async Function WriteAsync(Of TInfluxRow As IInfluxRow)(db As String, measurementName As String, rows As IEnumerable(Of TInfluxRow)) As Task
            Dim lines As New StringBuilder
            For Each row In rows
                Dim point = PointData.Measurement(measurementName)
                ' Only a DynamicInfluxRow adds tags to the point here, so rows of any other type
                ' are written with fields and timestamp alone. Vibrant.InfluxDB.Client also writes
                ' tags from typed rows whose properties carry its InfluxTag attribute, and this
                ' stub ignores that.
                Dim tags = TryCast(row, DynamicInfluxRow)?.Tags
                If tags IsNot Nothing Then
                    For Each tag In tags
                        point = point.Tag(tag.Key, tag.Value)
                    Next
                End If
                For Each field In row.GetAllFields()
                    point = point.Field(field.Key, field.Value)
                Next
                If row.Timestamp.HasValue Then point = point.Timestamp(row.Timestamp.Value, WritePrecision.Ns)
                lines.Append(point.ToLineProtocol()).Append(ChrW(10))
            Next
            Using content As New StringContent(lines.ToString(), Encoding.UTF8, "text/plain"),
                  response = Await m_Http.PostAsync("write?precision=ns&db=" & Uri.EscapeDataString(db), content).ConfigureAwait(False)
                If Not response.IsSuccessStatusCode Then
                    Throw New HttpRequestException("InfluxDB write: " & CInt(response.StatusCode) & " " & Await response.Content.ReadAsStringAsync().ConfigureAwait(False))
                End If
            End Using
        End Function

        ''' <summary>Deletes the measurement's points older than the time; a refused statement comes back unsucceeded.</summary>
        Public Async Function DeleteOlderThanAsync(db As String, measurementName As String, olderThan As DateTime) As Task(Of InfluxResult(Of DynamicInfluxRow))
            Dim statement = "DELETE FROM """ & measurementName.Replace("\", "\\").Replace("""", "\""") & """ WHERE time < '" &
                            olderThan.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'", CultureInfo.InvariantCulture) & "'"
            Return (Await QueryAsync(Of DynamicInfluxRow)(db, statement).ConfigureAwait(False)).Results.FirstOrDefault()
        End Function

        Private Async Function QueryAsync(Of TInfluxRow As {IInfluxRow, New})(db As String, query As String) As Task(Of InfluxResultSet(Of TInfluxRow))
            Dim form As New Dictionary(Of String, String) From {{"q", query}}
            If Not String.IsNullOrEmpty(db) Then form("db") = db
            Using content As New FormUrlEncodedContent(form),
                  response = Await m_Http.PostAsync("query", content).ConfigureAwait(False)
                Dim body = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                If Not response.IsSuccessStatusCode AndAlso Not body.TrimStart().StartsWith("{") Then
                    Throw New HttpRequestException("InfluxDB query: " & CInt(response.StatusCode) & " " & body)
                End If
                Using doc = JsonDocument.Parse(body)
                    Dim root = doc.RootElement
                    Dim topError As JsonElement
                    If root.TryGetProperty("error", topError) Then Throw New HttpRequestException("InfluxDB query: " & topError.GetString())
                    Dim resultSet As New InfluxResultSet(Of TInfluxRow)
                    Dim results As JsonElement
                    If root.TryGetProperty("results", results) Then
                        For Each r In results.EnumerateArray()
                            resultSet.Results.Add(ReadResult(Of TInfluxRow)(r))
                        Next
                    End If
                    Return resultSet
                End Using
            End Using
        End Function

        Private Shared Function ReadResult(Of TInfluxRow As {IInfluxRow, New})(r As JsonElement) As InfluxResult(Of TInfluxRow)
            Dim result As New InfluxResult(Of TInfluxRow)
            Dim p As JsonElement
            If r.TryGetProperty("statement_id", p) Then result.StatementId = p.GetInt32()
            If r.TryGetProperty("error", p) Then result.ErrorMessage = p.GetString()
            If r.TryGetProperty("series", p) Then
                For Each s In p.EnumerateArray()
                    Dim series As New InfluxSeries(Of TInfluxRow)
                    Dim name As JsonElement
                    If s.TryGetProperty("name", name) Then series.Name = name.GetString()
                    Dim columns = s.GetProperty("columns").EnumerateArray().Select(Function(c) c.GetString()).ToList()
                    Dim tags As JsonElement, values As JsonElement
                    Dim hasTags = s.TryGetProperty("tags", tags)
                    If s.TryGetProperty("values", values) Then
                        For Each v In values.EnumerateArray()
                            Dim row As New TInfluxRow
                            If hasTags Then
                                For Each t In tags.EnumerateObject()
                                    row.SetTag(t.Name, t.Value.GetString())
                                Next
                            End If
                            Dim i = 0
                            For Each cell In v.EnumerateArray()
                                If columns(i) = "time" AndAlso cell.ValueKind = JsonValueKind.String Then
                                    row.Timestamp = DateTime.Parse(cell.GetString(), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
                                ElseIf cell.ValueKind <> JsonValueKind.Null Then
                                    row.SetField(columns(i), CellValue(cell))
                                End If
                                i += 1
                            Next
                            series.Rows.Add(row)
                        Next
                    End If
                    result.Series.Add(series)
                Next
            End If
            Return result
        End Function

        ''' <summary>Whole numbers as Long, other numbers as Double, text as String, true/false as Boolean.</summary>
        Private Shared Function CellValue(cell As JsonElement) As Object
            Select Case cell.ValueKind
                Case JsonValueKind.Number
                    Dim whole As Long
                    If cell.TryGetInt64(whole) Then Return whole
                    Return cell.GetDouble()
                Case JsonValueKind.True, JsonValueKind.False
                    Return cell.GetBoolean()
                Case JsonValueKind.String
                    Return cell.GetString()
                Case Else
                    Return cell.GetRawText()
            End Select
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Http.Dispose()
        End Sub
    End Class

End Namespace
