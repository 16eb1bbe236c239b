Imports System.IO.BACnet
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Xunit

Public Class BacnetClientTests

    ''' <summary>
    ''' A device on loopback announces itself with I-Am; the client reads its Present_Value with
    ''' ReadProperty, the device checks the request's encoding and answers REAL 42.5.
    ''' </summary>
    <Fact>
    Public Async Function ReadPropertyToAnAnnouncedDeviceDecodesTheValue() As Task
        Using device As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim transport As New BacnetIpUdpProtocolTransport(0, True, False, 1472, "127.0.0.1", BacnetMaxAdpu.MAX_APDU1476)
            Using client As New BacnetClient(transport, 2000, 1)
                Dim announced As New TaskCompletionSource(Of BacnetAddress)()
                Dim announcedId As UInteger
                AddHandler client.OnIam, Sub(sender, adr, deviceId, maxApdu, segmentation, vendorId)
                                             announcedId = deviceId
                                             announced.TrySetResult(adr)
                                         End Sub
                client.Start()
                Dim clientEp As New IPEndPoint(IPAddress.Loopback, transport.LocalEndPoint.Port)

                ' I-Am: device 123, max APDU 1476, no segmentation, vendor 15
                Dim iAm As Byte() = {&H81, &HA, 0, 19, 1, 0, &H10, 0, &HC4, 2, 0, 0, 123, &H22, 5, &HC4, &H91, 3, &H21, 15}
                iAm(3) = CByte(iAm.Length)
                Await device.SendAsync(iAm, iAm.Length, clientEp)
                Dim address = Await announced.Task.WaitAsync(TimeSpan.FromSeconds(5))
                Assert.Equal(123UI, announcedId)

                Dim reading = client.ReadPropertyAsync(address, New BacnetObjectId(BacnetObjectTypes.OBJECT_ANALOG_INPUT, 1), BacnetPropertyIds.PROP_PRESENT_VALUE, 7)
                Dim request = Await device.ReceiveAsync().WaitAsync(TimeSpan.FromSeconds(5))
                ' BVLC unicast, NPDU expecting a reply, confirmed ReadProperty (invoke id 7) of AI 1 property 85
                Assert.Equal(New Byte() {&H81, &HA, 0, 17, 1, 4, 0, 5, 7, 12, &HC, 0, 0, 0, 1, &H19, 85}, request.Buffer)

                ' ComplexACK: AI 1, property 85, value REAL 42.5
                Dim ack As Byte() = {&H81, &HA, 0, 0, 1, 0, &H30, 7, 12, &HC, 0, 0, 0, 1, &H19, 85, &H3E, &H44, &H42, &H2A, 0, 0, &H3F}
                ack(3) = CByte(ack.Length)
                Await device.SendAsync(ack, ack.Length, request.RemoteEndPoint)

                Dim values = Await reading.WaitAsync(TimeSpan.FromSeconds(5))
                Assert.Single(values)
                Assert.Equal(BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL, values(0).Tag)
                Assert.Equal(42.5F, CSng(values(0).Value))
            End Using
        End Using
    End Function

End Class
