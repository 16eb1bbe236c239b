Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports MTConnect.Clients
Imports MTConnect.Devices
Imports MTConnect.Streams
Imports Xunit

Public Class MTConnectHttpClientTests

    Private Const Probe As String =
        "<?xml version=""1.0""?><MTConnectDevices xmlns=""urn:mtconnect.org:MTConnectDevices:2.0""><Header nextSequence=""1""/><Devices>" &
        "<Device id=""d1"" name=""M1"" uuid=""m1""><DataItems><DataItem category=""EVENT"" id=""avail"" type=""AVAILABILITY""/></DataItems>" &
        "<Components><Axes id=""ax"" name=""Axes""><DataItems><DataItem category=""SAMPLE"" id=""xp"" type=""POSITION"" units=""MILLIMETER""/></DataItems></Axes></Components>" &
        "</Device></Devices></MTConnectDevices>"

    Private Const Current As String =
        "<?xml version=""1.0""?><MTConnectStreams xmlns=""urn:mtconnect.org:MTConnectStreams:2.0""><Header nextSequence=""42""/><Streams>" &
        "<DeviceStream name=""M1"" uuid=""m1""><ComponentStream component=""Device"" componentId=""d1"">" &
        "<Events><Availability dataItemId=""avail"" timestamp=""2026-01-02T03:04:05.5Z"" sequence=""40"">AVAILABLE</Availability></Events>" &
        "<Condition><Normal dataItemId=""sys"" timestamp=""2026-01-02T03:04:05Z"" sequence=""39"" type=""SYSTEM""/></Condition></ComponentStream>" &
        "<ComponentStream component=""Axes"" componentId=""ax""><Samples><Position dataItemId=""xp"" timestamp=""2026-01-02T03:04:06Z"" sequence=""41"">12.5</Position></Samples></ComponentStream>" &
        "</DeviceStream></Streams></MTConnectStreams>"

    ''' <summary>
    ''' A tiny agent on loopback serves probe and current; the client reads both and the
    ''' documents give the devices' data items and the observation values.
    ''' </summary>
    <Fact>
    Public Async Function CurrentRequestYieldsTheObservationValues() As Task
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim paths As New ConcurrentQueue(Of String)
        Using stopServer As New CancellationTokenSource()
            Dim server = ServeAsync(listener, paths, stopServer.Token)
            Dim client As New MTConnectHttpClient("http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port, "", "XML") With {.Interval = 100, .Timeout = 3000}
            Dim probeDoc As New TaskCompletionSource(Of IDevicesResponseDocument)()
            Dim currentDoc As New TaskCompletionSource(Of IStreamsResponseDocument)()
            client.OnProbeReceived = Sub(sender, doc) probeDoc.TrySetResult(doc)
            client.OnCurrentReceived = Sub(sender, doc) currentDoc.TrySetResult(doc)
            client.Start()
            Dim streams = Await currentDoc.Task.WaitAsync(TimeSpan.FromSeconds(10))
            Dim devices = Await probeDoc.Task.WaitAsync(TimeSpan.FromSeconds(1))
            ' Wait for the first sample request, then stop.
            Dim waited = Stopwatch.StartNew()
            While Not paths.Any(Function(p) p.Contains("/sample")) AndAlso waited.ElapsedMilliseconds < 10000
                Await Task.Delay(50)
            End While
            client.Stop()
            stopServer.Cancel()
            listener.Stop()

            Dim device = Assert.Single(devices.Devices)
            Assert.Equal("M1", device.Name)
            Assert.Equal("avail", Assert.Single(device.DataItems).Id)
            Dim axis = Assert.Single(Assert.Single(device.Components).DataItems)
            Assert.Equal(DataItemCategory.SAMPLE, axis.Category)
            Assert.Equal("MILLIMETER", axis.Units)

            Dim stream = Assert.Single(streams.Streams)
            Dim position = Assert.Single(stream.Samples)
            Assert.Equal("xp", position.DataItemId)
            Assert.Equal("12.5", Assert.Single(position.Values).Value)
            Assert.Equal(New DateTime(2026, 1, 2, 3, 4, 6, DateTimeKind.Utc), position.Timestamp)
            Assert.Equal("AVAILABLE", Assert.Single(Assert.Single(stream.Events).Values).Value)
            Assert.Equal("NORMAL", Assert.Single(Assert.Single(stream.Conditions).Values).Value)
            Assert.Contains("/sample?from=42&count=1000", paths)
        End Using
    End Function

    ''' <summary>Answers each GET with the probe or the streams document, one request a connection.</summary>
    Private Shared Async Function ServeAsync(listener As TcpListener, paths As ConcurrentQueue(Of String), token As CancellationToken) As Task
        Try
            While Not token.IsCancellationRequested
                Using tcp = Await listener.AcceptTcpClientAsync(token)
                    Dim stream = tcp.GetStream()
                    Dim head As New StringBuilder()
                    Dim buffer(4095) As Byte
                    While Not head.ToString().Contains(vbCrLf & vbCrLf)
                        Dim n = Await stream.ReadAsync(buffer, token)
                        If n = 0 Then Exit While
                        head.Append(Encoding.ASCII.GetString(buffer, 0, n))
                    End While
                    Dim path = head.ToString().Split(" "c)(1)
                    paths.Enqueue(path)
                    Dim body = Encoding.UTF8.GetBytes(If(path.EndsWith("/probe"), Probe, Current))
                    Dim header = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    Await stream.WriteAsync(header, token)
                    Await stream.WriteAsync(body, token)
                End Using
            End While
        Catch ex As OperationCanceledException
        Catch ex As SocketException
        End Try
    End Function

End Class
