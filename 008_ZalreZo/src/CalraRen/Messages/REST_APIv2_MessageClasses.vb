' Holds the JSON data-transfer classes for a REST API, serialized with Newtonsoft.Json, where each
' JsonProperty attribute fixes the wire name regardless of the VB member name. ABVariable,
' DataLogField and DataLogTagAlias also have GetNamesAndValues, which returns a two-element array:
' a String() of names at index 0 and an Object() of values at index 1, in matching order. The SNMP
' classes cover browse, discovery, MIB import and tag-plan shapes, and most of their collections
' start as empty lists. The OPC UA, BACnet and OPC DA browse classes leave their lists as Nothing
' until they are assigned or deserialized.
Imports Newtonsoft.Json

Namespace CalraRen.Messages

    Public Class ABVariable
        ''' <summary>
        ''' Required.AllowNull makes deserialization fail if the "TagName" key is absent, but a JSON
        ''' null is accepted. NullValueHandling.Ignore drops the key from output when the field is
        ''' Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="TagName", Required:=Required.AllowNull, NullValueHandling:=NullValueHandling.Ignore)> Public TagName As String
        <JsonProperty(PropertyName:="DataType", Required:=Required.AllowNull, NullValueHandling:=NullValueHandling.Ignore)> Public DataType As String
        <JsonProperty(PropertyName:="Address", Required:=Required.AllowNull, NullValueHandling:=NullValueHandling.Ignore)> Public Address As String

        ''' <summary>
        ''' Adds all three pairs, even when a value is Nothing, so indexes are fixed: 0 TagName, 1
        ''' DataType, 2 Address. For example, TagName "T1", DataType Nothing and Address "A1" give
        ''' {{"TagName","DataType","Address"},{"T1",Nothing,"A1"}}.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            Dim names As New List(Of String)
            Dim values As New List(Of Object)

            names.Add("TagName")
            values.Add(TagName)

            names.Add("DataType")
            values.Add(DataType)

            names.Add("Address")
            values.Add(Address)

            ' Callers get plain Object slots and must cast element 0 to String() and element 1 to
            ' Object() themselves.
            Return New Object() {names.ToArray, values.ToArray}
        End Function
    End Class

    ' ---- SNMP ----------------------------------------------------------------

    Public Class SNMPBrowseItem
        ''' <summary>
        ''' Only Oid must be present in incoming JSON, though it may be null. A missing key for any
        ''' other field leaves that field Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Oid", Required:=Required.AllowNull)> Public Oid As String
        <JsonProperty(PropertyName:="ObjectOid")> Public ObjectOid As String
        <JsonProperty(PropertyName:="Module")> Public [Module] As String
        <JsonProperty(PropertyName:="Name")> Public Name As String
        <JsonProperty(PropertyName:="Instance")> Public Instance As String
        <JsonProperty(PropertyName:="SnmpType")> Public SnmpType As String
        <JsonProperty(PropertyName:="Value")> Public Value As String

    End Class

    Public Class SNMPBrowseObject
        <JsonProperty(PropertyName:="Oid", Required:=Required.AllowNull)> Public Oid As String
        <JsonProperty(PropertyName:="Kind")> Public Kind As String
        <JsonProperty(PropertyName:="Access")> Public Access As String
        <JsonProperty(PropertyName:="Units")> Public Units As String
        <JsonProperty(PropertyName:="Description")> Public Description As String
        <JsonProperty(PropertyName:="Enums")> Public Enums As String
    End Class

    Public Class SNMPBrowseResult
        ''' <summary>
        ''' Starts as an empty list, so a result built in code serializes an empty array instead of
        ''' null. By default, Newtonsoft reuses an existing list on deserialization and appends the
        ''' incoming items to it.
        ''' </summary>
        <JsonProperty(PropertyName:="Items")> Public Items As New List(Of SNMPBrowseItem)()
        <JsonProperty(PropertyName:="Objects")> Public Objects As New List(Of SNMPBrowseObject)()
        <JsonProperty(PropertyName:="Truncated")> Public Truncated As Boolean
        <JsonProperty(PropertyName:="Message")> Public Message As String = ""
    End Class

    ''' <summary>
    ''' These initializers are the values a request keeps when its JSON omits a key. An empty JSON
    ''' object therefore means Mode "v2c", Communities "public", port 161 and an 800 ms timeout.
    ''' </summary>
    Public Class SNMPDiscoverRequest
        <JsonProperty(PropertyName:="Range")> Public Range As String = ""
        <JsonProperty(PropertyName:="Mode")> Public Mode As String = "v2c"
        <JsonProperty(PropertyName:="Communities")> Public Communities As String = "public"
        <JsonProperty(PropertyName:="V3User")> Public V3User As String = ""
        ''' <summary>
        ''' The V3 protocol defaults, SHA1 and AES128, are filled in whatever Mode is. The passwords
        ''' and user default to empty strings, never Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="V3AuthProtocol")> Public V3AuthProtocol As String = "SHA1"
        <JsonProperty(PropertyName:="V3AuthPassword")> Public V3AuthPassword As String = ""
        <JsonProperty(PropertyName:="V3PrivProtocol")> Public V3PrivProtocol As String = "AES128"
        <JsonProperty(PropertyName:="V3PrivPassword")> Public V3PrivPassword As String = ""
        ''' <summary>
        ''' TimeoutMs and Port are Integer, so a non-numeric JSON value fails deserialization
        ''' instead of falling back to the default.
        ''' </summary>
        <JsonProperty(PropertyName:="TimeoutMs")> Public TimeoutMs As Integer = 800
        <JsonProperty(PropertyName:="Port")> Public Port As Integer = 161
    End Class

    ''' <summary>
    ''' Every field here is a String with no Required setting, so an absent key simply stays
    ''' Nothing. UpTime and Interfaces carry text, not numbers.
    ''' </summary>
    Public Class SNMPDiscoveredDevice
        <JsonProperty(PropertyName:="Ip")> Public Ip As String
        <JsonProperty(PropertyName:="Version")> Public Version As String
        <JsonProperty(PropertyName:="Credential")> Public Credential As String
        <JsonProperty(PropertyName:="SysName")> Public SysName As String
        <JsonProperty(PropertyName:="SysDescr")> Public SysDescr As String
        <JsonProperty(PropertyName:="SysObjectId")> Public SysObjectId As String
        <JsonProperty(PropertyName:="Vendor")> Public Vendor As String
        <JsonProperty(PropertyName:="UpTime")> Public UpTime As String
        <JsonProperty(PropertyName:="Interfaces")> Public Interfaces As String
        <JsonProperty(PropertyName:="ExistingDriver")> Public ExistingDriver As String
        <JsonProperty(PropertyName:="Note")> Public Note As String
    End Class

    Public Class SNMPDiscoverResult
        <JsonProperty(PropertyName:="Devices")> Public Devices As New List(Of SNMPDiscoveredDevice)()
        <JsonProperty(PropertyName:="Suggestions")> Public Suggestions As New List(Of String)()
        ''' <summary>
        ''' Scanned is 0 unless it is set. It is a count separate from Devices.Count.
        ''' </summary>
        <JsonProperty(PropertyName:="Scanned")> Public Scanned As Integer
        <JsonProperty(PropertyName:="Message")> Public Message As String = ""
    End Class

    ''' <summary>
    ''' The shape of one planned tag. DataType and WriteType sit next to SnmpType as independent
    ''' strings, and nothing in this class converts between them.
    ''' </summary>
    Public Class SNMPPlannedTag
        <JsonProperty(PropertyName:="Path")> Public Path As String
        <JsonProperty(PropertyName:="Oid")> Public Oid As String
        <JsonProperty(PropertyName:="SnmpType")> Public SnmpType As String
        <JsonProperty(PropertyName:="DataType")> Public DataType As String
        <JsonProperty(PropertyName:="WriteType")> Public WriteType As String
        <JsonProperty(PropertyName:="Description")> Public Description As String
        <JsonProperty(PropertyName:="Units")> Public Units As String
        <JsonProperty(PropertyName:="Category")> Public Category As String
        <JsonProperty(PropertyName:="Value")> Public Value As String
        <JsonProperty(PropertyName:="Access")> Public Access As String
    End Class

    Public Class SNMPMibFile
        <JsonProperty(PropertyName:="File")> Public File As String
        <JsonProperty(PropertyName:="Modules")> Public Modules As String
        ''' <summary>
        ''' Added and AlreadyKnown are integer counters that default to 0. Problems starts empty, so
        ''' a file with no issues still serializes an empty array.
        ''' </summary>
        <JsonProperty(PropertyName:="Added")> Public Added As Integer
        <JsonProperty(PropertyName:="AlreadyKnown")> Public AlreadyKnown As Integer
        <JsonProperty(PropertyName:="Problems")> Public Problems As New List(Of String)()
    End Class

    Public Class SNMPMibsResult
        <JsonProperty(PropertyName:="Folder")> Public Folder As String
        <JsonProperty(PropertyName:="Files")> Public Files As New List(Of SNMPMibFile)()
        <JsonProperty(PropertyName:="BuiltIn")> Public BuiltIn As Integer
        <JsonProperty(PropertyName:="Imported")> Public Imported As Integer
        <JsonProperty(PropertyName:="Note")> Public Note As String
        ''' <summary>
        ''' LoadedAt is kept as a String, so no date parsing or formatting happens during
        ''' serialization.
        ''' </summary>
        <JsonProperty(PropertyName:="LoadedAt")> Public LoadedAt As String
    End Class

    Public Class SNMPTagPlanResult
        ''' <summary>
        ''' Unlike the other list fields, this one uses New List(Of SNMPPlannedTag) without
        ''' parentheses. In VB that still creates an empty list.
        ''' </summary>
        <JsonProperty(PropertyName:="Tags")> Public Tags As New List(Of SNMPPlannedTag)
        <JsonProperty(PropertyName:="Message")> Public Message As String = ""
    End Class

    ' ---- OPC UA / BACnet / OPC DA browse DTOs ---------------------------------------------------

    Public Class OPCUAFolderNode
        ''' <summary>
        ''' The wire names here are lower camel case ("name", "nodeId"), unlike the SNMP classes.
        ''' Renaming the VB field leaves the JSON unchanged; changing PropertyName changes it.
        ''' </summary>
        <JsonProperty(PropertyName:="name")> Public Name As String
        <JsonProperty(PropertyName:="nodeId")> Public NodeID As String
    End Class

    Public Class OPCUAVariableNode
        <JsonProperty(PropertyName:="name")> Public Name As String
        <JsonProperty(PropertyName:="nodeId")> Public NodeID As String
        ''' <summary>
        ''' Serialized under the key "namespace", not "NamespaceUri".
        ''' </summary>
        <JsonProperty(PropertyName:="namespace")> Public NamespaceUri As String
        <JsonProperty(PropertyName:="dataType")> Public DataType As String
    End Class

    Public Class OPCUABrowseResult
        ''' <summary>
        ''' Neither list is initialized, so a JSON payload without "folders" or "variables" leaves
        ''' Nothing. Code that reads these lists should check for that before iterating.
        ''' </summary>
        <JsonProperty(PropertyName:="folders")> Public Folders As List(Of OPCUAFolderNode)
        <JsonProperty(PropertyName:="variables")> Public Variables As List(Of OPCUAVariableNode)
    End Class

    Public Class BACnetDeviceNode
        ''' <summary>
        ''' UInt32 fields make a negative or larger-than-4294967295 JSON number fail conversion
        ''' during deserialization.
        ''' </summary>
        <JsonProperty(PropertyName:="deviceInstance")> Public DeviceInstance As UInt32
        <JsonProperty(PropertyName:="address")> Public Address As String
        <JsonProperty(PropertyName:="vendorId")> Public VendorId As UInt32
        <JsonProperty(PropertyName:="objectName")> Public ObjectName As String
        <JsonProperty(PropertyName:="modelName")> Public ModelName As String
    End Class

    Public Class BACnetObjectNode
        <JsonProperty(PropertyName:="deviceInstance")> Public DeviceInstance As UInt32
        ''' <summary>
        ''' ObjectType holds the numeric form and ObjectTypeName the text form. Both are sent as
        ''' given, and nothing here keeps them consistent.
        ''' </summary>
        <JsonProperty(PropertyName:="objectType")> Public ObjectType As Integer
        <JsonProperty(PropertyName:="objectTypeName")> Public ObjectTypeName As String
        <JsonProperty(PropertyName:="objectInstance")> Public ObjectInstance As UInt32
        <JsonProperty(PropertyName:="name")> Public Name As String
        <JsonProperty(PropertyName:="description")> Public Description As String
        <JsonProperty(PropertyName:="units")> Public Units As String
        <JsonProperty(PropertyName:="dataType")> Public DataType As String
    End Class

    Public Class BACnetDeviceList
        <JsonProperty(PropertyName:="devices")> Public Devices As List(Of BACnetDeviceNode)
    End Class

    Public Class BACnetObjectList
        ''' <summary>
        ''' Like the other browse results, Objects is Nothing until it is assigned.
        ''' </summary>
        <JsonProperty(PropertyName:="objects")> Public Objects As List(Of BACnetObjectNode)
    End Class

    Public Class OPCDABranchNode
        <JsonProperty(PropertyName:="name")> Public Name As String
        <JsonProperty(PropertyName:="path")> Public Path As String
    End Class

    Public Class OPCDAItemNode
        <JsonProperty(PropertyName:="name")> Public Name As String
        <JsonProperty(PropertyName:="itemId")> Public ItemID As String
    End Class

    Public Class OPCDABrowseResult
        <JsonProperty(PropertyName:="branches")> Public Branches As List(Of OPCDABranchNode)
        <JsonProperty(PropertyName:="items")> Public Items As List(Of OPCDAItemNode)
    End Class

    Public Class OPCDAServerList
        ''' <summary>
        ''' Each server is a bare String, with no nested object.
        ''' </summary>
        <JsonProperty(PropertyName:="servers")> Public Servers As List(Of String)
    End Class

    Public Class DataLogField
        ''' <summary>
        ''' FieldName is the only key that must appear in incoming JSON. The other keys use
        ''' Required.Default and may be missing.
        ''' </summary>
        <JsonProperty(PropertyName:="FieldName", Required:=Required.AllowNull, NullValueHandling:=NullValueHandling.Ignore)> Public FieldName As String
        <JsonProperty(PropertyName:="TagNames", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TagNames() As String
        ''' <summary>
        ''' DataType, TextLength and InsertOnly are typed Object, so they take whatever token type
        ''' Newtonsoft produces for untyped members, for example Long for an integer or Boolean for
        ''' true. Nothing here validates them.
        ''' </summary>
        <JsonProperty(PropertyName:="DataType", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DataType As Object
        <JsonProperty(PropertyName:="TextLength", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TextLength As Object
        <JsonProperty(PropertyName:="InsertOnly", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public InsertOnly As Object

        ''' <summary>
        ''' FieldName is always added, and each other pair is added only when its value is not
        ''' Nothing, so positions shift. For example, FieldName "F", TagNames {"a","b"} and
        ''' TextLength 20 give {{"FieldName","TagNames","TextLength"},{"F",{"a","b"},20}}. Callers
        ''' must find a value by its name, not by a fixed index.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            Dim names As New List(Of String)
            Dim values As New List(Of Object)

            names.Add("FieldName")
            values.Add(FieldName)

            If TagNames IsNot Nothing Then
                names.Add("TagNames")
                ' The whole TagNames array goes into a single value slot, so the values array can
                ' hold a nested String().
                values.Add(TagNames)
            End If

            If DataType IsNot Nothing Then
                names.Add("DataType")
                values.Add(DataType)
            End If

            If TextLength IsNot Nothing Then
                names.Add("TextLength")
                values.Add(TextLength)
            End If

            If InsertOnly IsNot Nothing Then
                names.Add("InsertOnly")
                values.Add(InsertOnly)
            End If

            Return New Object() {names.ToArray, values.ToArray}
        End Function
    End Class

    Public Class DataLogTagAlias
        <JsonProperty(PropertyName:="TagName", Required:=Required.AllowNull, NullValueHandling:=NullValueHandling.Ignore)> Public TagName As String
        <JsonProperty(PropertyName:="AliasName", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AliasName As Object

        ''' <summary>
        ''' TagName is always the first pair. AliasName is appended only when it is not Nothing, so
        ''' the arrays have length 1 or 2.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            Dim names As New List(Of String)
            Dim values As New List(Of Object)

            names.Add("TagName")
            values.Add(TagName)

            ' An AliasName of Nothing leaves {{"TagName"},{TagName}}, which lets a caller tell "no
            ' alias given" apart from an alias that was supplied.
            If AliasName IsNot Nothing Then
                names.Add("AliasName")
                values.Add(AliasName)
            End If

            Return New Object() {names.ToArray, values.ToArray}
        End Function
    End Class

End Namespace
