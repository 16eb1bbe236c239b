' Drains the queued tag writes on one driver timer step and sends each write through the running
' driver's protocol. Each write is reported through an OPC UA completion callback, a write-tags
' result and a quality delegate. Each dequeued item is an array of tag objects whose fixed element
' positions carry the driver name, addressing, the value and those three reporting hooks. Two
' early exits come first: a disabled interface completes writes as good, and simulated connections
' reject them. Modbus tags are merged into contiguous packets sent through WriteModbusValues,
' after same-register boolean bits are packed into one word. UDI, MQTT, Sparkplug B, Kafka and
' oBIX writes are gathered in the loop and sent as one batch after it.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Thread
Imports System.Xml.Serialization
Imports Microsoft.Azure.Devices.Client
Imports NormeTra.UaClient
Imports NormeTra.UaServer
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports System.Text
Imports M2Mqtt.Messages
Imports MTConnect.Devices
Imports MTConnect.Clients
Imports NormeTra.UaBase
Imports System.Threading.Timer
Imports System.Math
Imports Google.Protobuf
Imports System.Collections.Concurrent
Imports Confluent.Kafka
Imports Microsoft

Partial Public Class ClassDriverInterfaceRuntime

#Region "Driver Interface Timer Step Write Values"

    ''' <summary>
    ''' Runs as one timer step and uses the shared DriverRuntimeState for step tracking, Modbus
    ''' packet limits, Modbus logging and the set of devices whose last poll must be reset. Element
    ''' positions in the tag objects are fixed by whatever builds the queued arrays. The code reads
    ''' 0 as the driver name, 11 to 16 as the reporting hooks and other positions per driver. Any
    ''' change to that layout must be matched in every branch here.
    ''' </summary>
    Private Sub TimerStep_WriteValues(state As DriverRuntimeState)
        'Write Values

        If Not m_WriteValuesAvailable Then Exit Sub

        ' StepNumber records how far the step got: 32 while writes are processed, 43 while a UDI
        ' tag is collected and 33 just before the UDI batch is sent.
        state.StepNumber = 32

        ' The flag is cleared before the queue is drained, so the next timer step only enters this
        ' code after something sets the flag again.
        m_WriteValuesAvailable = False

        Dim tempObjectList As New List(Of Object)
        Dim tempObject As Object()
        ' TryDequeue takes items one at a time until the concurrent queue is empty. Each item is
        ' itself an array of tag objects, so the loops below walk the batches in queue order and
        ' then each batch in array order.
        While (m_WriteValuesQueue.TryDequeue(tempObject))
            tempObjectList.Add(tempObject)
        End While

        Dim ListOfTagObjects() As Object = tempObjectList.ToArray

        ' With nothing dequeued there is nothing to send or report, and none of the per-driver
        ' state below is touched.
        If ListOfTagObjects.Length <= 0 Then Exit Sub

        'Optimized Modbus Code
        Dim DeviceNumInt As Integer = 0

        ' The tag object currently being handled; every branch reads it by element index, so it is
        ' reassigned at the top of each inner loop pass.
        Dim OptimizeTagObject As Object()
        ' FirstWrite marks that no Modbus packet header has been taken yet. OptimizeWrite is
        ' cleared for each Modbus tag and set when that tag cannot join the pending packet, which
        ' forces a flush before the tag is added.
        Dim FirstWrite As Boolean = True
        Dim OptimizeWrite As Boolean
        ' The pending Modbus packet. ListVarAsModbusBufferOutput holds the values to write from
        ' groupOfWrites_StartAddress onward. The next three lists hold one entry per contributing
        ' tag: the update flag, the ClassOPCUAWriteData and the quality delegate. Those three stay
        ' index-aligned with each other but not with the value list, because several bit tags can
        ' share one word.
        Dim ListVarAsModbusBufferOutput As New List(Of Object)
        Dim ListMultiplexOut As New List(Of Object)
        Dim ListUpdateValueDelegateOut As New List(Of Object)
        Dim ListUpdateQualityDelegateOut As New List(Of Object)
        ' Set for every Modbus tag handled while ProcessData is True, so the pending packet gets
        ' its final WriteModbusValues call after the loop.
        Dim WriteListFlush As Boolean = False

        ' Starts unlimited and, for a master, is narrowed to the smallest element 4 count seen in
        ' the current packet. Counts of 10 and then 4 leave a limit of 4, so a register tag that
        ' would take the packet past 4 values starts a new packet instead.
        state.LocalModbusMaxPerPacketToUse = Integer.MaxValue

        'Modbus Multiple Write
        Dim tempDeviceNumber As Integer
        ' Fields of the current Modbus tag, refilled from the tag object on every pass and
        ' compared against the groupOfWrites_ fields to decide packing and flushing.
        Dim tempMemoryType As ClassParameterModbusTag.ModbusMemoryTypes
        Dim tempDataType As ClassParameterModbusTag.ModbusDataTypes
        Dim tempIsBigEndian As Boolean
        Dim tempIsLittleEndian As Boolean
        Dim tempStartAddress As Integer
        Dim tempCount As Integer
        Dim tempIsBoolean As Boolean
        Dim buffer As UInt16()

        ' While groupOfWrites_isActive is True, consecutive boolean tags aimed at one register are
        ' folded into one 16, 32 or 64 bit value held in varAsShort, varAsLong or varLongAsLong.
        ' That value is only turned into words when the run ends. DeviceNumber, MemoryType and
        ' StartAddress form the pending packet's header. DataType and the endian flags describe
        ' the open bit run. LastStartAddress and LastDataType hold the previous tag's address and
        ' type.
        Dim groupOfWrites_isActive As Boolean = False
        Dim groupOfWrites_varAsShort As UInt16
        Dim groupOfWrites_varAsLong As UInt32
        Dim groupOfWrites_varLongAsLong As UInt64
        Dim groupOfWrites_DeviceNumber As Integer
        Dim groupOfWrites_MemoryType As ClassParameterModbusTag.ModbusMemoryTypes
        Dim groupOfWrites_DataType As ClassParameterModbusTag.ModbusDataTypes
        Dim groupOfWrites_IsLittleEndian As Boolean
        Dim groupOfWrites_IsBigEndian As Boolean
        Dim groupOfWrites_StartAddress As Integer
        Dim groupOfWrites_LastStartAddress As Integer
        Dim groupOfWrites_LastDataType As ClassParameterModbusTag.ModbusDataTypes

        ' UDI writes are gathered into three parallel lists, one entry per tag, and sent in a
        ' single SetUDIHolderValue call after the loop.
        Dim UDITagNames As New List(Of String)
        Dim UDITagObjects As New List(Of Object)
        Dim UDI_StringPropertyArray As New List(Of BrilaRel.Array_of_UDI_Property)
        ' MQTT and Sparkplug B entries are stored flat, nine per tag, and regrouped into
        ' nine-element arrays before MQTT_WriteValue. Kafka stores four entries per tag, and oBIX
        ' keeps each whole tag object.
        Dim ListMQTTWriteValues As New List(Of Object)
        Dim ListKafkaWriteValues As New List(Of Object)
        Dim ListOBIXWriteValues As New List(Of Object())

        'Sparkplug
        Dim tempPackageTypeC As String

        ' Scratch values for building one Sparkplug B metric; they are overwritten for every
        ' Sparkplug B tag.
        Dim tempDeviceName As String
        Dim tempTimeStamp As Date
        Dim tempIsNull As Boolean
        Dim tempDatatypeUInt As UInt32

        ' A disabled interface set to show good quality completes every queued write as if it
        ' succeeded, with nothing sent. OPC UA callbacks and write-tags results get Good, and
        ' element 17's update delegate is called with element 18, this step's update time and
        ' True. The step then exits, so the Modbus packing and batch sends below never run.
        If m_EnableToUse = False And m_GoodQualityWhenDisabled Then
            'change values here
            UpdateWriteQuality(True)

            For Each Item As Object() In ListOfTagObjects
                For Each Item2 In Item

                    OptimizeTagObject = Item2

                    ' Each tag has its own Try, so an exception while completing one tag skips
                    ' only that tag's remaining steps and the rest of the batch is still
                    ' completed.
                    Try
                        ' Element 11 flags that element 12 carries an OPC UA write. When its
                        ' okToUse is set, the transaction's callback is invoked with the operation
                        ' handle, the callback data and a status code. The same pattern recurs in
                        ' every branch below with different codes, and any exception from the
                        ' callback is swallowed so the other reporting steps still run.
                        If OptimizeTagObject(11) Then
                            Try
                                Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                If tempwriteValuesObject.okToUse Then
                                    CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                                End If
                            Catch

                            End Try
                        End If

                        ' Element 14 flags that the write came from a write-tags request. Elements
                        ' 15 and 16 carry its index and GUID, under which SetWriteTagsResult
                        ' records the outcome.
                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                        If writeTagsResult Then 'check writeTagsResult
                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                            SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, StatusCodes.Good)
                        End If

                        CType(OptimizeTagObject(17), DelegateUpdateValueDisabled).Invoke(OptimizeTagObject(18), state.CurrentTimeForUpdates, True)
                    Catch ex As Exception

                    End Try

                Next
            Next

            Exit Sub

        ElseIf (m_Connection = ConnectionTypes.Simulation) And
           (m_Driver = DriverTypes.ABClassic Or
            m_Driver = DriverTypes.ABLogix Or
            m_Driver = DriverTypes.ABSmart Or
            m_Driver = DriverTypes.AWSIoTGateway Or
            m_Driver = DriverTypes.MQTT Or
            m_Driver = DriverTypes.SparkplugB Or
            m_Driver = DriverTypes.Kafka Or
            m_Driver = DriverTypes.Siemens) Then

            ' Simulated connections for these drivers accept no writes. Each queued tag gets
            ' BadNotWritable on its OPC UA callback, code 24 as its write-tags result and a False
            ' quality update. The step then exits with nothing sent.
            For Each Item As Object() In ListOfTagObjects
                For Each Item2 In Item

                    OptimizeTagObject = Item2

                    If OptimizeTagObject(11) Then
                        Try
                            Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                            If tempwriteValuesObject.okToUse Then
                                CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.BadNotWritable, False)
                            End If
                        Catch

                        End Try
                    End If

                    Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                    If writeTagsResult Then 'check writeTagsResult
                        Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                        Dim writeTagsGuid As String = OptimizeTagObject(16)

                        SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, 24)
                    End If

                    Try
                        CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(False)
                    Catch

                    End Try

                Next
            Next

            Exit Sub
        End If

        ' Main pass: a tag whose driver matches goes through at most one driver branch below,
        ' because each branch tests a different DriverTypes value. Batched drivers only collect
        ' entries here and are sent after the loop.
        For Each Item As Object() In ListOfTagObjects

            For Each Item2 In Item

                OptimizeTagObject = Item2

                ' Element 0 must equal the enum text of the running driver, for example "Modbus"
                ' when m_Driver is DriverTypes.Modbus. A tag built for any other driver falls to
                ' the final Else and is failed with BadNoCommunication, write-tags code 25 and
                ' quality False.
                If CStr(OptimizeTagObject(0)) = m_Driver.ToString Then
                    OptimizeWrite = False

                    If m_Driver = DriverTypes.Modbus Then

                        ' Without ProcessData the tag is failed at the Else below rather than
                        ' packed. It gets BadNoCommunication, write-tags code 23 and quality
                        ' False, and since it was already dequeued it is not retried later.
                        If state.ProcessData Then

                            '1 - Device Number
                            tempDeviceNumber = OptimizeTagObject(1)
                            '2 - Memory Type
                            tempMemoryType = OptimizeTagObject(2)
                            ' Elements 19, 21 and 22 give the data type and endian flags. They
                            ' matter only for the boolean types, whose packed word is reordered by
                            ' these flags before it is split into registers.
                            tempDataType = OptimizeTagObject(19)
                            tempIsBigEndian = OptimizeTagObject(21)
                            tempIsLittleEndian = OptimizeTagObject(22)
                            '3 - Start Address
                            tempStartAddress = OptimizeTagObject(3)
                            '6 - Is 1 Based
                            Dim Is1Based As Boolean = OptimizeTagObject(6)

                            ' Only the three AsBoolean types write a single bit inside a wider
                            ' register. Their tags are merged with neighbouring tags at the same
                            ' address instead of contributing words of their own.
                            tempIsBoolean = (tempDataType = ClassParameterModbusTag.ModbusDataTypes.Integer16BitAsBoolean Or
                                             tempDataType = ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean Or
                                             tempDataType = ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean)

                            'adustment
                            If Is1Based Then tempStartAddress -= 1

                            '4 - Count
                            tempCount = OptimizeTagObject(4)

                            ' The Enron cap also lowers the packet limit below, because a master's
                            ' limit follows the smallest count seen.
                            If state.LocalIsEnron Then
                                If tempMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister OrElse tempMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.InputRegister Then
                                    If tempCount > 61 Then
                                        tempCount = 61 ' Hardcode the Enron memory type to 61 maximum
                                    End If
                                End If
                            End If

                            ' A slave has no packet limit, so its packets split only on device or
                            ' memory type changes, address gaps, or registers with multiple write
                            ' turned off. A master keeps the smallest count of the current packet.
                            If m_ModbusType = ModbusTypes.Slave Then
                                state.LocalModbusMaxPerPacketToUse = Integer.MaxValue
                            Else
                                If tempCount < state.LocalModbusMaxPerPacketToUse Then state.LocalModbusMaxPerPacketToUse = tempCount
                            End If

                            ' Closes a running bit group when this tag no longer targets the same
                            ' register, that is when device, memory type, address or data type
                            ' differ from the previous tag. The closing words are appended before
                            ' the flush decision below, so the contiguity check counts them and a
                            ' flush writes them.
                            If groupOfWrites_isActive = True Then
                                Dim EndGroupOfWrites As Boolean = False

                                If (tempDeviceNumber <> groupOfWrites_DeviceNumber OrElse tempMemoryType <> groupOfWrites_MemoryType OrElse tempStartAddress <> groupOfWrites_LastStartAddress OrElse tempDataType <> groupOfWrites_LastDataType) Then
                                    EndGroupOfWrites = True
                                End If

                                If EndGroupOfWrites = True Then
                                    groupOfWrites_isActive = False
                                    Dim bufferStringArray(0) As UInt16

                                    ' The packed value is split into 16-bit words, most
                                    ' significant first, after optional reordering by the endian
                                    ' flags. A 16-bit value only has its two bytes swapped, and
                                    ' only when big-endian is set; 0x1234 becomes 0x3412.
                                    Select Case groupOfWrites_DataType
                                        Case ClassParameterModbusTag.ModbusDataTypes.Integer16BitAsBoolean
                                            If (groupOfWrites_IsBigEndian) Then
                                                Dim tempBuffer() As Byte = BitConverter.GetBytes(groupOfWrites_varAsShort)
                                                groupOfWrites_varAsShort = BitConverter.ToUInt16(New Byte() {tempBuffer(1), tempBuffer(0)}, 0)
                                            End If

                                            ReDim bufferStringArray(0)
                                            bufferStringArray(0) = groupOfWrites_varAsShort

                                        Case ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean
                                            ' BitConverter uses host byte order, little-endian on
                                            ' common platforms, which these traces assume. For
                                            ' 0x11223344 the words written are [0x1122, 0x3344]
                                            ' with neither flag, and [0x4433, 0x2211] with both
                                            ' flags (byte swap). Little-endian alone gives
                                            ' [0x3344, 0x1122] (word swap), and big-endian alone
                                            ' gives [0x2211, 0x4433] (pair swap).
                                            If (groupOfWrites_IsBigEndian Or groupOfWrites_IsLittleEndian) Then
                                                Dim tempBuffer() As Byte = BitConverter.GetBytes(groupOfWrites_varAsLong)
                                                Dim tempBuff As Byte() = New Byte(4) {}

                                                If groupOfWrites_IsLittleEndian Then
                                                    If (groupOfWrites_IsBigEndian) Then
                                                        'Byte Swap

                                                        tempBuff(0) = tempBuffer(3)
                                                        tempBuff(1) = tempBuffer(2)
                                                        tempBuff(2) = tempBuffer(1)
                                                        tempBuff(3) = tempBuffer(0)
                                                    Else
                                                        'Word Swap

                                                        tempBuff(0) = tempBuffer(2)
                                                        tempBuff(1) = tempBuffer(3)
                                                        tempBuff(2) = tempBuffer(0)
                                                        tempBuff(3) = tempBuffer(1)
                                                    End If
                                                ElseIf groupOfWrites_IsBigEndian Then
                                                    'Switch pairs

                                                    tempBuff(0) = tempBuffer(1)
                                                    tempBuff(1) = tempBuffer(0)
                                                    tempBuff(2) = tempBuffer(3)
                                                    tempBuff(3) = tempBuffer(2)

                                                End If

                                                groupOfWrites_varAsLong = BitConverter.ToUInt32(tempBuff, 0)
                                            End If

                                            ' In little-endian host order the bytes from offset 2
                                            ' are the high word, so it is placed first in the
                                            ' register list.
                                            Dim tempBuffer2() As Byte = BitConverter.GetBytes(groupOfWrites_varAsLong)
                                            ReDim bufferStringArray(1)
                                            bufferStringArray(0) = (CType(BitConverter.ToUInt16(tempBuffer2, 2), UInt16))
                                            bufferStringArray(1) = (CType(BitConverter.ToUInt16(tempBuffer2, 0), UInt16))

                                        Case ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean
                                            ' The same three reorderings are applied to each
                                            ' 32-bit half. For 0x1122334455667788 the words are
                                            ' [0x1122, 0x3344, 0x5566, 0x7788] with neither flag,
                                            ' and [0x4433, 0x2211, 0x8877, 0x6655] with byte swap.
                                            ' Word swap gives [0x3344, 0x1122, 0x7788, 0x5566],
                                            ' and pair swap gives [0x2211, 0x4433, 0x6655,
                                            ' 0x8877].
                                            If (groupOfWrites_IsBigEndian Or groupOfWrites_IsLittleEndian) Then
                                                Dim tempBuffer() As Byte = BitConverter.GetBytes(groupOfWrites_varLongAsLong)
                                                Dim tempBuff As Byte() = New Byte(8) {}

                                                If groupOfWrites_IsLittleEndian Then
                                                    If groupOfWrites_IsBigEndian Then
                                                        'Byte Swap

                                                        tempBuff(0) = tempBuffer(3)
                                                        tempBuff(1) = tempBuffer(2)
                                                        tempBuff(2) = tempBuffer(1)
                                                        tempBuff(3) = tempBuffer(0)
                                                        tempBuff(4) = tempBuffer(7)
                                                        tempBuff(5) = tempBuffer(6)
                                                        tempBuff(6) = tempBuffer(5)
                                                        tempBuff(7) = tempBuffer(4)
                                                    Else
                                                        'Word Swap

                                                        tempBuff(0) = tempBuffer(2)
                                                        tempBuff(1) = tempBuffer(3)
                                                        tempBuff(2) = tempBuffer(0)
                                                        tempBuff(3) = tempBuffer(1)
                                                        tempBuff(4) = tempBuffer(6)
                                                        tempBuff(5) = tempBuffer(7)
                                                        tempBuff(6) = tempBuffer(4)
                                                        tempBuff(7) = tempBuffer(5)
                                                    End If
                                                ElseIf groupOfWrites_IsBigEndian Then
                                                    'Switch Pairs

                                                    tempBuff(0) = tempBuffer(1)
                                                    tempBuff(1) = tempBuffer(0)
                                                    tempBuff(2) = tempBuffer(3)
                                                    tempBuff(3) = tempBuffer(2)
                                                    tempBuff(4) = tempBuffer(5)
                                                    tempBuff(5) = tempBuffer(4)
                                                    tempBuff(6) = tempBuffer(7)
                                                    tempBuff(7) = tempBuffer(6)
                                                End If

                                                groupOfWrites_varLongAsLong = BitConverter.ToUInt64(tempBuff, 0)
                                            End If

                                            Dim tempBuffer2() As Byte = BitConverter.GetBytes(groupOfWrites_varLongAsLong)
                                            ReDim bufferStringArray(3)
                                            ' Offsets 6, 4, 2 and 0 take the words from most to
                                            ' least significant, so the registers are filled high
                                            ' word first.
                                            bufferStringArray(0) = (CType(BitConverter.ToUInt16(tempBuffer2, 6), UInt16))
                                            bufferStringArray(1) = (CType(BitConverter.ToUInt16(tempBuffer2, 4), UInt16))
                                            bufferStringArray(2) = (CType(BitConverter.ToUInt16(tempBuffer2, 2), UInt16))
                                            bufferStringArray(3) = (CType(BitConverter.ToUInt16(tempBuffer2, 0), UInt16))

                                    End Select

                                    ' Enron packets carry 32-bit registers, so words are paired
                                    ' into UInt32 values with the first word as the high half;
                                    ' [0x1122, 0x3344] becomes 0x11223344. An odd count is padded
                                    ' with a zero word, so [a, b, c] yields a<<16 or b, then
                                    ' c<<16. A lone word keeps its value in the low half, so
                                    ' 0x1234 stays 0x00001234.
                                    If state.LocalIsEnron Then

                                        Dim bufferArray As UInt32()

                                        If bufferStringArray.GetLength(0) = 1 Then
                                            ReDim bufferArray(0)
                                            bufferArray(0) = bufferStringArray(0)
                                        Else
                                            'this is now a list of UInt16 words
                                            Dim numberOfWords As Integer = bufferStringArray.GetLength(0)
                                            If numberOfWords Mod 2 > 0 Then
                                                numberOfWords += 1
                                                ' ReDim Preserve allocates a longer array and copies
                                                ' the words, so the zero padding lands in the new
                                                ' last slot.
                                                ReDim Preserve bufferStringArray(numberOfWords - 1)
                                            End If

                                            'number of long values
                                            Dim TotalNumberOfLongVars As Integer = CInt(numberOfWords / 2)
                                            ReDim bufferArray(TotalNumberOfLongVars - 1)


                                            Dim byteArray1() As Byte
                                            Dim byteArray2() As Byte
                                            For varCount = 0 To TotalNumberOfLongVars - 1
                                                byteArray1 = BitConverter.GetBytes(CType(bufferStringArray(varCount * 2), UInt16))
                                                byteArray2 = BitConverter.GetBytes(CType(bufferStringArray((varCount * 2) + 1), UInt16))

                                                Dim tempArray As Byte() = New Byte(3) {}
                                                tempArray(0) = byteArray2(0)
                                                tempArray(1) = byteArray2(1)
                                                tempArray(2) = byteArray1(0)
                                                tempArray(3) = byteArray1(1)

                                                bufferArray(varCount) = BitConverter.ToUInt32(tempArray, 0)
                                            Next

                                        End If

                                        For Each tempUint32 As UInt32 In bufferArray
                                            ListVarAsModbusBufferOutput.Add(tempUint32)
                                        Next

                                    Else

                                        For Each tempUInt16 As UInt16 In bufferStringArray
                                            ListVarAsModbusBufferOutput.Add(tempUInt16)
                                        Next

                                    End If

                                End If

                            End If

                            ' The first processed Modbus tag becomes the packet header without any
                            ' flush, whatever its address or type.
                            If FirstWrite Then
                                FirstWrite = False
                                groupOfWrites_DeviceNumber = tempDeviceNumber
                                groupOfWrites_MemoryType = tempMemoryType
                                groupOfWrites_DataType = tempDataType
                                groupOfWrites_IsBigEndian = tempIsBigEndian
                                groupOfWrites_IsLittleEndian = tempIsLittleEndian
                                groupOfWrites_StartAddress = tempStartAddress
                            ElseIf tempDeviceNumber = groupOfWrites_DeviceNumber And tempMemoryType = groupOfWrites_MemoryType Then
                                ' A tag that is only another bit of the register the previous tag
                                ' used adds no new word, so it skips the contiguity and size
                                ' checks and stays in the packet. A non-boolean tag at the same
                                ' address as the previous one counts as new. Such a duplicate
                                ' fails the contiguity check and goes into a packet of its own.
                                If tempStartAddress <> groupOfWrites_LastStartAddress OrElse tempDataType <> groupOfWrites_LastDataType OrElse Not tempIsBoolean Then
                                    ' A tag joins only if it starts right after the values already
                                    ' held. With a packet starting at 100 and holding 2 words, a
                                    ' tag at 102 can join, while a tag at 101 or 105 flushes the
                                    ' packet and starts a new one at its own address.
                                    If tempStartAddress = groupOfWrites_StartAddress + ListVarAsModbusBufferOutput.Count Then
                                        Select Case tempMemoryType
                                            Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus, ClassParameterModbusTag.ModbusMemoryTypes.InputStatus
                                                ' A coil adds one value, so the packet is flushed
                                                ' when one more value would exceed the limit. With a
                                                ' limit of 8 and 8 coils held, the ninth coil starts
                                                ' a new packet.
                                                If state.LocalModbusMaxPerPacketToUse < ListVarAsModbusBufferOutput.Count + 1 Then
                                                    OptimizeWrite = True
                                                End If
                                            Case ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusMemoryTypes.InputRegister
                                                ' A register tag adds its element 5 word count. When
                                                ' multiple write is disabled, every register tag
                                                ' after the header flushes, so each register, or
                                                ' each run of bits sharing one register, is written
                                                ' on its own.
                                                Dim writeBuffer As UInt16() = OptimizeTagObject(5)
                                                If Not m_EnableMultipleWrite OrElse state.LocalModbusMaxPerPacketToUse < ListVarAsModbusBufferOutput.Count + writeBuffer.GetLength(0) Then
                                                    OptimizeWrite = True
                                                End If
                                        End Select
                                    Else
                                        OptimizeWrite = True
                                    End If
                                End If
                            Else
                                ' A change of device or memory type always starts a new packet.
                                OptimizeWrite = True
                            End If

                            ' Stored after the decision, so the next tag is compared with this one
                            ' rather than with the packet start.
                            groupOfWrites_LastStartAddress = tempStartAddress
                            groupOfWrites_LastDataType = tempDataType

                            ' A flush sends the pending packet under the old header, clears the
                            ' four lists and makes the current tag the new header. Every case that
                            ' reaches here has already closed any open bit run, so a packed word
                            ' is included in what gets sent. The current tag's values are appended
                            ' just below and become the first entries of the new packet. The limit
                            ' restarts at this tag's count.
                            If OptimizeWrite = True Then
                                state.LocalModbusMaxPerPacketToUse = tempCount

                                If state.LogModbus Then
                                    state.LogModbusString.Append("Write: ")
                                    state.LogModbusString.Append(groupOfWrites_MemoryType.ToString)
                                    state.LogModbusString.Append(" Start Address: ")
                                    state.LogModbusString.Append(groupOfWrites_StartAddress.ToString)
                                    state.LogModbusString.Append(" Count: ")
                                    state.LogModbusString.AppendLine(ListVarAsModbusBufferOutput.Count.ToString)
                                End If

                                'Optimize Modbus
                                Dim results As String = WriteModbusValues(groupOfWrites_DeviceNumber, groupOfWrites_MemoryType, groupOfWrites_StartAddress, ListVarAsModbusBufferOutput, state.LocalIsEnron, ListMultiplexOut, ListUpdateValueDelegateOut, ListUpdateQualityDelegateOut, state.LogModbus)

                                If state.LogModbus Then
                                    state.LogModbusString.AppendLine(results)
                                End If

                                ' Each written device is recorded once; the ContainsKey check
                                ' keeps Add from throwing when a second packet goes to the same
                                ' device.
                                If Not state.LocalListOfModbusDevicesToResetLastPoll.ContainsKey(groupOfWrites_DeviceNumber) Then state.LocalListOfModbusDevicesToResetLastPoll.Add(groupOfWrites_DeviceNumber, groupOfWrites_DeviceNumber)
                                ' Counts the packets sent during this step.
                                DeviceNumInt += 1

                                ListVarAsModbusBufferOutput.Clear()
                                ListMultiplexOut.Clear()
                                ListUpdateValueDelegateOut.Clear()
                                ListUpdateQualityDelegateOut.Clear()

                                groupOfWrites_DeviceNumber = tempDeviceNumber
                                groupOfWrites_MemoryType = tempMemoryType
                                groupOfWrites_DataType = tempDataType
                                groupOfWrites_IsBigEndian = tempIsBigEndian
                                groupOfWrites_IsLittleEndian = tempIsLittleEndian
                                groupOfWrites_StartAddress = tempStartAddress

                            End If

                            ' In master mode only coils and holding registers are added. Input
                            ' status and input register tags are added only when running as a
                            ' slave, so a master's input tags contribute no value and no reporting
                            ' entry.
                            Select Case tempMemoryType
                                Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus, ClassParameterModbusTag.ModbusMemoryTypes.InputStatus

                                    If m_ModbusType = ModbusTypes.Slave Or tempMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus Then

                                        ' A coil contributes element 5 as a single value, and its
                                        ' reporting entries are appended to the three per-tag
                                        ' lists in the same order.
                                        ListVarAsModbusBufferOutput.Add(OptimizeTagObject(5))

                                        Dim tempIsUpdateValue As Boolean = OptimizeTagObject(11)
                                        ListMultiplexOut.Add(tempIsUpdateValue)

                                        Dim newUpdateValueObject As ClassOPCUAWriteData
                                        ' When element 11 is False a fresh ClassOPCUAWriteData is
                                        ' still created. The per-tag list therefore always holds
                                        ' one object per tag, and write-tags fields can be
                                        ' attached to it.
                                        If tempIsUpdateValue Then
                                            newUpdateValueObject = OptimizeTagObject(12)
                                        Else
                                            'not update (mostly for backward compatibility
                                            newUpdateValueObject = New ClassOPCUAWriteData
                                        End If

                                        ' The write-tags index and GUID are stored on the
                                        ' ClassOPCUAWriteData, so WriteModbusValues receives them
                                        ' with the tag's other reporting data. SetWriteTagsResult
                                        ' is not called for Modbus tags here.
                                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                                        If writeTagsResult Then
                                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                                            newUpdateValueObject.UseWriteTagsResult = writeTagsResult
                                            newUpdateValueObject.writeTagsIndex = writeTagsIndex
                                            newUpdateValueObject.writeTagsGuid = writeTagsGuid
                                        End If

                                        ListUpdateValueDelegateOut.Add(newUpdateValueObject)

                                        ListUpdateQualityDelegateOut.Add(OptimizeTagObject(13))

                                    End If

                                Case ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusMemoryTypes.InputRegister

                                    If m_ModbusType = ModbusTypes.Slave Or tempMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister Then

                                        Dim StandardOutput As Boolean = False

                                        ' Boolean-in-register tags never add words directly. Their
                                        ' value lives in the group fields until the run closes,
                                        ' either when a later tag differs or in the flush after
                                        ' the loop.
                                        If tempIsBoolean Then
                                            ' The first bit tag of a run seeds the whole register
                                            ' value from element 23. It also records the type and
                                            ' endian flags later used to turn that value into
                                            ' words.
                                            If Not groupOfWrites_isActive Then
                                                'if holdingRegister
                                                Select Case tempDataType
                                                    Case ClassParameterModbusTag.ModbusDataTypes.Integer16BitAsBoolean
                                                        groupOfWrites_varAsShort = OptimizeTagObject(23)
                                                    Case ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean
                                                        groupOfWrites_varAsLong = OptimizeTagObject(23)
                                                    Case ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean
                                                        groupOfWrites_varLongAsLong = OptimizeTagObject(23)
                                                End Select

                                                groupOfWrites_DataType = tempDataType
                                                groupOfWrites_IsBigEndian = tempIsBigEndian
                                                groupOfWrites_IsLittleEndian = tempIsLittleEndian
                                                groupOfWrites_isActive = True
                                            Else
                                                ' Later tags in the run change only their own bit:
                                                ' element 20 is the bit number and element 24 its
                                                ' new state. Setting bit 3 turns 0x0000 into 0x0008,
                                                ' and clearing bit 3 turns 0x00FF into 0x00F7.
                                                Dim tempBoolValue As Boolean = OptimizeTagObject(24)
                                                Dim tempBoolBit As Integer = OptimizeTagObject(20)

                                                Select Case tempDataType
                                                    Case ClassParameterModbusTag.ModbusDataTypes.Integer16BitAsBoolean

                                                        If tempBoolValue Then
                                                            groupOfWrites_varAsShort = groupOfWrites_varAsShort Or CUShort(1 << CInt(tempBoolBit))
                                                        Else
                                                            groupOfWrites_varAsShort = groupOfWrites_varAsShort And Not CUShort(1 << CInt(tempBoolBit))
                                                        End If

                                                    Case ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean

                                                        If tempBoolValue Then
                                                            groupOfWrites_varAsLong = groupOfWrites_varAsLong Or (1UI << CInt(tempBoolBit))
                                                        Else
                                                            groupOfWrites_varAsLong = groupOfWrites_varAsLong And Not (1 << CInt(tempBoolBit))
                                                        End If

                                                    Case ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean

                                                        If tempBoolValue Then
                                                            ' The 1UL literal keeps the shift 64 bits wide, so
                                                            ' bits 32 to 63 of the packed value can be set.
                                                            groupOfWrites_varLongAsLong = groupOfWrites_varLongAsLong Or (1UL << CInt(tempBoolBit))
                                                        Else
                                                            groupOfWrites_varLongAsLong = groupOfWrites_varLongAsLong And Not (1UL << CInt(tempBoolBit))
                                                        End If

                                                End Select

                                            End If
                                        Else
                                            ' Non-boolean register tags carry their ready-made
                                            ' register words in element 5.
                                            buffer = OptimizeTagObject(5)
                                            StandardOutput = True
                                        End If

                                        If StandardOutput Then

                                            ' Same pairing into 32-bit registers as used when a
                                            ' bit run closes, here applied to the tag's own words.
                                            If state.LocalIsEnron Then

                                                'Figure out how many longs it takes to display the number of shorts

                                                Dim bufferArray As UInt32()

                                                If buffer.GetLength(0) = 1 Then
                                                    ReDim bufferArray(0)
                                                    bufferArray(0) = buffer(0)
                                                Else
                                                    'this is now a list of UInt16 words
                                                    Dim numberOfWords As Integer = buffer.GetLength(0)
                                                    If numberOfWords Mod 2 > 0 Then
                                                        numberOfWords += 1
                                                        ' ReDim Preserve gives buffer a new, longer array,
                                                        ' so the zero padding does not change the array held
                                                        ' in element 5 of the tag object.
                                                        ReDim Preserve buffer(numberOfWords - 1)
                                                    End If

                                                    'number of long values
                                                    Dim TotalNumberOfLongVars As Integer = CInt(numberOfWords / 2)
                                                    ReDim bufferArray(TotalNumberOfLongVars - 1)

                                                    Dim MaxCount As Integer = TotalNumberOfLongVars - 1
                                                    Dim byteArray1() As Byte
                                                    Dim byteArray2() As Byte
                                                    For varCount = 0 To MaxCount
                                                        byteArray1 = BitConverter.GetBytes(CType(buffer(varCount * 2), UInt16))
                                                        byteArray2 = BitConverter.GetBytes(CType(buffer((varCount * 2) + 1), UInt16))

                                                        Dim tempArray As Byte() = New Byte(3) {}
                                                        tempArray(0) = byteArray2(0)
                                                        tempArray(1) = byteArray2(1)
                                                        tempArray(2) = byteArray1(0)
                                                        tempArray(3) = byteArray1(1)

                                                        bufferArray(varCount) = BitConverter.ToUInt32(tempArray, 0)
                                                    Next

                                                End If

                                                For Each tempUint32 As UInt32 In bufferArray
                                                    ListVarAsModbusBufferOutput.Add(tempUint32)
                                                Next

                                            Else

                                                For Each tempUInt16 As UInt16 In buffer
                                                    ListVarAsModbusBufferOutput.Add(tempUInt16)
                                                Next

                                            End If
                                        End If

                                        ' One reporting entry is added per register tag, including
                                        ' each bit tag of a shared word, so several entries can
                                        ' belong to one written value.
                                        Dim tempIsUpdateValue As Boolean = OptimizeTagObject(11)
                                        ListMultiplexOut.Add(tempIsUpdateValue)

                                        Dim newUpdateValueObject As ClassOPCUAWriteData
                                        If tempIsUpdateValue Then
                                            newUpdateValueObject = OptimizeTagObject(12)
                                        Else
                                            'not update (mostly for backward compatibility
                                            newUpdateValueObject = New ClassOPCUAWriteData
                                        End If

                                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                                        If writeTagsResult Then
                                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                                            newUpdateValueObject.UseWriteTagsResult = writeTagsResult
                                            newUpdateValueObject.writeTagsIndex = writeTagsIndex
                                            newUpdateValueObject.writeTagsGuid = writeTagsGuid
                                        End If

                                        ListUpdateValueDelegateOut.Add(newUpdateValueObject)
                                        ListUpdateQualityDelegateOut.Add(OptimizeTagObject(13))

                                    End If

                            End Select

                            ' Marks that a final flush is needed after the loop, even when this
                            ' tag added no value.
                            WriteListFlush = True

                        Else
                            ' Modbus tags that cannot be processed in this step are completed as
                            ' failures. They have already been dequeued, so they are not kept for
                            ' a later step.
                            If OptimizeTagObject(11) Then
                                Try
                                    Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                    If tempwriteValuesObject.okToUse Then
                                        CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.BadNoCommunication, False)
                                    End If
                                Catch

                                End Try
                            End If

                            Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                            If writeTagsResult Then 'check writeTagsResult
                                Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                                Dim writeTagsGuid As String = OptimizeTagObject(16)

                                SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, 23)
                            End If

                            Try
                                CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(False)
                            Catch

                            End Try
                        End If
                    End If

                    ' CANBus frames are built only for device address 1. Tags for any other device
                    ' address are skipped with no status reported.
                    If m_Driver = DriverTypes.CANBus And state.ProcessData Then
                        '1 - DeviceAddress
                        '2 - VariableIndex

                        Dim tempDeviceAddress As Integer = OptimizeTagObject(1)

                        If tempDeviceAddress = 1 Then

                            Dim tempAddress As Integer = OptimizeTagObject(2)

                            ' A variable index outside 1 to 6 stops the driver interface by
                            ' clearing m_AllowedToRun and calling DriverInterfaceDone. It fails
                            ' this tag with BadNotWritable and write-tags code 24, then leaves the
                            ' method at once. Later tags already drained in this step are neither
                            ' sent nor reported.
                            If tempAddress < 1 Or tempAddress > 6 Then

                                m_InTimerRoutine = False
                                m_AllowedToRun = False
                                OASDrivers.DriverInterfaceDone(m_Name)

                                'set quality here
                                If OptimizeTagObject(11) Then
                                    Try
                                        Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                        If tempwriteValuesObject.okToUse Then
                                            CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.BadNotWritable, False)
                                        End If
                                    Catch

                                    End Try
                                End If

                                Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                                If writeTagsResult Then 'check writeTagsResult
                                    Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                                    Dim writeTagsGuid As String = OptimizeTagObject(16)

                                    SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, 24)
                                End If


                                Try
                                    CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(False)
                                Catch

                                End Try

                                Exit Sub

                            Else

                                ' Element 3 must be True for a frame to be sent; when it is False
                                ' the tag is dropped without any status.
                                If OptimizeTagObject(3) Then

                                    ' The 22-byte frame has fixed header and trailer bytes, the
                                    ' device address at bytes 2 and 3, and six flag bytes at 10 to
                                    ' 15, one per variable index.
                                    Dim outputByte(21) As Byte
                                    Dim tempByteValue As Byte = 250
                                    outputByte(0) = tempByteValue
                                    tempByteValue = 245
                                    outputByte(1) = tempByteValue

                                    'DeviceNumToUse
                                    Dim tempBuffer() As Byte

                                    ' The device address is written high byte first; address 1
                                    ' gives bytes 2 and 3 as 0x00 and 0x01.
                                    tempBuffer = BitConverter.GetBytes(CType(tempDeviceAddress, Int16))
                                    outputByte(2) = tempBuffer(1)
                                    outputByte(3) = tempBuffer(0)

                                    tempByteValue = 0
                                    outputByte(4) = tempByteValue
                                    tempByteValue = 2
                                    outputByte(5) = tempByteValue
                                    tempByteValue = 0
                                    outputByte(6) = tempByteValue
                                    tempByteValue = 0
                                    outputByte(7) = tempByteValue
                                    tempByteValue = 0
                                    outputByte(8) = tempByteValue

                                    tempByteValue = 22
                                    outputByte(9) = tempByteValue
                                    outputByte(10) = 0
                                    outputByte(11) = 0
                                    outputByte(12) = 0
                                    outputByte(13) = 0
                                    outputByte(14) = 0
                                    outputByte(15) = 0

                                    ' Index 1 sets byte 10 and index 6 sets byte 15, so exactly
                                    ' one of the six flag bytes is 1.
                                    outputByte((10 + (tempAddress - 1))) = 1

                                    'calculate checksum
                                    Dim tempcheckSumInt As Integer = 0
                                    ' The checksum is the plain sum of bytes 0 to 15, stored high
                                    ' byte first in bytes 16 to 19. For device 1 and index 1 the
                                    ' sum is 521 (0x209), so bytes 16 to 19 are 00 00 02 09.
                                    For varCount = 0 To 15
                                        tempcheckSumInt = tempcheckSumInt + outputByte(varCount)
                                    Next

                                    tempBuffer = BitConverter.GetBytes(tempcheckSumInt)
                                    outputByte(16) = tempBuffer(3)
                                    outputByte(17) = tempBuffer(2)
                                    outputByte(18) = tempBuffer(1)
                                    outputByte(19) = tempBuffer(0)

                                    tempByteValue = 175
                                    outputByte(20) = tempByteValue
                                    tempByteValue = 95
                                    outputByte(21) = tempByteValue

                                    If m_LogTransactionsDriverInterface Then LogTransaction(m_Name & " CANBus Write Values TX: " & ByteArrayToHexString(outputByte))

                                    ' The frame is written straight to m_Port, and the tag is then
                                    ' reported Good with quality True. No reply is read here to
                                    ' confirm the write.
                                    m_Port.Write(outputByte, 0, 22)

                                    'Process Write
                                    If OptimizeTagObject(11) Then
                                        Try
                                            Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                            If tempwriteValuesObject.okToUse Then
                                                CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                                            End If
                                        Catch

                                        End Try
                                    End If

                                    Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                                    If writeTagsResult Then 'check writeTagsResult
                                        Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                                        Dim writeTagsGuid As String = OptimizeTagObject(16)

                                        SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, StatusCodes.Good)
                                    End If

                                    Try
                                        CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(True)
                                    Catch

                                    End Try

                                End If
                            End If
                        End If
                    End If

                    ' Database, BACnet, AB, Siemens, ABSmart and SNMP each write a tag through
                    ' their own helper, which gets the whole tag object. This method reports no
                    ' status for them.
                    If m_Driver = DriverTypes.Database Then
                        WriteDatabaseValue(OptimizeTagObject)
                    End If

                    If m_Driver = DriverTypes.BACnet Then
                        WriteBACnetValue(OptimizeTagObject)
                    End If

                    If m_Driver = DriverTypes.ABLogix Or m_Driver = DriverTypes.ABClassic Or m_Driver = DriverTypes.Siemens Then
                        WriteAutomatedSolutionsValue(OptimizeTagObject)
                    End If

                    If m_Driver = DriverTypes.ABSmart Then
                        WriteABSmartValue(OptimizeTagObject)
                    End If

                    If m_Driver = DriverTypes.SNMP Then
                        WriteSNMPValue(OptimizeTagObject)
                    End If

                    ' Each Sparkplug B tag becomes its own single-metric payload, published to the
                    ' topic in element 2. Element 3 supplies the metric name.
                    If m_Driver = DriverTypes.SparkplugB Then
                        ' Publish a message
                        tempPackageTypeC = OptimizeTagObject(2)

                        Dim returnMetricList As Google.Protobuf.Collections.RepeatedField(Of Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric) = New Google.Protobuf.Collections.RepeatedField(Of Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric)
                        Dim newMetric As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric

                        tempDeviceName = OptimizeTagObject(3)

                        ' When the MQTT channel finds an alias for element 9 and the name, only
                        ' the alias is sent. Otherwise, or when there is no channel, the metric
                        ' carries its name.
                        If m_MQTTChannel IsNot Nothing Then
                            Dim Found As Boolean = False
                            Dim SpBAlias As UInt64 = m_MQTTChannel.GetSpBAlias(OptimizeTagObject(9), tempDeviceName, Found)

                            If Found = True Then
                                newMetric.Alias = SpBAlias
                            Else
                                newMetric.Name = tempDeviceName
                            End If
                        Else
                            newMetric.Name = tempDeviceName
                        End If


                        ' A local timestamp is converted to UTC and sent as milliseconds after
                        ' OASTime.dt1970; a time 2.5 seconds after it gives 2500. The same number
                        ' also stamps the payload.
                        tempTimeStamp = OptimizeTagObject(6)
                        If tempTimeStamp.Kind = DateTimeKind.Local Then tempTimeStamp = tempTimeStamp.ToUniversalTime
                        Dim tsSpan As TimeSpan = tempTimeStamp.Subtract(OASTime.dt1970)

                        Dim timeStamp As UInt64 = tsSpan.TotalMilliseconds
                        newMetric.Timestamp = timeStamp

                        ' Element 7 is stored inverted in IsNull, so a True element 7 gives IsNull
                        ' False.
                        tempIsNull = OptimizeTagObject(7)
                        newMetric.IsNull = Not tempIsNull

                        ' Element 8 is the Sparkplug datatype code, and it picks which value field
                        ' of the metric is filled below.
                        tempDatatypeUInt = OptimizeTagObject(8)
                        newMetric.Datatype = tempDatatypeUInt

                        ' A failed conversion is swallowed, and an unlisted code fills nothing. In
                        ' both cases the metric is still published, only without a value.
                        Try

                            Select Case tempDatatypeUInt
                                Case 1 'Int8
                                    Dim tempSByte As SByte = OptimizeTagObject(5)

                                    ' Signed types go through spBConvert so their values fit the
                                    ' unsigned IntValue or LongValue fields.
                                    newMetric.IntValue = spBConvert.sbyte_to_uint32(tempSByte)
                                Case 2 'Int16
                                    Dim tempShort As Short = OptimizeTagObject(5)

                                    newMetric.IntValue = spBConvert.int16_to_uint32(tempShort)
                                Case 3 'Int32
                                    Dim tempInt As Integer = OptimizeTagObject(5)

                                    newMetric.IntValue = spBConvert.int32_to_uint32(tempInt)
                                Case 4 'Int64
                                    Dim tempLong As Long = OptimizeTagObject(5)

                                    newMetric.LongValue = spBConvert.int64_to_uint64(tempLong)
                                Case 5 'UInt8
                                    Dim tempByte As Byte = OptimizeTagObject(5)

                                    newMetric.IntValue = tempByte
                                Case 6 'UInt16
                                    Dim tempUShort As UInt16 = OptimizeTagObject(5)

                                    newMetric.IntValue = tempUShort
                                Case 7 'UInt32
                                    Dim tempUInt As UInt32 = OptimizeTagObject(5)

                                    newMetric.IntValue = tempUInt
                                Case 8 'UInt64
                                    Dim tempULong As UInt64 = OptimizeTagObject(5)

                                    newMetric.LongValue = tempULong
                                Case 9 'Float
                                    Dim tempSingle As Single = OptimizeTagObject(5)

                                    newMetric.FloatValue = tempSingle

                                Case 10 'Double
                                    Dim tempDouble As Double = OptimizeTagObject(5)

                                    newMetric.DoubleValue = tempDouble
                                Case 11 'Boolean
                                    Dim tempBoolean As Boolean = OptimizeTagObject(5)

                                    newMetric.BooleanValue = tempBoolean
                                Case 12 'String
                                    Dim tempString As String = OptimizeTagObject(5)

                                    newMetric.StringValue = tempString
                            End Select

                        Catch ex As Exception

                        End Try

                        returnMetricList.Add(newMetric)

                        Dim newPayload As New Com.Cirruslink.Sparkplug.Protobuf.Payload
                        newPayload.Timestamp = timeStamp
                        newPayload.Metrics.Add(returnMetricList)

                        ' Published at most once. The message is only queued here and goes out
                        ' with the other MQTT records after the loop.
                        Dim newMessage As New MQTTnet.MqttApplicationMessage
                        newMessage.Topic = tempPackageTypeC
                        newMessage.QualityOfServiceLevel = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtMostOnce
                        newMessage.PayloadSegment = newPayload.ToByteArray

                        ' Padded with six empty strings to the nine entries every MQTT record
                        ' uses, which keeps the nine-at-a-time regrouping after the loop aligned.
                        ListMQTTWriteValues.Add("SpB")
                        ListMQTTWriteValues.Add(m_Name)
                        ListMQTTWriteValues.Add(newMessage)
                        ListMQTTWriteValues.Add("")
                        ListMQTTWriteValues.Add("")
                        ListMQTTWriteValues.Add("")
                        ListMQTTWriteValues.Add("")
                        ListMQTTWriteValues.Add("")
                        ListMQTTWriteValues.Add("")

                        ' Good is reported when the message is queued, before it is published;
                        ' MQTT, Kafka and UDI below do the same.
                        If OptimizeTagObject(11) Then
                            Try
                                Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                If tempwriteValuesObject.okToUse Then
                                    CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                                End If
                            Catch

                            End Try
                        End If

                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                        If writeTagsResult Then
                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                            SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, StatusCodes.Good)
                        End If

                        Try
                            CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(True)
                        Catch

                        End Try

                    End If

                    ' Plain MQTT copies elements 0 to 8 as its nine-entry record. Element 0 is the
                    ' driver name, so these records begin with "MQTT" where Sparkplug B records
                    ' begin with "SpB".
                    If m_Driver = DriverTypes.MQTT Then

                        ListMQTTWriteValues.Add(OptimizeTagObject(0))
                        ListMQTTWriteValues.Add(OptimizeTagObject(1))
                        ListMQTTWriteValues.Add(OptimizeTagObject(2))
                        ListMQTTWriteValues.Add(OptimizeTagObject(3))
                        ListMQTTWriteValues.Add(OptimizeTagObject(4))
                        ListMQTTWriteValues.Add(OptimizeTagObject(5))
                        ListMQTTWriteValues.Add(OptimizeTagObject(6))
                        ListMQTTWriteValues.Add(OptimizeTagObject(7))
                        ListMQTTWriteValues.Add(OptimizeTagObject(8))

                        If OptimizeTagObject(11) Then
                            Try
                                Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                If tempwriteValuesObject.okToUse Then
                                    CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                                End If
                            Catch

                            End Try
                        End If

                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                        If writeTagsResult Then
                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                            SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, StatusCodes.Good)
                        End If

                        Try
                            CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(True)
                        Catch

                        End Try

                    End If

                    If m_Driver = DriverTypes.Kafka Then

                        ' Kafka keeps four entries per tag, elements 0 to 3, and hands them to the
                        ' shared Kafka queue after the loop.
                        ListKafkaWriteValues.Add(OptimizeTagObject(0))
                        ListKafkaWriteValues.Add(OptimizeTagObject(1))
                        ListKafkaWriteValues.Add(OptimizeTagObject(2))
                        ListKafkaWriteValues.Add(OptimizeTagObject(3))

                        If OptimizeTagObject(11) Then
                            Try
                                Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                If tempwriteValuesObject.okToUse Then
                                    CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                                End If
                            Catch

                            End Try
                        End If

                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                        If writeTagsResult Then
                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                            SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, StatusCodes.Good)
                        End If

                        Try
                            CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(True)
                        Catch

                        End Try

                    End If

                    If m_Driver = DriverTypes.AWSIoTGateway Then
                        ' The gateway value is written through WriteAWSIoTGatewayValue before the
                        ' tag is reported Good with quality True.
                        WriteAWSIoTGatewayValue(OptimizeTagObject)

                        If OptimizeTagObject(11) Then
                            Try
                                Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                If tempwriteValuesObject.okToUse Then
                                    CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                                End If
                            Catch

                            End Try
                        End If

                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                        If writeTagsResult Then
                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                            SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, StatusCodes.Good)
                        End If

                        Try
                            CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(True)
                        Catch

                        End Try
                    End If

                    If m_Driver = DriverTypes.AzureIoT Then

                        ' The Azure record moves element 7 to the front, keeps elements 1 to 6 in
                        ' place and adds two False flags. It is sent only when the client exists
                        ' and the interface is enabled, yet Good is reported either way.
                        Dim newAzureWriteValue(6 + 2) As Object
                        newAzureWriteValue(0) = OptimizeTagObject(7)
                        newAzureWriteValue(1) = OptimizeTagObject(1)
                        newAzureWriteValue(2) = OptimizeTagObject(2)
                        newAzureWriteValue(3) = OptimizeTagObject(3)
                        newAzureWriteValue(4) = OptimizeTagObject(4)
                        newAzureWriteValue(5) = OptimizeTagObject(5)
                        newAzureWriteValue(6) = OptimizeTagObject(6)
                        newAzureWriteValue(7) = False
                        newAzureWriteValue(8) = False

                        If m_AzureIoT_45 IsNot Nothing And m_EnableToUse = True Then m_AzureIoT_45.WriteValue(newAzureWriteValue)

                        If OptimizeTagObject(11) Then
                            Try
                                Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                If tempwriteValuesObject.okToUse Then
                                    CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                                End If
                            Catch

                            End Try
                        End If

                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                        If writeTagsResult Then
                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                            SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, StatusCodes.Good)
                        End If

                        Try
                            CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(True)
                        Catch

                        End Try

                    End If

                    If m_Driver = DriverTypes.OPCUA Then
                        ' OPC UA writes pass the whole tag object to WriteOPCUAValue, and this
                        ' method reports no status for them.
                        WriteOPCUAValue(OptimizeTagObject)
                    End If

                    If m_Driver = DriverTypes.UDI Then
                        ' UDI tags add name, object and property array to the parallel lists; the
                        ' tag is reported Good before the batch is sent.
                        state.StepNumber = 43

                        UDITagNames.Add(OptimizeTagObject(2))
                        UDITagObjects.Add(OptimizeTagObject(3))

                        Dim tempUDIArray As New BrilaRel.Array_of_UDI_Property
                        tempUDIArray.Properties = OptimizeTagObject(4)

                        UDI_StringPropertyArray.Add(tempUDIArray)

                        If OptimizeTagObject(11) Then
                            Try
                                Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                If tempwriteValuesObject.okToUse Then
                                    CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                                End If
                            Catch

                            End Try
                        End If

                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                        If writeTagsResult Then
                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                            SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, StatusCodes.Good)
                        End If

                        Try
                            CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(True)
                        Catch

                        End Try

                    End If

                    If m_Driver = DriverTypes.GPIO Then
                        ' GPIO values are written through WriteGPIOValue, then reported Good with
                        ' quality True.
                        WriteGPIOValue(OptimizeTagObject)

                        If OptimizeTagObject(11) Then
                            Try
                                Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                                If tempwriteValuesObject.okToUse Then
                                    CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                                End If
                            Catch

                            End Try
                        End If

                        Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                        If writeTagsResult Then
                            Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                            Dim writeTagsGuid As String = OptimizeTagObject(16)

                            SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, StatusCodes.Good)
                        End If

                        Try
                            CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(True)
                        Catch

                        End Try
                    End If

                    If m_Driver = DriverTypes.oBIX Then
                        ' oBIX keeps the whole tag object. It is sent in one call after the loop,
                        ' and no status is reported for it here.
                        ListOBIXWriteValues.Add(OptimizeTagObject)
                    End If

                Else

                    ' A tag built for a different driver is failed with BadNoCommunication,
                    ' write-tags code 25 and quality False.
                    If OptimizeTagObject(11) Then
                        Try
                            Dim tempwriteValuesObject As ClassOPCUAWriteData = OptimizeTagObject(12)
                            If tempwriteValuesObject.okToUse Then
                                CType(CType(tempwriteValuesObject.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(tempwriteValuesObject.operationHandle, CType(tempwriteValuesObject.transaction, TransactionHandle).CallbackData, StatusCodes.BadNoCommunication, False)
                            End If
                        Catch

                        End Try
                    End If

                    Dim writeTagsResult As Boolean = OptimizeTagObject(14)
                    If writeTagsResult Then 'check writeTagsResult
                        Dim writeTagsIndex As Integer = OptimizeTagObject(15)
                        Dim writeTagsGuid As String = OptimizeTagObject(16)

                        SetWriteTagsResult(writeTagsResult, writeTagsGuid, writeTagsIndex, 25)
                    End If

                    Try
                        CType(OptimizeTagObject(13), DelegateQualityUpdate).Invoke(False)
                    Catch

                    End Try

                End If

            Next
        Next

        ' Sends whatever the last Modbus packet holds, under the header left by the last flush or
        ' by the first tag.
        If WriteListFlush = True Then

            ' A bit run still open when the loop ends is closed with the same endian and Enron
            ' rules used inside the loop, so its word reaches this final packet.
            If groupOfWrites_isActive = True Then
                groupOfWrites_isActive = False
                Dim bufferStringArray(0) As UInt16

                Select Case groupOfWrites_DataType
                    Case ClassParameterModbusTag.ModbusDataTypes.Integer16BitAsBoolean
                        If (groupOfWrites_IsBigEndian) Then
                            Dim tempBuffer() As Byte = BitConverter.GetBytes(groupOfWrites_varAsShort)
                            groupOfWrites_varAsShort = BitConverter.ToUInt16(New Byte() {tempBuffer(1), tempBuffer(0)}, 0)
                        End If

                        ReDim bufferStringArray(0)
                        bufferStringArray(0) = groupOfWrites_varAsShort

                    Case ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean
                        If (groupOfWrites_IsBigEndian Or groupOfWrites_IsLittleEndian) Then
                            Dim tempBuffer() As Byte = BitConverter.GetBytes(groupOfWrites_varAsLong)
                            Dim tempBuff As Byte() = New Byte(4) {}

                            If groupOfWrites_IsLittleEndian Then
                                If groupOfWrites_IsBigEndian Then
                                    'Byte Swap

                                    tempBuff(0) = tempBuffer(3)
                                    tempBuff(1) = tempBuffer(2)
                                    tempBuff(2) = tempBuffer(1)
                                    tempBuff(3) = tempBuffer(0)
                                Else
                                    'Word Swap

                                    tempBuff(0) = tempBuffer(2)
                                    tempBuff(1) = tempBuffer(3)
                                    tempBuff(2) = tempBuffer(0)
                                    tempBuff(3) = tempBuffer(1)
                                End If
                            ElseIf groupOfWrites_IsBigEndian Then
                                'Switch pairs

                                tempBuff(0) = tempBuffer(1)
                                tempBuff(1) = tempBuffer(0)
                                tempBuff(2) = tempBuffer(3)
                                tempBuff(3) = tempBuffer(2)

                            End If

                            groupOfWrites_varAsLong = BitConverter.ToUInt32(tempBuff, 0)
                        End If

                        Dim tempBuffer2() As Byte = BitConverter.GetBytes(groupOfWrites_varAsLong)
                        ReDim bufferStringArray(1)
                        bufferStringArray(0) = (CType(BitConverter.ToUInt16(tempBuffer2, 2), UInt16))
                        bufferStringArray(1) = (CType(BitConverter.ToUInt16(tempBuffer2, 0), UInt16))

                    Case ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean
                        If (groupOfWrites_IsBigEndian Or groupOfWrites_IsLittleEndian) Then
                            Dim tempBuffer() As Byte = BitConverter.GetBytes(groupOfWrites_varLongAsLong)
                            Dim tempBuff As Byte() = New Byte(8) {}

                            If groupOfWrites_IsLittleEndian Then
                                If groupOfWrites_IsBigEndian Then
                                    'Byte Swap

                                    tempBuff(0) = tempBuffer(3)
                                    tempBuff(1) = tempBuffer(2)
                                    tempBuff(2) = tempBuffer(1)
                                    tempBuff(3) = tempBuffer(0)
                                    tempBuff(4) = tempBuffer(7)
                                    tempBuff(5) = tempBuffer(6)
                                    tempBuff(6) = tempBuffer(5)
                                    tempBuff(7) = tempBuffer(4)
                                Else
                                    'Word Swap

                                    tempBuff(0) = tempBuffer(2)
                                    tempBuff(1) = tempBuffer(3)
                                    tempBuff(2) = tempBuffer(0)
                                    tempBuff(3) = tempBuffer(1)
                                    tempBuff(4) = tempBuffer(6)
                                    tempBuff(5) = tempBuffer(7)
                                    tempBuff(6) = tempBuffer(4)
                                    tempBuff(7) = tempBuffer(5)
                                End If
                            ElseIf groupOfWrites_IsBigEndian Then
                                'Switch Pairs

                                tempBuff(0) = tempBuffer(1)
                                tempBuff(1) = tempBuffer(0)
                                tempBuff(2) = tempBuffer(3)
                                tempBuff(3) = tempBuffer(2)
                                tempBuff(4) = tempBuffer(5)
                                tempBuff(5) = tempBuffer(4)
                                tempBuff(6) = tempBuffer(7)
                                tempBuff(7) = tempBuffer(6)
                            End If

                            groupOfWrites_varLongAsLong = BitConverter.ToUInt64(tempBuff, 0)
                        End If

                        Dim tempBuffer2() As Byte = BitConverter.GetBytes(groupOfWrites_varLongAsLong)
                        ReDim bufferStringArray(3)
                        bufferStringArray(0) = (CType(BitConverter.ToUInt16(tempBuffer2, 6), UInt16))
                        bufferStringArray(1) = (CType(BitConverter.ToUInt16(tempBuffer2, 4), UInt16))
                        bufferStringArray(2) = (CType(BitConverter.ToUInt16(tempBuffer2, 2), UInt16))
                        bufferStringArray(3) = (CType(BitConverter.ToUInt16(tempBuffer2, 0), UInt16))

                End Select

                If state.LocalIsEnron Then

                    Dim bufferArray As UInt32()

                    If bufferStringArray.GetLength(0) = 1 Then
                        ReDim bufferArray(0)
                        bufferArray(0) = bufferStringArray(0)
                    Else
                        'this is now a list of UInt16 words
                        Dim numberOfWords As Integer = bufferStringArray.GetLength(0)
                        If numberOfWords Mod 2 > 0 Then
                            numberOfWords += 1
                            ReDim Preserve bufferStringArray(numberOfWords - 1)
                        End If

                        'number of long values
                        Dim TotalNumberOfLongVars As Integer = CInt(numberOfWords / 2)
                        ReDim bufferArray(TotalNumberOfLongVars - 1)


                        Dim byteArray1() As Byte
                        Dim byteArray2() As Byte
                        For varCount = 0 To TotalNumberOfLongVars - 1
                            byteArray1 = BitConverter.GetBytes(CType(bufferStringArray(varCount * 2), UInt16))
                            byteArray2 = BitConverter.GetBytes(CType(bufferStringArray((varCount * 2) + 1), UInt16))

                            Dim tempArray As Byte() = New Byte(3) {}
                            tempArray(0) = byteArray2(0)
                            tempArray(1) = byteArray2(1)
                            tempArray(2) = byteArray1(0)
                            tempArray(3) = byteArray1(1)

                            bufferArray(varCount) = BitConverter.ToUInt32(tempArray, 0)
                        Next

                    End If

                    For Each tempUint32 As UInt32 In bufferArray
                        ListVarAsModbusBufferOutput.Add(tempUint32)
                    Next

                Else

                    For Each tempUInt16 As UInt16 In bufferStringArray
                        ListVarAsModbusBufferOutput.Add(tempUInt16)
                    Next

                End If

            End If

            ' WriteListFlush only records that a processed Modbus tag was seen. This call
            ' therefore also runs when no value was added, such as when only a master's input tags
            ' were queued.
            DeviceNumInt += 1

            If state.LogModbus Then
                state.LogModbusString.Append("Write: ")
                state.LogModbusString.Append(groupOfWrites_MemoryType.ToString)
                state.LogModbusString.Append(" Start Address: ")
                state.LogModbusString.Append(groupOfWrites_StartAddress.ToString)
                state.LogModbusString.Append(" Count: ")
                state.LogModbusString.AppendLine(ListVarAsModbusBufferOutput.Count.ToString)
            End If

            'Optimize Modbus
            Dim results As String = WriteModbusValues(groupOfWrites_DeviceNumber, groupOfWrites_MemoryType, groupOfWrites_StartAddress, ListVarAsModbusBufferOutput, state.LocalIsEnron, ListMultiplexOut, ListUpdateValueDelegateOut, ListUpdateQualityDelegateOut, state.LogModbus)

            If state.LogModbus Then
                state.LogModbusString.AppendLine(results)
            End If

            ' The final packet's device is recorded the same way as in the loop, at most once per
            ' device number.
            If Not state.LocalListOfModbusDevicesToResetLastPoll.ContainsKey(groupOfWrites_DeviceNumber) Then state.LocalListOfModbusDevicesToResetLastPoll.Add(groupOfWrites_DeviceNumber, groupOfWrites_DeviceNumber)

        End If

        If UDITagNames.Count > 0 Then

            state.StepNumber = 33

            Dim parametersToSend(2) As Object
            parametersToSend(0) = UDITagNames.ToArray
            parametersToSend(1) = UDITagObjects.ToArray
            parametersToSend(2) = UDI_StringPropertyArray.ToArray
            ' One call carries all names, objects and property arrays as three parallel arrays
            ' under the action name WriteValues.
            OASUDI.SetUDIHolderValue(m_UDIType, m_UDIMachineName, "WriteValues", parametersToSend, False)

        End If

        If ListMQTTWriteValues.Count > 0 Then
            Dim ListMQTTWriteValues_ToSend As New List(Of Object)

            ' CInt(Count / 9) is exact because every Sparkplug B or MQTT tag added exactly nine
            ' entries; 18 entries give two records.
            For varCount = 0 To CInt(ListMQTTWriteValues.Count / 9) - 1
                Dim tempArray(8) As Object

                tempArray(0) = ListMQTTWriteValues(varCount * 9)
                tempArray(1) = ListMQTTWriteValues((varCount * 9) + 1)
                tempArray(2) = ListMQTTWriteValues((varCount * 9) + 2)
                tempArray(3) = ListMQTTWriteValues((varCount * 9) + 3)
                tempArray(4) = ListMQTTWriteValues((varCount * 9) + 4)
                tempArray(5) = ListMQTTWriteValues((varCount * 9) + 5)
                tempArray(6) = ListMQTTWriteValues((varCount * 9) + 6)
                tempArray(7) = ListMQTTWriteValues((varCount * 9) + 7)
                tempArray(8) = ListMQTTWriteValues((varCount * 9) + 8)

                ListMQTTWriteValues_ToSend.Add(tempArray)
            Next

            ' All records go out in one MQTT_WriteValue call as an array of nine-element arrays,
            ' in the order their tags were dequeued.
            MQTT_WriteValue(ListMQTTWriteValues_ToSend.ToArray)

        End If

        If ListKafkaWriteValues.Count > 0 Then
            ' KafkaWriteValuesQueue is locked while the batch is appended. AddRange keeps order,
            ' so each tag's four entries stay together.
            SyncLock KafkaWriteValuesQueue
                KafkaWriteValuesQueue.AddRange(ListKafkaWriteValues)
            End SyncLock
        End If

        If ListOBIXWriteValues.Count > 0 Then
            ' The collected oBIX tag objects are handed over in one call, in the order they were
            ' dequeued.
            WriteValue_oBIX(ListOBIXWriteValues)
        End If

    End Sub

#End Region

End Class
