' Json.NET shapes that each pair one label with an In_Error value: SystemErrorType under
' System_Type, SystemErrorGroup under Group, SystemErrorCategory under Category and SystemError
' under System_Error. The JSON names come from PropertyName, so renaming a field leaves the wire
' format unchanged. InError is typed Object, so it accepts whatever JSON value arrives, and every
' member is optional and omitted when Nothing.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class SystemErrorType
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="System_Type")> Public SystemType As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="In_Error")> Public InError As Object
    End Class

    Public Class SystemErrorGroup
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="Group")> Public [Group] As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="In_Error")> Public InError As Object
    End Class

    Public Class SystemErrorCategory
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="Category")> Public Category As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="In_Error")> Public InError As Object
    End Class

    Public Class SystemError
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="System_Error")> Public System_Error As String

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="In_Error")> Public InError As Object

    End Class
End Namespace
