' Holds one IP address and port pair, both required JSON keys, and returns them as parallel name
' and value arrays.
Imports Newtonsoft.Json
Namespace CalraRen.Messages
  Public Class IPAddressAndPort
    <JsonProperty(PropertyName:="IP_Address", Required:=Required.Always, NullValueHandling:=NullValueHandling.Ignore)>
    Public IP_Address As String

    <JsonProperty(PropertyName:="Port_Number", Required:=Required.Always, NullValueHandling:=NullValueHandling.Ignore)>
    Public Port_Number As Object
    ''' <summary>
    ''' Both entries are added unconditionally, so both arrays always have length two.
    ''' </summary>
    Friend Function GetNamesAndValues() As Object()
      Dim names As New List(Of String)
      Dim values As New List(Of Object)

      names.Add("IP_Address")
      values.Add(IP_Address)
      names.Add("Port_Number")
      values.Add(Port_Number)

      Return {names.ToArray, values.ToArray}
    End Function


  End Class

End Namespace
