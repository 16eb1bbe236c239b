Imports ProtoBuf

' Service status, system errors, tag values and the configuration calls (OASSystem, OASLogs,
' OASConfig, OASTags).

''' <summary>
''' Runtime state, licence and system error flags of a node.
''' </summary>
<Serializable, ProtoContract>
Friend Class Service_Status_And_Error_Status
    <ProtoMember(1)> Friend Property Runtime As Boolean
    <ProtoMember(2)> Friend Property LicenseString As String
    <ProtoMember(3)> Friend Property SystemErrorHasOccurredAndNotRead As Boolean
    <ProtoMember(4)> Friend Property SystemErrorExists As Boolean
End Class

''' <summary>
''' Service status with the quality of a client's tags and groups.
''' </summary>
<Serializable, ProtoContract>
Friend Class Status_Error_And_TagNQs
    <ProtoMember(1)> Friend Property Runtime As Boolean
    <ProtoMember(2)> Friend Property LicenseString As String
    <ProtoMember(3)> Friend Property SystemErrorHasOccurredAndNotRead As Boolean
    <ProtoMember(4)> Friend Property SystemErrorExists As Boolean
    <ProtoMember(5)> Friend Property TagNQs As TagNQ()
    <ProtoMember(6)> Friend Property GroupNQs As GroupNQ()
End Class

''' <summary>
''' Service status with one tag value.
''' </summary>
<Serializable, ProtoContract>
Friend Class Service_Status_And_Tag_Value
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property ValueAsString As String
    <ProtoMember(4)> Friend Property ValueAsOASValue As OAS_Value
    <ProtoMember(5)> Friend Property Quality As Boolean
    <ProtoMember(6)> Friend Property Runtime As Boolean
    <ProtoMember(7)> Friend Property LicenseString As String
    <ProtoMember(8)> Friend Property SystemErrorHasOccurredAndNotRead As Boolean
    <ProtoMember(9)> Friend Property SystemErrorExists As Boolean
End Class

''' <summary>
''' Service status with one tag value and its timestamp.
''' </summary>
<Serializable, ProtoContract>
Friend Class Service_Status_And_Tag_Value_Timestamp
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ValueAsString As String
    <ProtoMember(3)> Friend Property ValueAsOASValue As OAS_Value
    <ProtoMember(4)> Friend Property Quality As Boolean
    <ProtoMember(5)> Friend Property Timestamp As String
    <ProtoMember(6)> Friend Property Runtime As Boolean
    <ProtoMember(7)> Friend Property LicenseString As String
    <ProtoMember(8)> Friend Property SystemErrorHasOccurredAndNotRead As Boolean
    <ProtoMember(9)> Friend Property SystemErrorExists As Boolean
End Class

''' <summary>
''' Tag values as strings, with quality and timestamp at the same index.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_Tag_Values_Result
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property ValuesAsStrings As String()
    <ProtoMember(4)> Friend Property Qualities As Boolean()
    <ProtoMember(5)> Friend Property TimestampsAsStrings As String()
End Class

''' <summary>
''' A system error a remote node or client logs here, as ClassSystemErrorData takes it.
''' </summary>
<Serializable, ProtoContract>
Friend Class System_Error
    <ProtoMember(1)> Friend Property IsError As Boolean
    <ProtoMember(2)> Friend Property SystemType As String
    <ProtoMember(3)> Friend Property Group As String
    <ProtoMember(4)> Friend Property Category As String
    <ProtoMember(5)> Friend Property Message As String
    <ProtoMember(6)> Friend Property MessageID As Integer
    <ProtoMember(7)> Friend Property ForcePrevMessage As Boolean
    <ProtoMember(8)> Friend Property KeepInstance As Boolean
    <ProtoMember(9)> Friend Property KeepInstanceID As String
End Class

''' <summary>
''' One system error entry, or a group or category name in Message with IsError set when it has
''' errors.
''' </summary>
<Serializable, ProtoContract>
Friend Class System_Error_Data
    <ProtoMember(1)> Friend Property IsError As Boolean
    <ProtoMember(2)> Friend Property ErrorTime As Date
    <ProtoMember(3)> Friend Property Message As String
End Class

''' <summary>
''' Reply to a system errors request.
''' </summary>
<Serializable, ProtoContract>
Friend Class System_Errors_Result
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property SystemErrors As System_Error_Data()
End Class

''' <summary>
''' A configuration request: the method and its own protobuf body.
''' </summary>
<Serializable, ProtoContract>
Friend Class Config_Sub_Values
    <ProtoMember(1)> Friend Property Version As Integer
    <ProtoMember(2)> Friend Property MethodName As String
    <ProtoMember(3)> Friend Property PackedValueFromRequest As Byte()
End Class

''' <summary>
''' Reply to a configuration request; PackedValueFromResponse holds the method's own reply.
''' </summary>
<Serializable, ProtoContract>
Friend Class Config_Values_Result
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property PackedValueFromResponse As Byte()
End Class

''' <summary>
''' The filter of a System Errors configuration request.
''' </summary>
<Serializable, ProtoContract>
Friend Class Config_Values_System_Errors
    <ProtoMember(1)> Friend Property SystemType As String
    <ProtoMember(2)> Friend Property Group As String
    <ProtoMember(3)> Friend Property Category As String
End Class

''' <summary>
''' The group and tag names for the configuration tree.
''' </summary>
<Serializable, ProtoContract>
Friend Class Config_GetTreeViewNames_Tags_Result
    <ProtoMember(1)> Friend Property GroupNames As String()
    <ProtoMember(2)> Friend Property TagNames As String()
End Class

''' <summary>
''' Driver interface names with their types at the same index.
''' </summary>
<Serializable, ProtoContract>
Friend Class Config_GetListViewNames_Drivers_Result
    <ProtoMember(1)> Friend Property DriverNames As String()
    <ProtoMember(2)> Friend Property DriverTypes As String()
End Class

''' <summary>
''' The names of the security enable and disable settings.
''' </summary>
<Serializable, ProtoContract>
Friend Class Config_GetListViewNames_SecEnableNames_Result
    <ProtoMember(1)> Friend Property EnableNames As String()
    <ProtoMember(2)> Friend Property DisableNames As String()
End Class
