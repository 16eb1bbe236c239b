Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class Config_GetVersion
        ''' <summary>
        ''' Only Success is required. IsNetCore, LinuxOS, WinOS and FENREVELVersion are value types,
        ''' so they are always written, as False or 0 when unset. A reader therefore cannot tell an
        ''' unset flag from a real False.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always, propertyname:="Success")> Public Success As Boolean
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="ErrorMessage")> Public ErrorMessage As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="AssemblyVersion")> Public AssemblyVersion As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="IsNetCore")> Public IsNetCore As Boolean
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="LinuxOS")> Public LinuxOS As Boolean
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="FENREVELVersion")> Public FENREVELVersion As Integer
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="ProcessorType")> Public ProcessorType As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="ProductVersion")> Public ProductVersion As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="WinOS")> Public WinOS As Boolean
    End Class
End Namespace
