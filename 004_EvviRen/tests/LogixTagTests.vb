Imports System.Collections.Concurrent
Imports EvviRen
Imports Xunit

Public Class LogixTagTests
    ' Joined as ClassABSmartChannel joins them: one PlcChannel, a PollingGroupManager and a
    ' PlcWriteEngine on it, values taken from the groups' TagValuesBatchUpdated.
    <Fact>
    Public Async Function WrittenTagsReadBackGood_UnknownTagBad() As Task
        Dim cfg As New PlcConnectionConfig With {.IpAddress = "127.0.0.1", .ProcessorType = ProcessorType.LGX,
                                                 .Backplane = 1, .CpuSlot = 0, .TransactionTimeout = 500, .ConnectionTimeout = 500}
        Dim channel As New PlcChannel(cfg)
        Dim manager As New PollingGroupManager(channel)
        Dim writer As New PlcWriteEngine(cfg, channel)
        Try
            Assert.True((Await writer.WriteTag("Line1_Count", 4711, PlcDataType.DINT)).Success)
            Assert.True((Await writer.WriteTag("Line1_Temp", 21.5F, PlcDataType.REAL)).Success)

            Dim batches As New BlockingCollection(Of TagValueBatch)()
            Await manager.AddTags(New List(Of TagRequest) From {
                New TagRequest("Line1_Count", PlcDataType.DINT, 100),
                New TagRequest("Line1_Temp", PlcDataType.REAL, 100),
                New TagRequest("Line1_Missing", PlcDataType.DINT, 100)})
            For Each group In manager.PollingGroups.Values
                AddHandler group.TagValuesBatchUpdated, Sub(b) batches.Add(b)
            Next

            Dim batch = NextBatch(batches)
            Assert.Equal(Of Object)(4711, batch.TagValues("Line1_Count"))
            Assert.Equal(Of Object)(21.5F, batch.TagValues("Line1_Temp"))
            Assert.Equal(TagQuality.Good, batch.TagQualities("Line1_Count"))
            Assert.Equal(TagQuality.Good, batch.TagQualities("Line1_Temp"))
            Assert.Equal(TagQuality.Bad, batch.TagQualities("Line1_Missing"))
            Assert.Null(batch.TagValues("Line1_Missing"))

            ' Good reads mark the channel connected, so this write takes the shared-connection path.
            Assert.True(channel.IsConnected)
            Assert.True((Await writer.WriteTag("Line1_Count", -5, PlcDataType.DINT)).Success)
            Dim later As TagValueBatch = Nothing
            For i = 1 To 20
                later = NextBatch(batches)
                If Object.Equals(later.TagValues("Line1_Count"), -5) Then Exit For
            Next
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
        Dim cfg As New PlcConnectionConfig With {.IpAddress = "127.0.0.1", .Backplane = 1, .CpuSlot = 0}
        Dim channel As New PlcChannel(cfg)
        Dim manager As New PollingGroupManager(channel)
        Try
            Dim result = Await manager.AddTags(New List(Of TagRequest) From {
                New TagRequest("Line1 Count!", PlcDataType.DINT, 100),
                New TagRequest("Line1_Count", PlcDataType.DINT, 100)})
            Assert.Equal("InvalidSyntax", result.Invalid("Line1 Count!"))
            Assert.Equal(1, manager.BadTagCount)
            Assert.Equal(1, manager.PollingGroups.Values.Sum(Function(g) g.TagCount))
            Assert.NotNull(manager.PollingGroups.Values.Single().GetTagInfo("Line1_Count"))
        Finally
            manager.Dispose()
            channel.Dispose()
        End Try
    End Function

    Private Shared Function NextBatch(batches As BlockingCollection(Of TagValueBatch)) As TagValueBatch
        Dim batch As TagValueBatch = Nothing
        Assert.True(batches.TryTake(batch, 5000), "no batch within 5 s")
        Return batch
    End Function
End Class
