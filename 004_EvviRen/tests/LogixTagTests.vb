Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports EvviRen
Imports Xunit

Public Class LogixTagTests
    ' Joined as ClassABSmartChannel joins them: one PlcChannel, a PollingGroupManager and a
    ' PlcWriteEngine on it, values taken from the groups' TagValuesBatchUpdated.
    <Fact>
    Public Async Function WrittenTagsReadBackGood_UnknownTagBad() As Task
        Dim cfg = LgxConfig()
        Dim channel As New PlcChannel(cfg)
        Dim manager As New PollingGroupManager(channel)
        Dim writer As New PlcWriteEngine(cfg, channel)
        Try
            ' The writes come before polling starts, so the very first collected batch already has
            ' to show these values.
            Assert.True((Await writer.WriteTag("Line1_Count", 4711, PlcDataType.DINT)).Success)
            Assert.True((Await writer.WriteTag("Line1_Temp", 21.5F, PlcDataType.REAL)).Success)

            ' Line1_Missing is never written, so the same batch must report it as Bad with no
            ' value while its neighbours stay Good.
            Dim batches = Await StartPolling(manager,
                New TagRequest("Line1_Count", PlcDataType.DINT, 100),
                New TagRequest("Line1_Temp", PlcDataType.REAL, 100),
                New TagRequest("Line1_Missing", PlcDataType.DINT, 100))

            Dim batch = NextBatch(batches)
            Assert.Equal(Of Object)(4711, batch.TagValues("Line1_Count"))
            Assert.Equal(Of Object)(21.5F, batch.TagValues("Line1_Temp"))
            Assert.Equal(TagQuality.Good, batch.TagQualities("Line1_Count"))
            Assert.Equal(TagQuality.Good, batch.TagQualities("Line1_Temp"))
            Assert.Equal(TagQuality.Bad, batch.TagQualities("Line1_Missing"))
            Assert.Null(batch.TagValues("Line1_Missing"))

            ' Good reads mark the channel connected, so this write takes the shared-connection path.
            Assert.True(channel.IsConnected)
            ' A negative value checks that the sign survives the round trip through the shared
            ' connection.
            Assert.True((Await writer.WriteTag("Line1_Count", -5, PlcDataType.DINT)).Success)
            Dim later As TagValueBatch = Nothing
            ' Polling runs on its own schedule, so batches taken soon after the write may still
            ' show 4711. The loop waits for up to 20 batches, each for at most 5 s.
            For i = 1 To 20
                later = NextBatch(batches)
                ' Object.Equals compares the boxed values by type as well as by value, so a boxed
                ' Long -5 would not match the boxed Integer -5.
                If Object.Equals(later.TagValues("Line1_Count"), -5) Then Exit For
            Next
            ' If the loop ran out without a match, this assertion reports the last value seen.
            Assert.Equal(Of Object)(-5, later.TagValues("Line1_Count"))
        Finally
            manager.Dispose()
            writer.Dispose()
            channel.Dispose()
        End Try
    End Function

    ' Admission: a name that is no Logix tag is not polled but handed to bad-tag recovery.
    <Fact>
    Public Async Function MalformedTagNameGoesToBadTagRecoveryNotToPolling() As Task
        ' This config has no processor type and no timeouts, because the test only checks
        ' admission and never waits for a read.
        Dim cfg As New PlcConnectionConfig With {.IpAddress = "127.0.0.1", .Backplane = 1, .CpuSlot = 0}
        Dim channel As New PlcChannel(cfg)
        Dim manager As New PollingGroupManager(channel)
        Try
            Dim result = Await manager.AddTags(New List(Of TagRequest) From {
                New TagRequest("Line1 Count!", PlcDataType.DINT, 100),
                New TagRequest("Line1_Count", PlcDataType.DINT, 100)})
            ' "Line1 Count!" contains a space and '!', so it is refused with the reason
            ' "InvalidSyntax", keyed by the name as it was given.
            Assert.Equal("InvalidSyntax", result.Invalid("Line1 Count!"))
            Assert.Equal(1, manager.BadTagCount)
            ' The sum over all groups, together with Single() below, shows that exactly one group
            ' exists and it holds only the valid tag.
            Assert.Equal(1, manager.PollingGroups.Values.Sum(Function(g) g.TagCount))
            Assert.NotNull(manager.PollingGroups.Values.Single().GetTagInfo("Line1_Count"))
        Finally
            manager.Dispose()
            channel.Dispose()
        End Try
    End Function

    ' An array element split off by a gap into a chunk below the minimum chunk size is still read.
    <Fact>
    Public Async Function ArrayElementAfterGapIsRead() As Task
        Dim cfg = LgxConfig()
        Dim channel As New PlcChannel(cfg)
        Dim manager As New PollingGroupManager(channel)
        Dim writer As New PlcWriteEngine(cfg, channel)
        Try
            ' Only element 20 is written, so only its value is asserted. Elements 0–2 are there to
            ' form the leading contiguous run.
            Assert.True((Await writer.WriteTag("Line2_Arr[20]", 77, PlcDataType.DINT)).Success)
            ' Indices 0, 1 and 2 are contiguous. Index 20 follows a gap of 17 unrequested elements
            ' (3 to 19).
            Dim batches = Await StartPolling(manager,
                New TagRequest("Line2_Arr[0]", PlcDataType.DINT, 100),
                New TagRequest("Line2_Arr[1]", PlcDataType.DINT, 100),
                New TagRequest("Line2_Arr[2]", PlcDataType.DINT, 100),
                New TagRequest("Line2_Arr[20]", PlcDataType.DINT, 100))

            Dim batch = NextBatch(batches)
            ' ContainsKey is checked first so that a missing element fails with this message
            ' rather than a KeyNotFoundException.
            Assert.True(batch.TagValues.ContainsKey("Line2_Arr[20]"), "Line2_Arr[20] was not read")
            Assert.Equal(Of Object)(77, batch.TagValues("Line2_Arr[20]"))
            Assert.Equal(TagQuality.Good, batch.TagQualities("Line2_Arr[20]"))
        Finally
            manager.Dispose()
            writer.Dispose()
            channel.Dispose()
        End Try
    End Function

    ' The native read time of a bulk read is reported: here the read waits 100 ms for the channel.
    <Fact>
    Public Async Function BulkReadReportsItsNativeReadTime() As Task
        Dim cfg = LgxConfig()
        Dim channel As New PlcChannel(cfg)
        Dim writer As New PlcWriteEngine(cfg, channel)
        Dim group As New PollingGroup(100, channel)
        ' The semaphore starts at 0 with a maximum of 1, so anything that waits on it blocks until
        ' the Release below.
        Dim channelBusy As New SemaphoreSlim(0, 1)
        Try
            Assert.True((Await writer.WriteTag("Line3_Arr[0]", 9, PlcDataType.DINT)).Success)
            group.SetPollSemaphore(channelBusy)
            ' Limits are applied before the read so that the engine has sizes to split requests
            ' by.
            group.BulkReadEngine.ApplyDetectedLimits(BulkSizeLimits.GetOptimizedLimits(ControlLogixFamily.Unknown))
            ' The read is started but not awaited, so it waits on the held semaphore while the
            ' delay below runs.
            Dim read = group.BulkReadEngine.ExecuteBulkReadsWithQuality(New List(Of TagRequest) From {
                New TagRequest("Line3_Arr[0]", PlcDataType.DINT, 100),
                New TagRequest("Line3_Arr[1]", PlcDataType.DINT, 100),
                New TagRequest("Line3_Arr[2]", PlcDataType.DINT, 100)})
            Await Task.Delay(100)
            channelBusy.Release()

            Dim batch = Await read
            Assert.Equal(Of Object)(9, batch.TagValues("Line3_Arr[0]"))
            ' The bound is 90 rather than 100 ms because the read's own timing can start slightly
            ' after Task.Delay begins.
            Assert.True(batch.NetworkResponseTimeMs >= 90, $"NetworkResponseTimeMs {batch.NetworkResponseTimeMs}")
        Finally
            writer.Dispose()
            channel.Dispose()
        End Try
    End Function

    ' A SINT array read in one request gives every element its own byte, the last one included.
    <Fact>
    Public Async Function SintArrayLastElementReadsItsValue() As Task
        Dim cfg = LgxConfig()
        ' A libplctag handle is created directly for three SINT elements starting at index 0, with
        ' a 500 ms timeout. A negative handle is an error status.
        Dim handle = LibPlcTagMethods.plc_tag_create(TagStringBuilder.BuildSintArrayTagString(cfg, "Line2_Bytes", 0, 3), 500)
        Assert.True(handle >= 0)
        For i = 0 To 2
            ' Writes the bytes 5, 6 and 7 to elements 0, 1 and 2.
            LibPlcTagMethods.plc_tag_set_uint8(handle, i, CByte(5 + i))
        Next
        ' 0 is libplctag's OK status. The handle is destroyed before any EvviRen channel is
        ' opened.
        Assert.Equal(0, LibPlcTagMethods.plc_tag_write(handle, 500))
        LibPlcTagMethods.plc_tag_destroy(handle)

        Dim channel As New PlcChannel(cfg)
        Dim manager As New PollingGroupManager(channel)
        Try
            Dim batches = Await StartPolling(manager,
                New TagRequest("Line2_Bytes[0]", PlcDataType.SINT, 100),
                New TagRequest("Line2_Bytes[1]", PlcDataType.SINT, 100),
                New TagRequest("Line2_Bytes[2]", PlcDataType.SINT, 100))

            Dim batch = NextBatch(batches)
            ' Values come back boxed as Byte, so the expected value must be CByte. A boxed Integer
            ' 5 would not be equal.
            Assert.Equal(Of Object)(CByte(5), batch.TagValues("Line2_Bytes[0]"))
            Assert.Equal(Of Object)(CByte(7), batch.TagValues("Line2_Bytes[2]"))
        Finally
            manager.Dispose()
            channel.Dispose()
        End Try
    End Function

    ' Micro800 BOOL arrays are read element by element, so a write to Flags[37] must land there.
    <Fact>
    Public Async Function Micro800BoolArrayElementAbove31ReadsBackWhatWasWritten() As Task
        Dim cfg As New PlcConnectionConfig With {.IpAddress = "127.0.0.1", .ProcessorType = ProcessorType.MICRO800,
                                                 .TransactionTimeout = 500, .ConnectionTimeout = 500}
        Dim channel As New PlcChannel(cfg)
        Dim manager As New PollingGroupManager(channel)
        Dim writer As New PlcWriteEngine(cfg, channel)
        Try
            ' Index 37 lies past the first 32 elements of the array.
            Assert.True((Await writer.WriteTag("M8_Flags[37]", True, PlcDataType.BOOL)).Success)

            Dim batches = Await StartPolling(manager, New TagRequest("M8_Flags[37]", PlcDataType.BOOL, 100))

            Dim batch = NextBatch(batches)
            Assert.Equal(TagQuality.Good, batch.TagQualities("M8_Flags[37]"))
            Assert.Equal(Of Object)(True, batch.TagValues("M8_Flags[37]"))
        Finally
            manager.Dispose()
            writer.Dispose()
            channel.Dispose()
        End Try
    End Function

    ' A ListIdentity reply from a 1756-L73 gives its name, revision and family.
    <Fact>
    Public Async Function ListIdentityReplyGivesProductNameAndFamily() As Task
        ' The socket is bound to the EtherNet/IP UDP port on loopback and plays the device that
        ' the probe queries.
        Using device As New UdpClient(New IPEndPoint(IPAddress.Loopback, 44818))
            Dim name = Encoding.ASCII.GetBytes("1756-L73/B LOGIX5573")
            ' VB array bounds are inclusive, so this gives 64 + name.Length bytes. With the
            ' 20-byte name that is 84, with the length byte at 62 and the name from 63 on.
            Dim reply(63 + name.Length) As Byte
            BitConverter.GetBytes(CUShort(&H63)).CopyTo(reply, 0)
            BitConverter.GetBytes(CUShort(reply.Length - 24)).CopyTo(reply, 2)
            reply(24) = 1 : reply(26) = &HC : reply(28) = CByte(reply.Length - 30)
            reply(48) = 1 : reply(50) = &HE : reply(52) = &H5A
            reply(54) = 20 : reply(55) = 11
            reply(62) = CByte(name.Length)
            name.CopyTo(reply, 63)
            ' This task answers exactly one datagram, sent back to its sender. It has to be
            ' running before ProbeAsync sends its request.
            Dim answer = Task.Run(Async Function()
                                      Dim request = Await device.ReceiveAsync()
                                      Await device.SendAsync(reply, reply.Length, request.RemoteEndPoint)
                                  End Function)

            Dim probe = Await PlcConnectionProbe.ProbeAsync("127.0.0.1", 3000)
            ' The answer task is awaited after the probe so that an exception on the device side
            ' fails the test.
            Await answer
            Assert.True(probe.IsAlive)
            Assert.Equal("1756-L73/B LOGIX5573", probe.ProductName)
            Assert.Equal("20.11", probe.Revision)
            Assert.Equal(ControlLogixFamily.ControlLogix_5570_Series, probe.Family)
        End Using
    End Function

    ' A 0x52 on a DINT group of its full 150 tags shrinks the DINT size, and on a BOOL group of
    ' 32 tags the BOOL size.
    <Fact>
    Public Sub ServiceErrorShrinksTheFailingGroupsSize()
        Dim analyzer As New CipErrorAnalyzer()
        ' The expected sizes equal 70% of each failing count, truncated: 150 gives 105, and 32
        ' gives 22.4, which becomes 22.
        analyzer.RecordCriticalServiceError(150, 0)
        analyzer.RecordCriticalServiceError(32, 0)
        Dim sizes = analyzer.GetRecommendedMaxSizes()
        Assert.Equal(105, sizes("DINTS"))
        Assert.Equal(22, sizes("BOOLS"))
    End Sub

    Private Shared Function LgxConfig() As PlcConnectionConfig
        ' The 500 ms transaction and connection timeouts keep each read of the missing tag short.
        Return New PlcConnectionConfig With {.IpAddress = "127.0.0.1", .ProcessorType = ProcessorType.LGX,
                                             .Backplane = 1, .CpuSlot = 0, .TransactionTimeout = 500, .ConnectionTimeout = 500}
    End Function

    ' Adds the tags and collects the batches of every polling group they land in.
    Private Shared Async Function StartPolling(manager As PollingGroupManager, ParamArray requests As TagRequest()) As Task(Of BlockingCollection(Of TagValueBatch))
        ' The collection is unbounded and is filled from whatever threads raise the group events.
        Dim batches As New BlockingCollection(Of TagValueBatch)()
        Await manager.AddTags(requests.ToList())
        ' Groups exist only once AddTags has finished, so handlers are attached afterwards.
        ' Batches raised before that are not collected.
        For Each group In manager.PollingGroups.Values
            ' Handlers are never removed. Disposing the manager in the caller's Finally block is
            ' what ends the feed.
            AddHandler group.TagValuesBatchUpdated, Sub(b) batches.Add(b)
        Next
        Return batches
    End Function

    Private Shared Function NextBatch(batches As BlockingCollection(Of TagValueBatch)) As TagValueBatch
        Dim batch As TagValueBatch = Nothing
        ' If TryTake gets nothing within 5000 ms it returns False, which fails the test with this
        ' message.
        Assert.True(batches.TryTake(batch, 5000), "no batch within 5 s")
        Return batch
    End Function
End Class
