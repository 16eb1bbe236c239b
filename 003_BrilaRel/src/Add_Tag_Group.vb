' Carries a request to add a tag group as a protobuf-net contract: Version, UEP, the group and
' reference group names, ISA-95 level and type codes, an export name override and site, work unit,
' equipment module and control module identifiers travel as numbered fields. UserName and
' EncryptedPassword have no ProtoMember tag; they read and write through UEP instead.
Imports ProtoBuf
<ProtoContract>
<Serializable()>
Friend Class Add_Tag_Group
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Field numbers, not property names, identify each value on the wire, so renumbering breaks
    ''' exchange with peers using the existing layout.
    ''' </summary>
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property Name As String
    <ProtoMember(4)> Friend Property ReferenceGroup As String
    <ProtoMember(5)> Friend Property Isa95Level As Integer
    <ProtoMember(6)> Friend Property Isa95WorkCenterType As Integer
    <ProtoMember(7)> Friend Property Isa95WorkUnitType As Integer
    <ProtoMember(8)> Friend Property ExportNameOverride As String
    <ProtoMember(9)> Friend Property SiteId As String
    <ProtoMember(10)> Friend Property WorkUnitId As String
    <ProtoMember(11)> Friend Property EquipmentModuleId As String
    <ProtoMember(12)> Friend Property ControlModuleId As String

    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(ByVal value As String)
            ' The first credential set creates UEP, passing an empty string for the other
            ' argument.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class
