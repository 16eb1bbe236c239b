' Defines a JSON message with three optional string lists, and Json.NET leaves out any list that
' is Nothing when writing.
Imports Newtonsoft.Json

Namespace CalraRen
    Namespace Messages
        Public Class GetTags
            ''' <summary>
            ''' Required.Default accepts a missing or null value on read, and
            ''' NullValueHandling.Ignore skips null lists on write; the same settings apply to each
            ''' field.
            ''' </summary>
            <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
            Public tags As List(Of String)
            <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
            Public groups As List(Of String)
            <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
            Public parameters As List(Of String)
        End Class
    End Namespace
End Namespace
