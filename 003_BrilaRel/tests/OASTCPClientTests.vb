' Runs OASTCPClient against a TcpListener on a loopback port that reads and writes the same frame
' layout. A Double 1.0 marker comes first, then an Int32 header length, then a protobuf header
' whose Length gives the payload size, then the payload. The server and client sides run as
' separate tasks, and both are bounded to 30 seconds. One test walks two requests with the seed
' and A,B exchange between them, one splits a reply across two writes, and one checks nested-array
' OAS_Value reading.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports BrilaRel.OASTCP
Imports Xunit

''' <summary>
''' OASTCPClient against a loopback peer that frames replies and answers the A,B handshake the
''' way 008's OASTCPServer does, and finds the user the way ClassSecurities.GetABWithSeed does
''' (008 does not compile yet, so its own server cannot be started here).
''' </summary>
Public Class OASTCPClientTests
    ''' <summary>
    ''' Asserts the 1.0 marker, deserializes the Client_Send header from its length-prefixed bytes
    ''' and returns exactly header.Length payload bytes.
    ''' </summary>
    Private Shared Function ReadFrame(stream As Stream) As Byte()
        Dim r As New BinaryReader(stream)
        Assert.Equal(1.0, r.ReadDouble())
        Dim header = ProtoBuf.Serializer.Deserialize(Of Client_Send)(New MemoryStream(r.ReadBytes(r.ReadInt32())))
        Return r.ReadBytes(header.Length)
    End Function

    Private Shared Sub WriteFrame(stream As Stream, data As Byte())
        Dim header As New MemoryStream()
        ' OASVersion 311 comes back from client.OASVersion() later, which shows the client parsed
        ' this header.
        ProtoBuf.Serializer.Serialize(header, New Server_Send With {.Version = 1, .OASVersion = 311, .Handshake = 5, .Offset = 4811 + 7, .Length = data.Length})
        Dim frame As New MemoryStream()
        frame.Write(BitConverter.GetBytes(1.0))
        frame.Write(BitConverter.GetBytes(CInt(header.Length)))
        frame.Write(header.ToArray())
        frame.Write(data)
        stream.Write(frame.ToArray())
    End Sub

    <Fact>
    Public Async Function SendsCredentialsTheServerMapsBackToTheUser() As Task
        ' The engine keeps each user's password as ComputeABAsString(user, encrypted password).
        Dim stored As New Dictionary(Of String, String) From {
            {"alice", ABFunctions.ComputeABAsString("alice", "encA")},
            {"bob", ABFunctions.ComputeABAsString("bob", "encB")}}
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim matchedUser As String = Nothing
        Dim server = Task.Run(
            Sub()
                Using peer = listener.AcceptTcpClient(), stream = peer.GetStream()
                    Assert.Equal({CByte(1)}, ReadFrame(stream))
                    WriteFrame(stream, {42})
                    ' Between the two requests the client sends {10}. The server answers with a
                    ' protobuf array of a fresh seed and the instance ID, which the client later
                    ' reports from BaseInstanceID.
                    Assert.Equal({CByte(10)}, ReadFrame(stream))
                    Dim seed As String = Guid.NewGuid().ToString()
                    Dim seeds As New MemoryStream()
                    ProtoBuf.Serializer.Serialize(seeds, {seed, "instance-1"})
                    WriteFrame(stream, seeds.ToArray())
                    Dim ab = ReadFrame(stream)
                    ' The A,B frame is four 1 bytes followed by 32 bytes read as UTF-16, so 16
                    ' characters.
                    Assert.Equal(36, ab.Length)
                    Assert.Equal({CByte(1), CByte(1), CByte(1), CByte(1)}, ab.Take(4).ToArray())
                    Dim listId As String = Encoding.Unicode.GetString(ab, 4, 32)
                    ' Each stored value is recombined with the seed. SingleOrDefault gives Nothing
                    ' when no entry matches or more than one does, and the final "alice" assertion
                    ' then fails.
                    matchedUser = stored.Where(Function(kv) ABFunctions.ComputeABAsString(seed, kv.Value) = listId).Select(Function(kv) kv.Key).SingleOrDefault()
                    ' After this reply the server expects the second request, payload {2}, and
                    ' answers it with {7}.
                    WriteFrame(stream, {1, 1, 1, 1})
                    Assert.Equal({CByte(2)}, ReadFrame(stream))
                    WriteFrame(stream, {7})
                End Using
            End Sub)

        Dim client As New OASTCPClient()
        Dim second As Byte() = Nothing
        Dim calls = Task.Run(
            Sub()
                client.Connect("127.0.0.1", port)
                Assert.Equal({CByte(42)}, client.SecureBrilaRel({1}, "alice", "encA", False))
                Assert.Equal(311S, client.OASVersion())
                second = client.SecureBrilaRel({2}, "alice", "encA", False)
                client.Close()
            End Sub)
        Await Task.WhenAll(calls, server).WaitAsync(TimeSpan.FromSeconds(30))
        listener.Stop()

        Assert.Equal({CByte(7)}, second)
        Assert.Equal("instance-1", client.BaseInstanceID())
        Assert.Equal("alice", matchedUser)
    End Function

    <Fact>
    Public Async Function ReadsAReplyWhoseHeaderArrivesInTwoParts() As Task
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim server = Task.Run(
            Sub()
                Using peer = listener.AcceptTcpClient(), stream = peer.GetStream()
                    Assert.Equal({CByte(1)}, ReadFrame(stream))
                    ' The frame is built in memory, then sent as 10 bytes, a 300 ms pause, and the
                    ' rest. The first 10 bytes are the 8-byte marker and only 2 of the 4 length
                    ' bytes, so the client must keep reading until the header is complete.
                    Dim frame As New MemoryStream()
                    WriteFrame(frame, {42})
                    Dim bytes = frame.ToArray()
                    stream.Write(bytes, 0, 10)
                    Threading.Thread.Sleep(300)
                    stream.Write(bytes, 10, bytes.Length - 10)
                    ' ReadByte blocks until the client closes, so the server does not dispose the
                    ' stream before the client has read the whole reply.
                    stream.ReadByte()
                End Using
            End Sub)

        Dim client As New OASTCPClient()
        Dim reply As Byte() = Nothing
        Dim calls = Task.Run(
            Sub()
                client.Connect("127.0.0.1", port)
                reply = client.SecureBrilaRel({1}, "", "", True)
                client.Close()
            End Sub)
        Await Task.WhenAll(calls, server).WaitAsync(TimeSpan.FromSeconds(30))
        listener.Stop()

        Assert.Equal({CByte(42)}, reply)
    End Function

    ' An array in an Object() array travels as type 101 and reads back; other types in such bytes do not.
    <Fact>
    Public Sub NestedArrayValueReadsBackAndOtherTypesDoNot()
        ' An Object() holding a Double() and a String is given data type 101, and GetValue returns
        ' equal nested contents.
        Dim nested As New OAS_Value(New Object() {New Double() {1.5, 2}, "a"})
        Assert.Equal(101S, nested.DataTypeAsInt)
        Assert.Equal(New Object() {New Double() {1.5, 2}, "a"}, nested.GetValue())
        ' A List(Of Integer), serialized with BinaryFormatter, is placed straight into Value_Bytes
        ' under type 101.
        Dim other As New MemoryStream()
        Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(other, New List(Of Integer) From {1})
        Assert.Null(New OAS_Value With {.DataTypeAsInt = 101, .Value_Bytes = other.ToArray()}.GetValue())
    End Sub
End Class
