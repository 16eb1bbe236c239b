' Queues alarm row packets for writing and keeps the backlog bounded: each incoming packet is
' copied and enqueued under a lock on m_DataQueue, then, while the connection is open, the oldest
' packets beyond MaxPendingAlarmRows are removed. Removed rows are split into pieces of at most
' BufferFileRows rows and, when disk buffering is enabled, saved to .alb files; otherwise they are
' counted as dropped. A packet is an Object() whose header of m_NumberOfWriteHeaderRows elements
' holds its row count at index 4, followed by m_NumberOfAlarmFields values per row.
Imports System.Collections.Concurrent

Partial Friend Class ClassAlarmDBConn



    Friend Sub WriteValues(ByVal Values() As Object)

        Try

            If Values.GetLength(0) < 1 Then Exit Sub
            ' The queue gets its own array rather than the caller's; an empty array returns before
            ' anything is queued.
            Dim lData(Values.GetLength(0) - 1) As Object
            Values.CopyTo(lData, 0)

            SyncLock m_DataQueue
                m_DataQueue.Enqueue(lData)
            End SyncLock

            ' Trimming runs after each enqueue; any exception here or in the copy is swallowed
            ' without logging.
            TrimPendingRows()

        Catch ex As Exception

        End Try

    End Sub

    Private Sub TrimPendingRows()

        ' When the connection is not open, nothing is trimmed here.
        If m_ConnectionState = ConnectionStateTypes.Open Then

            Dim normalDropped As New List(Of Object())
            Dim droppedRows As Long = 0

            Dim bufferOK As Boolean
            SyncLock m_DataQueue
                Dim totalRows As Long = 0
                For Each p In m_DataQueue
                    totalRows += PacketRowCount(p)
                Next
                ' Rows of the partly written packet that are already committed no longer count as
                ' pending.
                totalRows -= m_PartialPacketRowsCommitted
                ' Oldest packets go first, but the last queued packet is always kept. Example:
                ' packets of 300, 200 and 100 rows, the first being the partial packet with 50
                ' committed, give 550 pending; with a limit of 400 the first is removed, 250 rows
                ' drop, 300 remain, and the loop stops.
                Do While totalRows > MaxPendingAlarmRows AndAlso m_DataQueue.Count > 1
                    Dim victim As Object = Nothing
                    If Not m_DataQueue.TryDequeue(victim) Then Exit Do
                    Dim rowsInPacket As Long = PacketRowCount(victim)
                    Dim firstRow As Integer = 0
                    ' Clearing the partial state keeps its committed rows from being counted again
                    ' or buffered.
                    If victim Is m_PartialPacket Then
                        firstRow = m_PartialPacketRowsCommitted
                        m_PartialPacket = Nothing
                        m_PartialPacketRowsCommitted = 0
                    End If
                    totalRows -= (rowsInPacket - firstRow)
                    droppedRows += (rowsInPacket - firstRow)
                    If rowsInPacket > firstRow Then
                        normalDropped.AddRange(SplitPacket(CType(victim, Object()), firstRow, BufferFileRows))
                    End If
                Loop
            End SyncLock

            ' File writing and logging happen outside the lock, so other threads can enqueue
            ' meanwhile.
            If droppedRows = 0 Then Exit Sub

            bufferOK = False
            If OASStoreAndForward.StoreDataLogBufferToDisk Then
                bufferOK = WriteBufferFiles(normalDropped)
            End If
            ' If buffering is off or any file write fails, all rows removed in this pass are
            ' counted as dropped.
            If bufferOK Then
                OASAlarmLog.AlarmLogRowsBuffered.Add(droppedRows)
            Else
                OASAlarmLog.AlarmLogRowsDropped.Add(droppedRows)
            End If
            m_BacklogRowsSinceLog += droppedRows
            ' Backlog messages go out at most once per 60 seconds; the count accumulates across
            ' passes until one is written.
            If m_LastBacklogLogUtc.AddSeconds(60) < DateTime.UtcNow Then
                m_LastBacklogLogUtc = DateTime.UtcNow
                OASLogs.LogSystemError(0, True, "AlarmLog", m_Name, "Backlog", 6,
                    "ClassAlarmDBConn: Alarm Logging Group " & m_Name & " cannot keep up with the alarm rate: " & m_BacklogRowsSinceLog.ToString & " alarm records were " & If(bufferOK, "moved to the disk buffer", "dropped") & " because more than " & MaxPendingAlarmRows.ToString & " were waiting to be written.", False, False, "")
                m_BacklogRowsSinceLog = 0
            End If
        End If
    End Sub

    Private Function SplitPacket(packet As Object(), firstRow As Integer, maxRows As Integer) As List(Of Object())
        Dim pieces As New List(Of Object())
        Dim totalRows As Integer = CInt(PacketRowCount(packet))
        Dim remaining As Integer = firstRow
        Do While remaining < totalRows
            ' Example: 250 rows from firstRow 50 with maxRows 80 gives pieces of 80, 80 and 40
            ' rows.
            Dim pieceRows As Integer = Math.Min(maxRows, totalRows - remaining)
            Dim piece(m_NumberOfWriteHeaderRows + pieceRows * m_NumberOfAlarmFields - 1) As Object
            Array.Copy(packet, 0, piece, 0, m_NumberOfWriteHeaderRows)
            ' Each piece reuses the packet header with only the row count at index 4 replaced.
            piece(4) = pieceRows
            Array.Copy(packet, m_NumberOfWriteHeaderRows + remaining * m_NumberOfAlarmFields, piece, m_NumberOfWriteHeaderRows, pieceRows * m_NumberOfAlarmFields)
            pieces.Add(piece)
            remaining += pieceRows
        Loop
        Return pieces
    End Function

    Private Function WriteBufferFiles(packets As List(Of Object())) As Boolean

        Dim packetsWritten As Integer = 0
        Try
            Dim BufferFolder As String = OASStoreAndForward.StoreDataLogBufferPathToUse
            Dim packetsInFile As New List(Of Object)
            Dim packetRowsInFile As Long = 0
            For k As Integer = 0 To packets.Count - 1
                packetsInFile.Add(packets(k))
                packetRowsInFile += PacketRowCount(packets(k))
                ' A file can hold more than BufferFileRows rows when its last packet overshoots;
                ' an empty list writes no file and returns True.
                If packetRowsInFile >= BufferFileRows OrElse k = packets.Count - 1 Then
                    Dim baseFileName As String = "AlarmLog_" & m_Name & "_AlarmLog" & Date.UtcNow.ToString("yyyyMMddHHmmssfff")
                    Dim fileIndex As Integer = 0
                    ' A name clash adds a four-digit suffix such as _0001, counting up until the
                    ' path is free.
                    Do While IO.File.Exists(BufferFolder & baseFileName & If(fileIndex = 0, "", "_" & fileIndex.ToString("D4")) & ".alb")
                        fileIndex += 1
                    Loop
                    baseFileName = baseFileName & If(fileIndex = 0, "", "_" & fileIndex.ToString("D4")) & ".alb"
                    IO.File.WriteAllBytes(BufferFolder & baseFileName, ClassByteConvert.ToByte(packetsInFile.ToArray))
                    BufferredFileNames.Add(BufferFolder & baseFileName)
                    packetsInFile.Clear()
                    packetRowsInFile = 0
                    packetsWritten = k + 1
                End If
            Next
            WriteBufferFiles = True
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBConn: WriteBufferFiles: " & m_Name & " Exception: " & ex.Message)
            End If
            ' Only the packets that are not in a written file stay in the list.
            packets.RemoveRange(0, packetsWritten)
            WriteBufferFiles = False
        End Try

    End Function

    Private Function PacketRowCount(packet As Object) As Long

        Dim data = TryCast(packet, Object())
        ' Anything that is not an Object() with a full header, or whose index 4 does not convert
        ' to Long, counts as zero rows.
        If data Is Nothing OrElse data.Length < m_NumberOfWriteHeaderRows Then
            Return 0
        End If
        Try
            Return CLng(data(4))
        Catch ex As Exception
            Return 0
        End Try

    End Function

    Friend Sub SetWriteValues(ByVal ArrayOfRawObjects() As Object)

        Try

            If ArrayOfRawObjects Is Nothing Then Exit Sub
            Dim NumberOfRows As Integer = ArrayOfRawObjects.GetLength(0)
            If NumberOfRows < 1 Then Exit Sub

            Dim RowCounter As Integer
            Dim Values() As Object

            For RowCounter = 0 To (NumberOfRows - 1)

                ' A row that is not an Object() throws, which stops the remaining rows and skips
                ' ProcessValues.
                Values = CType(ArrayOfRawObjects(RowCounter), Object())
                WriteValues(Values)

            Next

            ' ProcessValues is called once after all rows are queued, not per row.
            ProcessValues(False)

        Catch ex As Exception

            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDBConn: SetWriteValues: Main Exception: " & ex.Message)

        End Try

    End Sub

End Class
