' Holds a primary and backup pair as required JSON fields, and can flatten them into parallel name
' and value arrays for callers that look values up by name.
Option Strict On
Option Explicit On

Imports Newtonsoft.Json

Namespace CalraRen.Messages
   Public Class FailOverNode
            ''' <summary>
            ''' Required.Always makes deserialization fail when the "Primary" key is absent or null.
            ''' </summary>
            <JsonProperty(PropertyName:="Primary", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)>
            Public Primary As String

            <JsonProperty(PropertyName:="Backup", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)>
            Public Backup As String

            Friend Function GetNamesAndValues() As Object()
                Dim names As New List(Of String)
                Dim values As New List(Of Object)

                names.Add("Primary")
                values.Add(Primary)
                names.Add("Backup")
                values.Add(Backup)

                ' Both entries are added unconditionally, so a Nothing field still appears as a
                ' Nothing value at its index.
                Return {names.ToArray, values.ToArray}
            End Function
    End Class
End Namespace
