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
    ''' plus the driver's own fields, in the slots the driver type's reader takes them from. Driver
    ''' types whose runtime writes nothing (MTConnect) are logged and not queued.
    ''' </summary>
    ''' <param name="Quality">False when there is no value to write (Value is Nothing).</param>
    ''' <param name="InitialWrite">True when the value is written to a Modbus slave's memory at
    ''' start or from the retain file rather than by a client; such a write owes no completion.</param>
    Friend Sub WriteDriverInterfaceValue(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean, ByVal LockDriverInterfaceWriteQueue As Boolean, ByVal UseGuid As Boolean, ByVal OPCUAWriteData As ClassOPCUAWriteData, ByVal UseWriteTagsResult As Boolean, ByVal writeTagsIndex As Integer, ByVal writeTagsGuid As String, ByVal InitialWrite As Boolean)
        Try
            Dim DriverTypeName As String = ""
            Dim RuntimeName As String = m_DriverInterface
            If m_ParameterSource = ParameterSourceType.GPIO Then
                ' GPIO tags are all served by the one runtime the engine makes for them.
                RuntimeName = "GPIO_Driver_X"
                DriverTypeName = DriverTypes.GPIO.ToString
            ElseIf DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(m_DriverInterface) Then
                DriverTypeName = DirectCast(DriverInterfaceManager.Instance.m_DriverInterfaces(m_DriverInterface), ClassDriverInterface).DriverTypeAsString
                ' A custom driver's interface type is "UDI <driver name>"; its runtime's type is UDI.
                If DriverTypeName.StartsWith("UDI") Then DriverTypeName = DriverTypes.UDI.ToString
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

            Select Case DriverTypeName
                Case DriverTypes.Modbus.ToString
                    FillModbusWritePayload(Payload, Value)
                Case DriverTypes.ABLogix.ToString, DriverTypes.ABClassic.ToString, DriverTypes.Siemens.ToString
                    ' Read by ClassAutomatedSolutionsChannel's timer routine.
                    Payload(2) = If(DriverTypeName = DriverTypes.Siemens.ToString, SiemensAddress, ABLogixAddress)
                    Payload(4) = Value
                Case DriverTypes.ABSmart.ToString
                    ' Read by ClassABSmartChannel's timer routine; no data type means AUTO.
                    Payload(2) = ABLogixAddress
                    Payload(4) = Value
                    If ABLogixDataType <> ClassOASProperties.ABLogixDataTypes.AUTO Then Payload(5) = DataType
                Case DriverTypes.SNMP.ToString
                    ' Read by ClassSNMPChannel.ProcessWrites.
                    Payload(2) = SNMPOid
                    Payload(3) = SNMPWriteType
                    Payload(4) = Value
                Case DriverTypes.Database.ToString
                    ' Read by ClassDatabaseDriver's timer routine.
                    Payload(2) = TableNameToUse(False)
                    Payload(3) = FieldName
                    Payload(4) = FieldDataType
                    Payload(5) = WhereStringToUse(False)
                    Payload(6) = OrderByStringToUse(False)
                    Payload(7) = Value
                Case DriverTypes.BACnet.ToString
                    ' Read by BACnetDriver.DriverInterface.WriteValue: the tag's device, object type and
                    ' instance, property, array index and priority one slot up from its read details.
                    Array.Copy(BACnetDriverInterfaceTagDetails(False), 1, Payload, 2, 6)
                    Payload(1) = m_FullTagPathWithParameter
                    Payload(8) = BACnet_ReleaseAfter
                Case DriverTypes.CANBus.ToString
                    Payload(1) = CANBusBlockNumber
                    Payload(2) = CANBusIndex
                    Payload(3) = CBool(Value)
                Case DriverTypes.GPIO.ToString
                    ' Read by PiInterface's timer routine.
                    Payload(2) = BCMPin
                    Payload(3) = PinMode
                    Payload(4) = Value
                Case DriverTypes.OPCUA.ToString
                    ' Read by ClassDriverInterfaceOPCUAMaster and ClassDriverInterfaceOPCUA.
                    Payload(1) = m_DriverInterface
                    Payload(2) = OPCUANodeID
                    Payload(3) = OPCUANamespace
                    Payload(4) = OPCUAIdType
                    Payload(5) = Value
                    Payload(6) = ClassOASProperties.DriverWriteType.Write
                Case DriverTypes.MQTT.ToString
                    ' Read by ClassMQTTChannel_45.PublishRow, in the row ClassParameter's target
                    ' writes queue.
                    FillPublishPayload(Payload, MQTTTopic, MQTTIncludeTimeStamp, MQTTIncludeQuality, Value, TimeStamp, Quality)
                    Payload(3) = CInt(MQTTQoS)
                Case DriverTypes.AWSIoTGateway.ToString
                    ' Read by ClassAWSIoTGatewayChannel_45's timer routine.
                    FillPublishPayload(Payload, AWSIoTGatewayTopic, AWSIoTGatewayIncludeTimeStamp, AWSIoTGatewayIncludeQuality, Value, TimeStamp, Quality)
                Case DriverTypes.SparkplugB.ToString
                    ' A command (NCMD, or DCMD for a device) to the edge node the tag reads from; the
                    ' alias is looked up under its group/edge node[/device] key.
                    Dim Device As String = If(SpBClientDeviceID = "", "", "/" & SpBClientDeviceID)
                    Payload(2) = "spBv1.0/" & SpBClientGroupID & If(Device = "", "/NCMD/", "/DCMD/") & SpBClientEdgeNodeID & Device
                    Payload(3) = SpBClientMetricName
                    Payload(5) = Value
                    Payload(6) = TimeStamp
                    Payload(7) = Quality
                    Payload(8) = GetSpBDataType()
                    Payload(9) = SpBClientGroupID & "/" & SpBClientEdgeNodeID & Device
                Case DriverTypes.Kafka.ToString
                    ' Read by ClassKafkaChannel_45's timer routine.
                    Payload(1) = m_DriverInterface
                    Payload(2) = KafkaTopic
                    Payload(3) = Value
                Case DriverTypes.AzureIoT.ToString
                    ' Read by ClassAzureIoT_45's timer routine, in the row OASTarget queues.
                    Payload(1) = m_DriverInterface
                    Payload(2) = Value
                    Payload(3) = Quality
                    Payload(4) = DataType.ToString
                    Payload(5) = TimeStamp
                    Payload(6) = False
                    Payload(7) = m_FullTagPath
                Case DriverTypes.UDI.ToString
                    ' Sent on to the custom driver's WriteValues through its ClassUDIHolder.
                    Payload(2) = m_FullTagPathWithParameter
                    Payload(3) = Value
                    Payload(4) = UDIPropertyList()
                Case DriverTypes.oBIX.ToString
                    Payload(2) = m_FullTagPathWithParameter
                    Payload(3) = oBIXDriver.ObixTagDetails.ForWrite(Me, Value)
                Case Else
                    If m_LogErrors Then LogError("ClassParameter: WriteDriverInterfaceValue: Tag: " & m_FullTagPathWithParameter & " Driver Interface " & m_DriverInterface & " (" & DriverTypeName & "): writes to this driver type are not queued.")
                    Exit Sub
            End Select

            Dim QueueItem(16) As Object
            QueueItem(0) = RuntimeName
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
                Words(I) = (Words(I) >> 8) Or ((Words(I) And &HFFUS) << 8)
            Next
        End If
        Payload(4) = Words.Length
        Payload(5) = Words
    End Sub

    ''' <summary>MQTT and AWS IoT rows: 1 driver interface, 2 topic, 4 and 5 include time stamp and quality, 6 value, 7 time, 8 quality.</summary>
    Private Sub FillPublishPayload(ByVal Payload As Object(), ByVal Topic As String, ByVal IncludeTimeStamp As Boolean, ByVal IncludeQuality As Boolean, ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean)
        Payload(1) = m_DriverInterface
        Payload(2) = Topic
        Payload(4) = IncludeTimeStamp
        Payload(5) = IncludeQuality
        Payload(6) = Value
        Payload(7) = TimeStamp
        Payload(8) = Quality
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
