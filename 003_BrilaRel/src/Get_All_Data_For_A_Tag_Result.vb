' Reply contract for one tag: Success and ErrorString give the outcome, followed by OAS_Property
' entries, alarm groups, driver names and types and UDITagConfigChangeCount.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class Get_All_Data_For_A_Tag_Result
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property OASProperties() As OAS_Property()
    <ProtoMember(4)> Friend Property AlarmGroups As String()
    <ProtoMember(5)> Friend Property DriverNames As String()
    <ProtoMember(6)> Friend Property DriverTypes As String()
    <ProtoMember(7)> Friend Property UDITagConfigChangeCount As Integer

End Class
