' Json.NET shapes for trend exchange. TrendList names a list of Trend tags along with time bounds,
' count, sample rate and flags. TrendData carries the matching id, times and settings, with values
' as lists of strings in data and lists of Double in datatimes. Value-type members are always
' written, while Nothing strings and lists are dropped.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class TrendList
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public id As String
        ''' <summary>
        ''' tags is the one required TrendList property: JSON without a tags property fails to
        ''' deserialize, though an empty array is accepted.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public tags As List(Of Trend)

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public firsttime As Double

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public lasttime As Double

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public count As Integer

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public history As Boolean = False

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public samplerate As Double

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public timeframe As Integer

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public includetimes As Boolean = False

    End Class

    ''' <summary>
    ''' Each Trend must carry tag; historytag and historyprocess are optional and omitted when
    ''' Nothing.
    ''' </summary>
    Public Class Trend
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)> Public tag As String

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public historytag As String

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public historyprocess As String

        ''' <summary>
        ''' Json.NET builds each Trend through this parameterless constructor and then sets the
        ''' fields from the JSON.
        ''' </summary>
        Public Sub New()
        End Sub

    End Class

    Public Class TrendData
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public id As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public firsttime As Double
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public lasttime As Double
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public count As Integer
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public history As Boolean = False
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public samplerate As Integer
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public timeframe As Integer
        ''' <summary>
        ''' Both members are lists of lists with no fixed inner length, read from JSON arrays of
        ''' arrays; for example, [["1.5","2"],["3","4"]] gives data two inner lists of two strings
        ''' each.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public data As List(Of List(Of String))
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public datatimes As List(Of List(Of Double))
    End Class
End Namespace
