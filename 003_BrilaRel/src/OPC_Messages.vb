Imports ProtoBuf

' OPC item read and write results, OPC properties and One Click automation.

''' <summary>
''' One item of an OPC read response.
''' </summary>
<Serializable, ProtoContract>
Friend Class Read_OPC_Item
End Class

''' <summary>
''' Values of OPC items with their quality (0 good) at the same index.
''' </summary>
<Serializable, ProtoContract>
Friend Class Read_OPCItems_Results
    <ProtoMember(1)> Friend Property Result As String
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property OASValues As OAS_Value()
    <ProtoMember(4)> Friend Property QualityAsInt As Integer()
End Class

''' <summary>
''' Quality of written OPC items (0 good).
''' </summary>
<Serializable, ProtoContract>
Friend Class Write_OPCItems_Results
    <ProtoMember(1)> Friend Property Result As String
    <ProtoMember(2)> Friend Property QualityAsInt As Integer()
End Class

''' <summary>
''' Properties of an OPC item; Status False with ErrorString when they cannot be read.
''' </summary>
<Serializable, ProtoContract>
Friend Class KeyGUID_OPC_Properties
    <ProtoMember(1)> Friend Property Status As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
End Class

''' <summary>
''' Creates tags for the items under a path of an OPC, OPC UA or driver server in one step.
''' </summary>
<Serializable, ProtoContract>
Friend Class One_Click_Automation
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property AutomationType As String
    <ProtoMember(4)> Friend Property GroupToAddTo As String
    <ProtoMember(5)> Friend Property NodeName As String
    <ProtoMember(6)> Friend Property ServeName As String
    <ProtoMember(7)> Friend Property ReferencePath As String
    <ProtoMember(8)> Friend Property DataType As String
    <ProtoMember(9)> Friend Property GetDataType As Boolean
    <ProtoMember(10)> Friend Property UpdateRate As Double
    <ProtoMember(11)> Friend Property GetUpdateRate As Boolean
    <ProtoMember(12)> Friend Property Description As String
    <ProtoMember(13)> Friend Property GetDescription As Boolean
    <ProtoMember(14)> Friend Property Units As String
    <ProtoMember(15)> Friend Property GetUnits As Boolean
    <ProtoMember(16)> Friend Property TrendPoint As Boolean
    <ProtoMember(17)> Friend Property HighRange As Double
    <ProtoMember(18)> Friend Property LowRange As Double
    <ProtoMember(19)> Friend Property IsReadOnly As Boolean
    <ProtoMember(20)> Friend Property Gain As Double
    <ProtoMember(21)> Friend Property Offset As Double
    <ProtoMember(22)> Friend Property OPCUAServerName As String
    <ProtoMember(23)> Friend Property UseOPCUASecurity As Boolean
    <ProtoMember(24)> Friend Property DomainNameSecurityOverride As String
    <ProtoMember(25)> Friend Property BaseNodeID As String
    <ProtoMember(26)> Friend Property UseUsername As Boolean
    <ProtoMember(27)> Friend Property OPCUAUsername As String
    <ProtoMember(28)> Friend Property OPCUAPassword As String
    <ProtoMember(29)> Friend Property DriverInterface As String
    <ProtoMember(30)> Friend Property EndPoint As String
    <ProtoMember(31)> Friend Property AllowInvalidCertificate As Boolean
End Class
