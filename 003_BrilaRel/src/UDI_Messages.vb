Imports ProtoBuf

' Messages between the engine and a UDI driver interface (ClassUDIHolder, OASDrivers): driver and
' tag properties, values to and from the driver, and the driver's system errors.

''' <summary>
''' Input type of a UDI_Property; String (0) is plain text entry.
''' </summary>
Friend Enum UDI_PropertyInputType
    [String] = 0
End Enum

''' <summary>
''' One property of a UDI driver or tag, in the order ClassUDIHolder unpacks it (name, description,
''' help, type, value, input type, binding, units).
''' </summary>
<Serializable, ProtoContract>
Friend Class UDI_Property
    <ProtoMember(1)> Friend Property Name As String
    <ProtoMember(2)> Friend Property Description As String
    <ProtoMember(3)> Friend Property Help As String
    <ProtoMember(4)> Friend Property PropertyType As String
    <ProtoMember(5)> Friend Property OASValue As OAS_Value
    <ProtoMember(6)> Friend Property InputType As Integer
    <ProtoMember(7)> Friend Property Binding As String
    <ProtoMember(8)> Friend Property Units As String
End Class

''' <summary>
''' The properties of one tag.
''' </summary>
<Serializable, ProtoContract>
Friend Class Array_of_UDI_Property
    <ProtoMember(1)> Friend Property Properties As UDI_Property()
End Class

''' <summary>
''' Default driver or tag properties a driver reports, as parallel arrays indexed together.
''' </summary>
<Serializable, ProtoContract>
Friend Class UDI_Properties
    <ProtoMember(1)> Friend Property Names As String()
    <ProtoMember(2)> Friend Property IsEnum As Boolean()
    <ProtoMember(3)> Friend Property Descriptions As String()
    <ProtoMember(4)> Friend Property Help As String()
    <ProtoMember(5)> Friend Property OASValues As OAS_Value()
    <ProtoMember(6)> Friend Property PropertyTypes As String()
    <ProtoMember(7)> Friend Property Units As String()
    <ProtoMember(8)> Friend Property InputTypes As Integer()
    <ProtoMember(9)> Friend Property Bindings As String()
    <ProtoMember(10)> Friend Property RawOASValues As OAS_Value()
End Class

''' <summary>
''' A named section: GUID says what DataAsBytes holds (for example "DriverConfig").
''' </summary>
<Serializable, ProtoContract>
Friend Class GUID_And_Bytes
    <ProtoMember(1)> Friend Property GUID As String
    <ProtoMember(2)> Friend Property DataAsBytes As Byte()
End Class

''' <summary>
''' The named sections a driver sends in one call.
''' </summary>
<Serializable, ProtoContract>
Friend Class Ver_GUID_And_Bytes
    <ProtoMember(1)> Friend Property GUIDAndBytes As GUID_And_Bytes()
End Class

''' <summary>
''' The engine's reply to a driver: its start instance and the named sections.
''' </summary>
<Serializable, ProtoContract>
Friend Class UDI_Values
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property StartInstanceGUID As String
    <ProtoMember(3)> Friend Property GUIDAndBytes As GUID_And_Bytes()
End Class

''' <summary>
''' Values to write through a driver, at the same index as their tag names and properties.
''' </summary>
<Serializable, ProtoContract>
Friend Class UDI_WriteValues
    <ProtoMember(1)> Friend Property TagNames As String()
    <ProtoMember(2)> Friend Property OASValues As OAS_Value()
    <ProtoMember(3)> Friend Property ArrayOfUDIProperties As Array_of_UDI_Property()
End Class

''' <summary>
''' A system error a driver raises (Active) or clears.
''' </summary>
<Serializable, ProtoContract>
Friend Class UDI_System_Error
    <ProtoMember(1)> Friend Property Active As Boolean
    <ProtoMember(2)> Friend Property Name As String
    <ProtoMember(3)> Friend Property Category As String
    <ProtoMember(4)> Friend Property MessageID As Integer
    <ProtoMember(5)> Friend Property Message As String
End Class

''' <summary>
''' Names with their values at the same index.
''' </summary>
<Serializable, ProtoContract>
Friend Class Names_OASValues
    <ProtoMember(1)> Friend Property Names As String()
    <ProtoMember(2)> Friend Property OASValues As OAS_Value()
End Class
