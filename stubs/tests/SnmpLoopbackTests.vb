Imports System.Net
Imports System.Net.Sockets
Imports Lextm.SharpSnmpLib
Imports Lextm.SharpSnmpLib.Messaging
Imports Lextm.SharpSnmpLib.Security
Imports Xunit

' An SNMP v2c GET as the engine's SNMPAgentClient sends it, against a small UDP responder that
' checks the request's BER bytes and answers with BER bytes written by hand (RFC 3416).
Public Class SnmpLoopbackTests

    Private Const ExpectedRequest As String = "303502010104067075626c6963a02802021234020100020100301c300c06082b060102010103000500300c06082b060102010105000500"
    Private Const Answer As String = "306e02010104067075626c6963a261020212340201000201003055301006082b06010201010300430401020304300e06082b06010201010500040261623013060a2b060102010202010a01410500ffffffff300e06092b06010401868d1f010201fe300c06082b060102010109008000"

    <Fact>
    Public Sub GetEncodesTheRequestAndDecodesEveryValueType()
        Using agent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim agentEndPoint = CType(agent.Client.LocalEndPoint, IPEndPoint)
            Dim received As String = Nothing
            Dim responder = Threading.Tasks.Task.Run(
                Sub()
                    Dim remote As New IPEndPoint(IPAddress.Any, 0)
                    Dim request = agent.Receive(remote)
                    received = Convert.ToHexString(request).ToLowerInvariant()
                    Dim reply = Convert.FromHexString(Answer)
                    agent.Send(reply, reply.Length, remote)
                End Sub)

            Dim oids = {"1.3.6.1.2.1.1.3.0", "1.3.6.1.2.1.1.5.0"}.Select(Function(o) New Variable(New ObjectIdentifier(o), Nothing)).ToList()
            Dim response = New GetRequestMessage(&H1234, VersionCode.V2, New OctetString("public"), oids).GetResponse(3000, agentEndPoint)
            responder.Wait(3000)

            Assert.Equal(ExpectedRequest, received)
            Assert.IsType(Of ResponseMessage)(response)
            Assert.Equal(0, response.Pdu().ErrorStatus.ToInt32())
            Dim vars = response.Pdu().Variables
            Assert.Equal(5, vars.Count)
            Assert.Equal(16909060UI, CType(vars(0).Data, TimeTicks).ToUInt32())
            Assert.Equal("ab", vars(1).Data.ToString())
            Assert.Equal("1.3.6.1.2.1.2.2.1.10.1", vars(2).Id.ToString())
            Assert.Equal(UInteger.MaxValue, CType(vars(2).Data, Counter32).ToUInt32())
            Assert.Equal("1.3.6.1.4.1.99999.1", vars(3).Id.ToString())
            Assert.Equal(-2, CType(vars(3).Data, Integer32).ToInt32())
            Assert.Equal(SnmpType.NoSuchObject, vars(4).Data.TypeCode)
        End Using
    End Sub

    ''' <summary>SNMPv3 keys: the trap hub checks digests with PasswordToKey, so it must give the
    ''' RFC 3414 A.3 localized keys ("maplesyrup", engine ID 00...02).</summary>
    <Fact>
    Public Sub PasswordToKeyGivesTheRfc3414LocalizedKeys()
        Dim password = New OctetString("maplesyrup").GetRaw()
        Dim engine = Convert.FromHexString("000000000000000000000002")
        Dim md5 = New MD5AuthenticationProvider(New OctetString("maplesyrup")).PasswordToKey(password, engine)
        Dim sha = New SHA1AuthenticationProvider(New OctetString("maplesyrup")).PasswordToKey(password, engine)
        Assert.Equal("526F5EED9FCCE26F8964C2930787D82B", Convert.ToHexString(md5))
        Assert.Equal("6695FEBC9288E36282235FC7151F128497B38F3F", Convert.ToHexString(sha))
    End Sub

End Class
