' Json.NET message for a database read. It holds the provider, server, db, tableview and login
' strings, the fieldnames and datatypes lists, date settings tied to dtfieldname, an optional
' query text and a networknode. No member is required, so any subset of properties deserializes.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class DatabaseQuery
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public provider As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public server As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public db As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public tableview As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public dbuser As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public dbpass As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public fieldnames As List(Of String)
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public datatypes As List(Of String)
        ''' <summary>
        ''' usedates, startdate, enddate and dtoffset are value types, so they are always written,
        ''' as False or 0 when unset. The string and list members are left out when Nothing.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public usedates As Boolean
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public dtfieldname As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public startdate As Double
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public enddate As Double
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public query As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public networknode As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public dtoffset As Integer
    End Class
End Namespace
