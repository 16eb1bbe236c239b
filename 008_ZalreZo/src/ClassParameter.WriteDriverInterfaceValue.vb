Imports System.Text

Partial Class ClassParameter

    ''' <summary>
    ''' Queues a write of Value to this parameter's driver interface. The queue item is read by
    ''' ClassDriverInterfacesAll (0 driver interface name, 1 payload for
    ''' ClassDriverInterfaceRuntime.UpdateWriteValues) and, when runtime stops or starts, by
    ''' OASRuntime (11 completion owed, 12 OPC UA write data, 14 to 16 write-tags result flag,
    ''' index and guid), so those elements are carried on the item as well as on the payload.
    ''' The payload carries 0 driver type name, 11 UseGuid, 12 OPC UA write data, 13 quality
    ''' delegate, 14 to 16 write-tags result, 17 and 18 the disabled-update delegate and its value,
    ''' plus the driver's own fields. Only Modbus and MQTT payloads are built; writes to other
    ''' driver types are logged and not queued.
    ''' </summary>
    ''' <param name="Quality">False when there is no value to write (Value is Nothing).</param>
    ''' <param name="InitialWrite">True when the value is written to a Modbus slave's memory at
    ''' start or from the retain file rather than by a client; such a write owes no completion.</param>
    Friend Sub WriteDriverInterfaceValue(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean, ByVal LockDriverInterfaceWriteQueue As Boolean, ByVal UseGuid As Boolean, ByVal OPCUAWriteData As ClassOPCUAWriteData, ByVal UseWriteTagsResult As Boolean, ByVal writeTagsIndex As Integer, ByVal writeTagsGuid As String, ByVal InitialWrite As Boolean)
        Try
            Dim DriverTypeName As String = ""
            If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(m_DriverInterface) Then
                DriverTypeName = DirectCast(DriverInterfaceManager.Instance.m_DriverInterfaces(m_DriverInterface), ClassDriverInterface).DriverTypeAsString
            End If

            Dim Payload(24) As Object
            Payload(0) = DriverTypeName
            Payload(11) = UseGuid
            Payload(12) = OPCUAWriteData
            Payload(13) = m_DelUpdateWriteQuality
            Payload(14) = UseWriteTagsResult
            Payload(15) = writeTagsIndex
            Payload(16) = writeTagsGuid
            Payload(17) = m_DelUpdateValueDriverDisabled
            Payload(18) = Value

            If DriverTypeName = DriverTypes.Modbus.ToString Then
                FillModbusWritePayload(Payload, Value)
            ElseIf DriverTypeName = DriverTypes.MQTT.ToString Then
                ' Read by ClassMQTTChannel_45.PublishRow.
                Payload(2) = MQTTTopic
                Payload(4) = MQTTIncludeTimeStamp
                Payload(5) = MQTTIncludeQuality
                Payload(6) = Value
                Payload(7) = TimeStamp
                Payload(8) = Quality
            Else
                If m_LogErrors Then LogError("ClassParameter: WriteDriverInterfaceValue: Tag: " & m_FullTagPathWithParameter & " Driver Interface " & m_DriverInterface & " (" & DriverTypeName & "): writes to this driver type are not queued.")
                Exit Sub
            End If

            Dim QueueItem(16) As Object
            QueueItem(0) = m_DriverInterface
            QueueItem(1) = Payload
            QueueItem(11) = UseGuid
            QueueItem(12) = OPCUAWriteData
            QueueItem(14) = UseWriteTagsResult
            QueueItem(15) = writeTagsIndex
            QueueItem(16) = writeTagsGuid

            If LockDriverInterfaceWriteQueue Then
                SyncLock DriverInterfaceManager.Instance.DriverInterfaceWriteQueue
                    DriverInterfaceManager.Instance.DriverInterfaceWriteQueue.Enqueue(QueueItem)
                End SyncLock
            Else
                DriverInterfaceManager.Instance.DriverInterfaceWriteQueue.Enqueue(QueueItem)
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameter: WriteDriverInterfaceValue: Main Exception: Tag: " & m_FullTagPathWithParameter & " Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Modbus fields: 1 device, 2 memory type, 3 address, 4 word count, 5 UInt16() words (a
    ''' Boolean for coils), 6 address is decremented by the runtime, 19 data type, 20 bit, 21 byte
    ''' swap, 22 word swap, 23 whole register last read, 24 bit value. Words are the inverse of the
    ''' decoding in DriverInterfaceValueUpdate.
    ''' </summary>
    Private Sub FillModbusWritePayload(ByVal Payload As Object(), ByVal Value As Object)
        Dim DataType As ClassParameterModbusTag.ModbusDataTypes = ModbusDataType
        Payload(1) = ModbusDeviceAddress
        Payload(2) = ModbusMemoryType
        Payload(3) = ModbusAddress
        Payload(6) = ModbusZeroBasedAddressing
        Payload(19) = DataType
        Payload(20) = ModbusBitPosition
        Payload(21) = ModbusByteSwap
        Payload(22) = ModbusWordSwap

        If ModbusMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus OrElse ModbusMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.InputStatus Then
            Payload(4) = 1
            Payload(5) = CBool(Value)
            Exit Sub
        End If

        Dim Words As UInt16()
        Select Case DataType
            Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit
                Words = {BitConverter.ToUInt16(BitConverter.GetBytes(CShort(Value)), 0)}
            Case ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger16Bit
                Words = {CUShort(Value)}
            Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger32Bit
                Words = WordsOf(BitConverter.GetBytes(CInt(Value)))
            Case ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger32Bit
                Words = WordsOf(BitConverter.GetBytes(CUInt(Value)))
            Case ClassParameterModbusTag.ModbusDataTypes.Float32Bit
                Words = WordsOf(BitConverter.GetBytes(CSng(Value)))
            Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger64Bit
                Words = WordsOf(BitConverter.GetBytes(CLng(Value)))
            Case ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger64Bit
                Words = WordsOf(BitConverter.GetBytes(CULng(Value)))
            Case ClassParameterModbusTag.ModbusDataTypes.Float64Bit
                Words = WordsOf(BitConverter.GetBytes(CDbl(Value)))
            Case ClassParameterModbusTag.ModbusDataTypes.StringType
                Dim WordCount As Integer = Math.Max(ModbusNumberOfWordsForString, 0)
                Dim Bytes(WordCount * 2 - 1) As Byte
                Dim Source As Byte() = Encoding.Default.GetBytes(CStr(Value))
                Array.Copy(Source, Bytes, Math.Min(Source.Length, Bytes.Length))
                ReDim Words(WordCount - 1)
                For I As Integer = 0 To WordCount - 1
                    If ModbusByteSwap Then
                        Words(I) = CUShort(Bytes(I * 2 + 1)) << 8 Or Bytes(I * 2)
                    Else
                        Words(I) = CUShort(Bytes(I * 2)) << 8 Or Bytes(I * 2 + 1)
                    End If
                Next
                If ModbusWordSwap Then SwapWordPairs(Words)
                Payload(4) = Words.Length
                Payload(5) = Words
                Exit Sub
            Case Else
                ' The AsBoolean types: the runtime sets bit 20 to the value at 24 in the whole
                ' register at 23 (as last read, swaps already undone) and swaps it itself.
                Dim BitType As ClassValueForBitWrite.IntegerTypes = ClassValueForBitWrite.IntegerTypes.A16Bit
                Dim WordCount As Integer = 1
                If DataType = ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean Then
                    BitType = ClassValueForBitWrite.IntegerTypes.A32Bit
                    WordCount = 2
                ElseIf DataType = ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean Then
                    BitType = ClassValueForBitWrite.IntegerTypes.A64Bit
                    WordCount = 4
                End If
                Dim Whole As Object = Nothing
                If localValueForBitWrite IsNot Nothing Then Whole = localValueForBitWrite.Value(BitType, m_DriverInterface, ModbusAddress)
                Dim WholeValue As UInt64 = If(Whole Is Nothing, 0UL, CULng(Whole))
                Dim Bit As UInt64 = 1UL << (ModbusBitPosition And (WordCount * 16 - 1))
                If CBool(Value) Then WholeValue = WholeValue Or Bit Else WholeValue = WholeValue And Not Bit
                Select Case WordCount
                    Case 1 : Payload(23) = CUShort(WholeValue)
                    Case 2 : Payload(23) = CUInt(WholeValue)
                    Case Else : Payload(23) = WholeValue
                End Select
                Payload(24) = CBool(Value)
                Payload(4) = WordCount
                Payload(5) = New UInt16(WordCount - 1) {}
                Exit Sub
        End Select

        ' Words are most significant first. Little-endian (64-bit only) reverses them, word swap
        ' exchanges each pair and byte swap exchanges the bytes of each word.
        If Words.Length = 4 AndAlso ModbusLittleEndian Then Array.Reverse(Words)
        If ModbusWordSwap Then SwapWordPairs(Words)
        If ModbusByteSwap Then
            For I As Integer = 0 To Words.Length - 1
                Words(I) = CUShort((Words(I) >> 8) Or ((Words(I) And &HFFUS) << 8))
            Next
        End If
        Payload(4) = Words.Length
        Payload(5) = Words
    End Sub

    ''' <summary>Host (little-endian) bytes to Modbus words, most significant word first.</summary>
    Private Shared Function WordsOf(ByVal HostBytes As Byte()) As UInt16()
        Dim Count As Integer = HostBytes.Length \ 2
        Dim Words(Count - 1) As UInt16
        For I As Integer = 0 To Count - 1
            Words(Count - 1 - I) = BitConverter.ToUInt16(HostBytes, I * 2)
        Next
        Return Words
    End Function

    Private Shared Sub SwapWordPairs(ByVal Words As UInt16())
        For I As Integer = 0 To Words.Length - 2 Step 2
            Dim Temp As UInt16 = Words(I)
            Words(I) = Words(I + 1)
            Words(I + 1) = Temp
        Next
    End Sub

End Class
