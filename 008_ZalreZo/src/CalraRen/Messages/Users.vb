' Maps a user record with a password, a security group and four generic fields to JSON keys, and
' flattens whichever fields are set into parallel name and value arrays. Only UserName is typed as
' String; the rest are Object, so any JSON value type can land in them.
Option Strict On
Option Explicit On

Imports Newtonsoft.Json

Namespace CalraRen.Messages
   Public Class Users
            <JsonProperty(PropertyName:="UserName", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public UserName As String
            ''' <summary>
            ''' Because it is typed as Object, Password holds whatever the serializer builds from
            ''' the JSON value and is not forced to a string.
            ''' </summary>
            <JsonProperty(PropertyName:="Password", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public Password As Object
            <JsonProperty(PropertyName:="Security_Group", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public SecurityGroup As Object
            <JsonProperty(PropertyName:="Field_1", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public Field1 As Object
            <JsonProperty(PropertyName:="Field_2", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public Field2 As Object
            <JsonProperty(PropertyName:="Field_3", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public Field3 As Object
            <JsonProperty(PropertyName:="Field_4", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public Field4 As Object

            ''' <summary>
            ''' Returns a two-element array: element 0 is a String array of member names and element
            ''' 1 is an Object array of values, aligned by index. Fields that are Nothing are
            ''' skipped, so with UserName "a", Field2 5 and the rest Nothing, the result is
            ''' {{"UserName","Field2"},{"a",5}}.
            ''' </summary>
            Friend Function GetNamesAndValues() As Object()
                Dim names As New List(Of String)
                Dim values As New List(Of Object)

                If UserName IsNot Nothing Then
                    names.Add("UserName")
                    values.Add(UserName)
                End If

                If Password IsNot Nothing Then
                    names.Add("Password")
                    values.Add(Password)
                End If

                If SecurityGroup IsNot Nothing Then
                    ' The name recorded here is the member name, not the JSON key
                    ' "Security_Group"; the Field entries below follow the same pattern.
                    names.Add("SecurityGroup")
                    values.Add(SecurityGroup)
                End If

                If Field1 IsNot Nothing Then
                    names.Add("Field1")
                    values.Add(Field1)
                End If

                If Field2 IsNot Nothing Then
                    names.Add("Field2")
                    values.Add(Field2)
                End If

                If Field3 IsNot Nothing Then
                    names.Add("Field3")
                    values.Add(Field3)
                End If

                If Field4 IsNot Nothing Then
                    names.Add("Field4")
                    values.Add(Field4)
                End If

                Return {names.ToArray, values.ToArray}
            End Function
        End Class
End Namespace
