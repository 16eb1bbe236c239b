' Carries a large set of named values as loosely typed public fields that Newtonsoft.Json maps to
' and from a JSON object, one JSON property per field under the field's own name. Every field is
' typed Object and carries the same attribute settings, so any property may be missing from the
' input, and any field left as Nothing is dropped from the output. A shared string array repeats
' the field names in declaration order, for code that has to address these values by name rather
' than by member. The type has no methods beyond an empty constructor, so everything it does comes
' from the serializer acting on those attributes.
Imports ZalreZo.CalraRen
Imports Newtonsoft.Json
Namespace CalraRen.Messages

    ''' <summary>
    ''' A plain field container with no validation: nothing relates one field to another, so pairs
    ''' such as DailyTimeRangeDisableStartHour and DailyTimeRangeDisableEndHour are stored
    ''' independently and may be set one without the other, in any order and with any values.
    ''' </summary>
    Public Class TagParameter
        ''' <summary>
        ''' Required.Default lets this property be missing from incoming JSON without an error and
        ''' also accepts an explicit null. NullValueHandling.Ignore skips writing the property when
        ''' the field is Nothing, and skips assigning it when the incoming value is null. No
        ''' PropertyName is given, so the JSON name is the field name itself, and renaming a field
        ''' renames it on the wire. Every field below repeats these same two settings.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DataType As Object
        ''' <summary>
        ''' Because the field is Object, Json.NET keeps whatever token type arrives: a JSON string
        ''' stays a String, true or false becomes Boolean, an integer becomes Long, a decimal number
        ''' becomes Double, and an object or array stays a JObject or JArray rather than a typed
        ''' value. For example, {"Value": 42} yields a boxed Long 42, so DirectCast(Value, Integer)
        ''' throws while CInt(Value) succeeds.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public Value As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ParameterSource As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCItem As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TagClientItem As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public Quality As Object
        ''' <summary>
        ''' A JSON true or false arrives as Boolean, but a sender that writes "true" in quotes or 1
        ''' produces a String or a Long instead. The field accepts all three, so code reading it
        ''' must handle each type or convert first.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public IsTrendPoint As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public Desc As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public Units As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCUpdateRate As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCAccessPath As Object
        ''' <summary>
        ''' Only Nothing is suppressed on output. DefaultValueHandling is not set, so a boxed False
        ''' or 0 here is still written. Leaving the field as Nothing and setting it to False
        ''' therefore produce different JSON, and on input an absent property cannot be told apart
        ''' from one sent as null.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AlarmEnable As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AlarmPriority As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AlarmGroup As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AlarmDelayTime As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AlarmDeadband As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ResetValue As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public Calculation As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetEnable As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetOPCItem As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetOPCAccessPath As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetOPCUpdateRate As Object
        ''' <summary>
        ''' Under the serializer's default date handling, an incoming string in ISO 8601 form
        ''' becomes a boxed DateTime rather than staying a String, while strings in other formats
        ''' stay String. A DateTime assigned here is written back out as an ISO 8601 string, so code
        ''' reading this field may meet either type.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TimeStamp As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public EnableAlarmAck As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AlarmAckGroups As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetDeadband As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public LogAsEvent As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TimeOnAndCountEnable As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TimeOnAndCountCurrentDayResetHour As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TimeOnAndCountCurrentDayResetMinute As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TimeOnAndCountPeriod1Minutes As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TimeOnAndCountPeriod2Minutes As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SetAlarmText As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SetAlarmTextTag As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ResetTimeOnAndCount As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ResetTimeOnAndCountTag As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCEnumerated As Object
        ''' <summary>
        ''' If the incoming JSON holds an array or object here, the field ends up as a JArray or
        ''' JObject from Newtonsoft.Json.Linq, not as a .NET array or list. Callers must convert it,
        ''' for instance with ToObject, before they can index it as typed values.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCEnumeratedValues As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SourceValuesOnBadQuality As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DefaultValueType As Object
        ''' <summary>
        ''' An empty string is not null, so a value of "" is kept and written out. Only Nothing
        ''' causes the property to be left out of the JSON.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DefaultValue As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SetAlarmTextType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public KeepOPCItemOnScan As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public EnableDeviceRead As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DeviceReadTag As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public UDPClientItem As Object
        ''' <summary>
        ''' A whole number in the JSON, such as 5, arrives as Long, while 5.5 arrives as Double. The
        ''' runtime type of this field therefore depends on how the sender wrote the number, not on
        ''' what the number means.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TimeStampOffsetHours As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetWriteContinuously As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetWriteContinuouslyFrequency As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TagForSourceOnBadQuality As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OverrideOPCQualityOnBadQuality As Object
        ''' <summary>
        ''' Worked example: {"Gain": 2, "Offset": 0.5} gives Gain as a boxed Long 2 and Offset as a
        ''' boxed Double 0.5. After CDbl both are usable as 2.0 and 0.5, but a type test such as
        ''' TypeOf Gain Is Double is False for the first.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public Gain As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public Offset As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DailyTimeRangeDisable As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DailyTimeRangeDisableStartHour As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DailyTimeRangeDisableStartMinute As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DailyTimeRangeDisableEndHour As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DailyTimeRangeDisableEndMinute As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DateRangeDisable As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DateRangeDisableStart As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DateRangeDisableEnd As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public HighRange As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public LowRange As Object
        ''' <summary>
        ''' The name does not change how the serializer treats this field. It is read and written
        ''' like every other field, and nothing in this type stops it from being assigned or
        ''' emitted.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ReadOnlyValue As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCEnableComm As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCEnableCommTag As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AlarmEnableWithTag As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AlarmEnableTag As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public UseEnumeratedIndex As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public EnumeratedIndex As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OutOfRange As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ROCAlarmType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DigitalAlarmTextAppendTrue As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DigitalAlarmTextAppendFalse As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public Document As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SetAlarmTextCalculation As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DriverInterface As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DriverInterfacePollingRate As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusMemoryType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusDeviceAddress As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusDataType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusAddress As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusBitPosition As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusNumberOfWordsForString As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusMaxWordsPerPacket As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusWordSwap As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusByteSwap As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ModbusZeroBasedAddressing As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DriverInterfaceKeepItemOnScan As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DriverInterfaceEnableDeviceRead As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DriverInterfaceDeviceReadTag As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DriverInterfaceEnableComm As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public DriverInterfaceEnableCommTag As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ABLogixDataType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ABAddress As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SiemensAddress As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetDestinationType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetTag As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SiemensDataType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MQTTTopic As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MQTTQoS As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MQTTTopicTimeout As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MQTTIncludeTimeStamp As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MQTTIncludeQuality As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SiemensStringLength As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetAzureIoTDriverInterface As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AWSIoTGatewayTopic As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AWSIoTGatewayTopicTimeout As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AWSIoTGatewayIncludeTimeStamp As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AWSIoTGatewayIncludeQuality As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public CANBusBlockNumber As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public CANBusIndex As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public CANBusBlockType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCUANodeID As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCUANamespace As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public OPCUAIdType As Object
        ''' <summary>
        ''' Json.NET places no range limit on these numbers, so a negative or very large ArrayLength
        ''' is stored as given. An integer too large for Int64, such as 9223372036854775808, is read
        ''' as a System.Numerics.BigInteger rather than a Long.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ArrayLength As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public ResetTimeDelay As Object
        ''' <summary>
        ''' A numeric identifier arrives as Long and a quoted one as String. Comparing two TagID
        ''' values with Object.Equals therefore treats 7 and "7" as different.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TagID As Object
        ''' <summary>
        ''' Like ReadOnlyValue, this field is serialized in both directions; the name does not
        ''' restrict either reading or writing.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public WriteOnlyValue As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetMQTTDriverInterface As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetMQTTTopic As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetMQTTQoS As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetMQTTIncludeTimeStamp As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TargetMQTTIncludeQuality As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SimulationRate As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public SimulationType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnectDataType As Object
        ''' <summary>
        ''' The underscore is part of the JSON property name, because the name is taken from the
        ''' field unchanged. By default, incoming names also match case-insensitively, so
        ''' "mtconnect_id" fills this field as well, but the underscore itself must be present.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_Id As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_Name As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_Type As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_SubType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_Category As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_Statistic As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_Representation As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_NativeUnits As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_Units As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_NativeScale As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_SignificantDigits As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_SampleRate As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public MTConnect_CoordinateSystem As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public AlarmEnableWithTagOnFalse As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public LatchEnable As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public TimeOnUnits As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public LimitWrites As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public BACnet_DeviceInstance As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public BACnet_ObjectType As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public BACnet_ObjectInstance As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public BACnet_Property As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public BACnet_PropertyNumber As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public BACnet_ArrayIndex As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public BACnet_WritePriority As Object
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public BACnet_UseCOV As Object
        ''' <summary>
        ''' This is the last field, and paramList below ends with the same name. A field added after
        ''' it needs its name appended at the same position in paramList so that the two stay in
        ''' step.
        ''' </summary>
        <JsonProperty(Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)> Public BACnet_ReleaseAfter As Object
        ''' <summary>
        ''' Holds all 154 field names as strings, in the order the fields are declared, so position
        ''' n in the array matches the n-th field. Because it is Shared, one array instance serves
        ''' every TagParameter. It is a writable array field, so assigning an element or replacing
        ''' the array changes it for all code in the assembly, and Friend limits that access to this
        ''' assembly. A name misspelled here would no longer match its field or its JSON property.
        ''' </summary>
        Friend Shared paramList As String() = {"DataType", "Value", "ParameterSource", "OPCItem", "TagClientItem", "Quality", "IsTrendPoint", "Desc", "Units", _
        "OPCUpdateRate", "OPCAccessPath", "AlarmEnable", "AlarmPriority", "AlarmGroup", "AlarmDelayTime", "AlarmDeadband", "ResetValue", "Calculation", "TargetEnable", _
        "TargetOPCItem", "TargetOPCAccessPath", "TargetOPCUpdateRate", "TimeStamp", "EnableAlarmAck", "AlarmAckGroups", "TargetDeadband", "LogAsEvent", "TimeOnAndCountEnable", "TimeOnAndCountCurrentDayResetHour", _
        "TimeOnAndCountCurrentDayResetMinute", "TimeOnAndCountPeriod1Minutes", "TimeOnAndCountPeriod2Minutes", "SetAlarmText", "SetAlarmTextTag", "ResetTimeOnAndCount", "ResetTimeOnAndCountTag", "OPCEnumerated", "OPCEnumeratedValues", "SourceValuesOnBadQuality", _
        "DefaultValueType", "DefaultValue", "SetAlarmTextType", "KeepOPCItemOnScan", "EnableDeviceRead", "DeviceReadTag", "UDPClientItem", "TimeStampOffsetHours", "TargetWriteContinuously", "TargetWriteContinuouslyFrequency", _
        "TagForSourceOnBadQuality", "OverrideOPCQualityOnBadQuality", "Gain", "Offset", "DailyTimeRangeDisable", "DailyTimeRangeDisableStartHour", "DailyTimeRangeDisableStartMinute", "DailyTimeRangeDisableEndHour", "DailyTimeRangeDisableEndMinute", "DateRangeDisable", _
        "DateRangeDisableStart", "DateRangeDisableEnd", "HighRange", "LowRange", "ReadOnlyValue", "OPCEnableComm", "OPCEnableCommTag", "AlarmEnableWithTag", "AlarmEnableTag", "UseEnumeratedIndex", _
        "EnumeratedIndex", "OutOfRange", "ROCAlarmType", "DigitalAlarmTextAppendTrue", "DigitalAlarmTextAppendFalse", "Document", "SetAlarmTextCalculation", "DriverInterface", "DriverInterfacePollingRate", "ModbusMemoryType", _
        "ModbusDeviceAddress", "ModbusDataType", "ModbusAddress", "ModbusBitPosition", "ModbusNumberOfWordsForString", "ModbusMaxWordsPerPacket", "ModbusWordSwap", "ModbusByteSwap", "ModbusZeroBasedAddressing", "DriverInterfaceKeepItemOnScan", _
        "DriverInterfaceEnableDeviceRead", "DriverInterfaceDeviceReadTag", "DriverInterfaceEnableComm", "DriverInterfaceEnableCommTag", "ABLogixDataType", "ABAddress", "SiemensAddress", "TargetDestinationType", "TargetTag", "SiemensDataType", _
        "MQTTTopic", "MQTTQoS", "MQTTTopicTimeout", "MQTTIncludeTimeStamp", "MQTTIncludeQuality", "SiemensStringLength", "TargetAzureIoTDriverInterface", "AWSIoTGatewayTopic", "AWSIoTGatewayTopicTimeout", "AWSIoTGatewayIncludeTimeStamp", _
        "AWSIoTGatewayIncludeQuality", "CANBusBlockNumber", "CANBusIndex", "CANBusBlockType", "OPCUANodeID", "OPCUANamespace", "OPCUAIdType", "ArrayLength", "ResetTimeDelay", "TagID", _
        "WriteOnlyValue", "TargetMQTTDriverInterface", "TargetMQTTTopic", "TargetMQTTQoS", "TargetMQTTIncludeTimeStamp", "TargetMQTTIncludeQuality", "SimulationRate", "SimulationType", "MTConnectDataType", "MTConnect_Id", _
        "MTConnect_Name", "MTConnect_Type", "MTConnect_SubType", "MTConnect_Category", "MTConnect_Statistic", "MTConnect_Representation", "MTConnect_NativeUnits", "MTConnect_Units", "MTConnect_NativeScale", "MTConnect_SignificantDigits", _
        "MTConnect_SampleRate", "MTConnect_CoordinateSystem", "AlarmEnableWithTagOnFalse", "LatchEnable", "TimeOnUnits", "LimitWrites", "BACnet_DeviceInstance", "BACnet_ObjectType", "BACnet_ObjectInstance", "BACnet_Property", _
        "BACnet_PropertyNumber", "BACnet_ArrayIndex", "BACnet_WritePriority", "BACnet_UseCOV", "BACnet_ReleaseAfter"}


        ''' <summary>
        ''' Json.NET builds instances through this public parameterless constructor before it fills
        ''' in the fields, so every field starts as Nothing and stays Nothing when the JSON omits
        ''' it. Declaring it explicitly keeps that path working if a constructor with parameters is
        ''' added later, since VB would then stop supplying a default one.
        ''' </summary>
        Public Sub New()
        End Sub

    End Class

End Namespace
