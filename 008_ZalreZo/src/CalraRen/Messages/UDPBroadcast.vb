' Maps UDP broadcast settings to and from JSON keys, then flattens the fields that are set into
' parallel name and value arrays for the caller. Every key is optional and nulls are ignored, so
' unset fields stay Nothing and are skipped. Only the client list is reshaped: its address and
' port objects are split into two separate arrays.
Imports Newtonsoft.Json
Namespace CalraRen.Messages
  ''' <summary> UDP Broadcast message settings. </summary>
  Public Class UDPBroadcast
    ''' <summary> Enable UDP Broadcast </summary>
    <JsonProperty(PropertyName:="Enable_UDP_Broadcast", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public EnableUDPBroadcast As Object
    ''' <summary> Bind To Network Adapter </summary>
    <JsonProperty(PropertyName:="Bind_To_Network_Adapter", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public BindToNetworkAdapter As Object
    ''' <summary> Select a Network Adapter </summary>
    <JsonProperty(PropertyName:="Network_Adapter_IP_Address", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public NetworkAdapterIPAddress As Object
    ''' <summary> UDP Broadcast Rate </summary>
    <JsonProperty(PropertyName:="Broadcast_Rate", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public UDPBroadcastRate As Object
    ''' <summary> Client IPs and Ports </summary>
    <JsonProperty(PropertyName:="Client_IPs_And_Ports", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public ClientIPsAndPorts As List(Of IPAddressAndPort)
    ''' <summary> Send All Tags </summary>
    <JsonProperty(PropertyName:="Send_All_Tags", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public UDPSendAllTags As Object
    ''' <summary> Tags To Send </summary>
    <JsonProperty(PropertyName:="Tags_To_Send", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public UDPTagsToSend() As String


    ''' <summary>
    ''' Returns a two-element array: element 0 is a String array of names and element 1 an Object
    ''' array of values at the same indexes. Entry order differs from declaration order, because the
    ''' rate follows straight after enable.
    ''' </summary>
    Friend Function GetNamesAndValues() As Object()
      Dim names As New List(Of String)
      Dim values As New List(Of Object)

      If EnableUDPBroadcast IsNot Nothing Then
        names.Add("EnableUDPBroadcast")
        values.Add(EnableUDPBroadcast)
      End If

      If UDPBroadcastRate IsNot Nothing Then
        names.Add("UDPBroadcastRate")
        values.Add(UDPBroadcastRate)
      End If

      If BindToNetworkAdapter IsNot Nothing Then
        names.Add("BindToNetworkAdapter")
        values.Add(BindToNetworkAdapter)
      End If

      If NetworkAdapterIPAddress IsNot Nothing Then
        names.Add("NetworkAdapterIPAddress")
        values.Add(NetworkAdapterIPAddress)
      End If
      If ClientIPsAndPorts IsNot Nothing Then
        names.Add("ClientIPsAndPorts")
        ' VB array bounds are upper indexes, so Count - 1 gives Count slots. An empty list gives
        ' upper bound -1, which yields two empty arrays and skips the loop.
        Dim ips(ClientIPsAndPorts.Count - 1) As String
        Dim ports(ClientIPsAndPorts.Count - 1) As Integer
        For i = 0 To ClientIPsAndPorts.Count - 1
          With ClientIPsAndPorts(i)
            ips(i) = .IP_Address
            ' CInt converts the loosely typed port: a JSON integer 5000, read as Long, becomes
            ' 5000. A Nothing port gives 0, and a non-numeric string throws.
            ports(i) = CInt(.Port_Number)
          End With
        Next
        values.Add({ips, ports})
      End If
      If UDPSendAllTags IsNot Nothing Then
        names.Add("UDPSendAllTags")
        values.Add(UDPSendAllTags)
      End If
      If UDPTagsToSend IsNot Nothing Then
        names.Add("UDPTagsToSend")
        values.Add(UDPTagsToSend)
      End If


      Return {names.ToArray, values.ToArray}
    End Function

  End Class
End Namespace
