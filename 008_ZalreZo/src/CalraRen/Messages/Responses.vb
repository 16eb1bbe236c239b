' Defines the JSON message shapes that Newtonsoft.Json maps to and from: a Response envelope with
' status, data and messages, plus payloads for credentials, configs, tag groups and tags.
' Attributes control the wire format. Members marked Ignore are left out when null, Include
' members are written as explicit nulls, and Required.Always members make deserialization throw
' when absent or null.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
''' <summary>
''' data is typed Object, so any payload, such as CRUDData, AuthData or a TagList, is serialized
''' from its runtime type; on deserialization it comes back as a generic JSON token, not a typed
''' class.
''' </summary>
Public Class Response
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public status As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public data As Object

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public messages As List(Of String)
End Class

Public Class CRUDData
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public id As String
End Class

Public Class AuthData
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public clientid As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public token As String
End Class

''' <summary>
''' Both fields are Required.Always, so a body missing username or password, or sending null for
''' either, throws during deserialization.
''' </summary>
Public Class Credential
	<JsonProperty(Required:=Required.Always, NullValueHandling:=NullValueHandling.Ignore)>
	Public username As String

	<JsonProperty(Required:=Required.Always, NullValueHandling:=NullValueHandling.Ignore)>
	Public password As String
End Class

Public Class Config
	''' <summary>
	''' PropertyName maps the lowercase JSON keys "filename" and "type" onto these differently named
	''' fields.
	''' </summary>
	<JsonProperty(PropertyName:="filename", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)>
	Public Filename As String
	
	<JsonProperty(PropertyName:="type", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)>
	Public ConfigType As String
End Class

''' <summary>
''' Apart from ref, these members use Include, so a TagGroup with unset fields still writes every
''' key with a null value.
''' </summary>
Public Class TagGroup

	''' <summary>
	''' name property only
	''' </summary>
	<JsonProperty(NullValueHandling:=NullValueHandling.Include)>
	Public name As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public ref As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Include)>
	Public isa95Level As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Include)>
	Public isa95WorkCenterType As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Include)>
	Public isa95WorkUnitType As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Include)>
	Public exportNameOverride As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Include)>
	Public siteId As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Include)>
	Public workUnitId As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Include)>
	Public equipmentModuleId As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Include)>
	Public controlModuleId As String

End Class

Public Class TagList
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public id As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public tags As List(Of Tag)

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
	Public values As List(Of TagValue)
End Class

Public Class TagValue
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)>
	Public path As String

	''' <summary>
	''' value is Object and Required.Always, so it accepts any JSON type but rejects a missing key
	''' or a null.
	''' </summary>
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)>
	Public value As Object

	''' <summary>
	''' Nullable so that an absent timestamp stays Nothing and is left out when written.
	''' </summary>
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
	Public timestamp As Double?
End Class

Public Class Tag
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)>
	Public path As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
	Public networknode As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
	Public value As Object

	''' <summary>
	''' Boolean is not nullable, so Ignore has no effect here: an unset quality is written as false.
	''' </summary>
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
	Public quality As Boolean

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
	Public type As String

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
	Public timestamp As Double?

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
	Public parameters As TagParameters
End Class

''' <summary>
''' Each alarm limit is its own optional TagParameter, and those left Nothing are dropped from the
''' output.
''' </summary>
Public Class TagParameters
	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Value")>
	Public Value As TagParameter

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="HighHighAlarmLimit")>
	Public HighHighAlarmLimit As TagParameter

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="HighAlarmLimit")>
	Public HighAlarmLimit As TagParameter

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="LowAlarmLimit")>
	Public LowAlarmLimit As TagParameter

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="LowLowAlarmLimit")>
	Public LowLowAlarmLimit As TagParameter

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DigitalAlarmLimit")>
	Public DigitalAlarmLimit As TagParameter

	<JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="ROCAlarmLimit")>
	Public ROCAlarmLimit As TagParameter
End Class
End Namespace
