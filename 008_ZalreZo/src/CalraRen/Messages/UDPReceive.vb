' Maps UDP receive settings to and from optional JSON keys and lists the fields that are set as
' parallel name and value arrays. Unlike the broadcast client list, the ports are already typed as
' Integer and pass through as one array value.
Imports Newtonsoft.Json
Namespace CalraRen.Messages
  ''' <summary> UDP Receive message settings. </summary>
  Public Class UDPReceive
    ''' <summary> Enable UDP receive. </summary>
    <JsonProperty(PropertyName:="Enable_UDP_Receive", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public EnableUDPReceive As Object

    ''' <summary> UDP Receive Watchdog Rate </summary>
    <JsonProperty(PropertyName:="Watchdog_Rate", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public WatchdogRate As Object
    ''' <summary> UDP Receive Port Numbers </summary>
    <JsonProperty(PropertyName:="Port_Numbers", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public PortNumbers() As Integer

    Friend Function GetNamesAndValues() As Object()
      Dim names As New List(Of String)
      Dim values As New List(Of Object)

      If EnableUDPReceive IsNot Nothing Then
        names.Add("EnableUDPReceive")
        values.Add(EnableUDPReceive)
      End If

      If WatchdogRate IsNot Nothing Then
        names.Add("WatchdogRate")
        values.Add(WatchdogRate)
      End If

      ' Only Nothing is skipped, so an empty JSON array still adds an entry. The caller gets a
      ' reference to this same Integer array.
      If PortNumbers IsNot Nothing Then
        names.Add("PortNumbers")
        values.Add(PortNumbers)
      End If
      Return {names.ToArray, values.ToArray}
    End Function

  End Class
End Namespace
