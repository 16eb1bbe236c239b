' Holds a required tag string and an optional id for Json.NET serialization, and turns them into
' parallel name and value arrays that leave Id out when it is Nothing.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class TagAndId
        <JsonProperty(PropertyName:="Tag", Required:=Required.Always, NullValueHandling:=NullValueHandling.Ignore)>
        Public Tag As String
        <JsonProperty(PropertyName:="Id", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public Id As Object

        Friend Function GetNamesAndValues() As Object()
            Dim names As New List(Of String)()
            Dim values As New List(Of Object)()
            names.Add("Tag")
            values.Add(Me.Tag)
            If Me.Id IsNot Nothing Then
                names.Add("Id")
                values.Add(Me.Id)
            End If
            ' Element 0 is a String() of names and element 1 an Object() of values at matching
            ' indexes, so Id Nothing gives {"Tag"} and {Me.Tag}.
            Return New Object() {names.ToArray(), values.ToArray()}
        End Function
    End Class
End Namespace
