' Builds the Modbus polling plan for one driver interface and filters repeated values before
' handing them on. TagConfigChange sorts the tags by device, memory type, polling rate and address
' into group objects. It then calls SetupPollingOrder on each group, which splits the addresses
' into read packets with matching update lists. Each tag gets an address-update object that knows
' its register length and, in UpdateValue, decides whether a polled value is new before calling
' the tag's delegate. An extension method runs a slave network listener on a long-running task
' that stops on cancellation.
Imports NModbus

Public Class ClassDriverInterfaceModbusRuntime
    ''' <summary>
    ''' Set on the first failure of TagConfigChange and cleared by the next success, so each failure
    ''' and each recovery is logged only once.
    ''' </summary>
    Private m_SystemErrorModbusConfig01 As Boolean

    ''' <summary>
    ''' Device address, then memory type, then polling-rate key, then group object. It is rebuilt by
    ''' every TagConfigChange, and the sorted keys put devices in ascending address order.
    ''' </summary>
    Friend ModbusDevicesOrderedList As New SortedDictionary(Of Integer, Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object))
    Private m_LastNameForSystemError As String = ""

    ''' <summary>
    ''' Rebuilds the whole polling plan from the given tags and skips tags whose DataSource is not
    ''' Modbus. Any exception stops the rebuild part way and goes to the Catch, which logs it once.
    ''' </summary>
    Friend Sub TagConfigChange(ByVal DriverInterfaceName As String, ByVal localHashtableOfDevicesForTags As Dictionary(Of String, Object), ByVal IsEnron As Boolean, ByVal IsSlave As Boolean)
        Dim sortedList As Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object)
        Dim sortedListPerMemoryType As Dictionary(Of String, Object)
        Dim objects As ClassDriverInterfaceModbusRuntimeObjects

        Try
            ' Clearing first means the plan holds only the tags passed in this call, with no
            ' groups left from an earlier configuration.
            ModbusDevicesOrderedList.Clear()

            Dim entry As KeyValuePair(Of String, Object)
            Dim tag As ClassDriverInterfaceTagAndDelegate
            Dim tagFullName As String
            Dim deviceAddress, modbusAddress As Integer
            Dim modbusMemoryType As ClassParameterModbusTag.ModbusMemoryTypes
            Dim modbusDataType As ClassParameterModbusTag.ModbusDataTypes
            Dim indexAtDevice, maxPerPacket, numberOfPoints, numberOfWordsForString As Integer
            Dim PollingRate As Double
            Dim ZeroBasedAddressing As Boolean
            Dim WordSwap As Boolean
            Dim ByteSwap As Boolean
            Dim listOfUpdates As List(Of Object)
            For Each entry In localHashtableOfDevicesForTags
                tagFullName = entry.Key
                tag = entry.Value

                If tag.DataSource = ClassParameter.ParameterSourceType.Modbus Then
                    ' DriverInterfaceData slots 1 to 10 hold device address, memory type, address,
                    ' data type, string word count, max per packet, polling rate, zero-based flag,
                    ' word swap and byte swap. A value that cannot be converted throws and ends
                    ' the whole rebuild.
                    deviceAddress = tag.DriverInterfaceData(1)
                    modbusMemoryType = tag.DriverInterfaceData(2)
                    modbusAddress = tag.DriverInterfaceData(3)
                    modbusDataType = tag.DriverInterfaceData(4)
                    numberOfWordsForString = tag.DriverInterfaceData(5)
                    maxPerPacket = tag.DriverInterfaceData(6)
                    PollingRate = tag.DriverInterfaceData(7)
                    ZeroBasedAddressing = tag.DriverInterfaceData(8)
                    WordSwap = tag.DriverInterfaceData(9)
                    ByteSwap = tag.DriverInterfaceData(10)

                    ' When the flag is set, the configured address is lowered by one (40 becomes
                    ' 39) before it is used as a key, so grouping, packet building and update
                    ' lookup all use the shifted address.
                    If ZeroBasedAddressing Then
                        modbusAddress -= 1
                    End If

                    '---------------------------------------------------------
                    'Prepare for polling and updating values
                    'Organize polling per master (serial port, IP Address), 
                    'device (slave address) and polling rate
                    'deviceAddress is used for both slave and master modes
                    If ModbusDevicesOrderedList.ContainsKey(deviceAddress) Then
                        sortedList = ModbusDevicesOrderedList(deviceAddress)
                    Else
                        sortedList = New Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object)
                        ModbusDevicesOrderedList.Add(deviceAddress, sortedList)
                    End If

                    'Organize data per Memory Type
                    If sortedList.ContainsKey(modbusMemoryType) Then
                        sortedListPerMemoryType = sortedList(modbusMemoryType)
                    Else
                        sortedListPerMemoryType = New Dictionary(Of String, Object)
                        sortedList.Add(modbusMemoryType, sortedListPerMemoryType)
                    End If

                    'Within each memory type group data per Polling Rate
                    If sortedListPerMemoryType.ContainsKey(PollingRate) Then
                        objects = CType(sortedListPerMemoryType(PollingRate), ClassDriverInterfaceModbusRuntimeObjects)
                    Else
                        ' The group needs the rate, memory type and Enron flag because
                        ' SetupPollingOrder's packet limit and TimeToPoll depend on them.
                        objects = New ClassDriverInterfaceModbusRuntimeObjects(PollingRate, CInt(modbusMemoryType), IsEnron)
                        sortedListPerMemoryType.Add(PollingRate, objects)
                    End If

                    'Within each Polling Rate, group data per matching Address
                    If objects.ListOfAddressesForUpdate.ContainsKey(modbusAddress) Then
                        listOfUpdates = objects.ListOfAddressesForUpdate.Item(modbusAddress)
                    Else
                        listOfUpdates = New List(Of Object)
                        objects.ListOfAddressesForUpdate.Add(modbusAddress, listOfUpdates)
                    End If

                    'Add updates to List of updates for this address
                    Dim runtimeUpdateObject As ClassDriverInterfaceModbusRuntimeAddressUpdate
                    ' The tag's DriverInterface is passed as the interface name argument, and the
                    ' constructor works out the number of registers the tag covers.
                    runtimeUpdateObject = New ClassDriverInterfaceModbusRuntimeAddressUpdate(tag.DriverInterface, deviceAddress, modbusMemoryType, modbusAddress, modbusDataType, numberOfWordsForString, ZeroBasedAddressing, IsEnron, WordSwap, ByteSwap, maxPerPacket)
                    runtimeUpdateObject.UpdateDelegate = tag.DelegateForValueUpdate
                    listOfUpdates.Add(runtimeUpdateObject)

                    'Keep updated list on the number of points to poll in order to form the packet
                    Dim lengthPerPacketObject As ClassModbusAddressLength
                    ' Per address, the entry keeps the largest Length and the largest MaxPerPacket
                    ' of all tags there. For example, a 16-bit tag (1) and a non-Enron 32-bit tag
                    ' (2) at address 100 leave Length 2.
                    If objects.ListOfAddressesWithLength.ContainsKey(modbusAddress) Then
                        lengthPerPacketObject = objects.ListOfAddressesWithLength.Item(modbusAddress)
                        If lengthPerPacketObject.Length < runtimeUpdateObject.Length Then
                            lengthPerPacketObject.Length = runtimeUpdateObject.Length
                            'Reinsert value back in collection
                            objects.ListOfAddressesWithLength(modbusAddress) = lengthPerPacketObject
                        End If

                        If lengthPerPacketObject.MaxPerPacket < runtimeUpdateObject.MaxPerPacket Then
                            lengthPerPacketObject.MaxPerPacket = runtimeUpdateObject.MaxPerPacket
                            'Reinsert value back in collection
                            objects.ListOfAddressesWithLength(modbusAddress) = lengthPerPacketObject
                        End If
                    Else
                        lengthPerPacketObject = New ClassModbusAddressLength(runtimeUpdateObject.Length, runtimeUpdateObject.MaxPerPacket)
                        objects.ListOfAddressesWithLength.Add(modbusAddress, lengthPerPacketObject)
                    End If
                End If
            Next

            Dim PollingRatesValues As Dictionary(Of String, Object).ValueCollection
            Dim MemoryTypesValues As Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object).ValueCollection
            Dim AllDevicesList As SortedDictionary(Of Integer, Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object)).ValueCollection
            AllDevicesList = ModbusDevicesOrderedList.Values()

            ' Packet building runs only after every tag is placed, because SetupPollingOrder reads
            ' the complete address and length maps of each group.
            For Each sortedList In AllDevicesList
                MemoryTypesValues = sortedList.Values()
                For Each sortedListPerMemoryType In MemoryTypesValues
                    PollingRatesValues = sortedListPerMemoryType.Values()
                    For Each objects In PollingRatesValues
                        objects.SetupPollingOrder(DriverInterfaceName)
                    Next
                Next
            Next

            'SYSTEM ERROR and System Log Check (only if previously was "Not OK"
            If m_SystemErrorModbusConfig01 Then
                m_SystemErrorModbusConfig01 = False
                LogSystemError(0, False, "Modbus", m_LastNameForSystemError, "Configuration - 001", 1, "ClassDriverInterfaceModbusRuntime: TagConfigChange: OK")
            End If
        Catch ex As Exception
            'SYSTEM ERROR and System Log
            If Not m_SystemErrorModbusConfig01 Then
                'Some functionality is not working 
                'SYSTEM ERROR and System Log - "NOT OK" 
                m_SystemErrorModbusConfig01 = True
                ' The name is kept so that the later OK message reports the same interface as the
                ' failure.
                m_LastNameForSystemError = DriverInterfaceName
                LogSystemErrorWithStack(0, True, "Modbus", m_LastNameForSystemError, "Configuration - 001", 1, "ClassDriverInterfaceModbusRuntime: TagConfigChange: Exception: " & ex.Message)
            End If
        End Try
    End Sub

End Class

''' <summary>
''' One tag's view of a polled address: its settings, how many registers it covers, and its last
''' posted value and quality. UpdateValue uses these to decide whether to call UpdateDelegate with a
''' new value or only to signal a repeat.
''' </summary>
Public Class ClassDriverInterfaceModbusRuntimeAddressUpdate
    Friend UpdateDelegate As DelegateDriverInterfaceUpdateValues
    Friend Length As Integer
    Friend MaxPerPacket As Integer
    Private m_DriverInterfaceName As String
    Private m_DeviceAddress As Integer
    Private m_ModbusMemoryType As ClassParameterModbusTag.ModbusMemoryTypes
    Private m_ModbusAddress As Integer
    Private m_ZeroBasedAddressing As Boolean = True
    Private m_WordSwap As Boolean = False
    Private m_ByteSwap As Boolean = False
    Private m_ModbusDataType As ClassParameterModbusTag.ModbusDataTypes
    Private m_NumberOfWordsForString As Integer 'Only for ModbusDataTypes.StringType
    ''' <summary>
    ''' Record passed to the delegate: 0 name, 1 device, 2 memory type, 3 address, 4 data type, 5
    ''' zero-based flag, 6 value, 7 IsUInt32 flag, 8 word swap, 9 byte swap.
    ''' </summary>
    Private m_ValueUpdateArray(9) As Object
    ''' <summary>
    ''' Becomes True when the delegate throws and is never reset. From then on UpdateValue ignores
    ''' every call.
    ''' </summary>
    Private m_FailedUpdate As Boolean = False
    ''' <summary>
    ''' Distinguishes the first call, which always posts, from later calls, which are compared with
    ''' the previous value.
    ''' </summary>
    Friend PostedOnce As Boolean = False
    Private m_PrevQuality As Boolean
    Private m_PrevBooleanValue As Boolean
    Private m_PrevBooleanValueSet As Boolean = False
    Private m_PrevUShortValues() As UInt16
    Private m_PrevUIntegerValues() As UInt32
    Private m_PrevBooleanType As Boolean
    Private m_PrevUIntegerArrayType As Boolean

    Friend Function ModbusAddress() As Integer
        ModbusAddress = m_ModbusAddress
    End Function

    Public Sub New(ByVal NewDriverInterfaceName As String, ByVal NewDeviceAddress As Integer, ByVal NewModbusMemoryType As Integer, ByVal NewModbusAddress As Integer, ByVal NewModbusDataType As Integer, ByVal NewNumberOfWordsForString As Integer, ByVal NewZeroBasedAddressing As Boolean, ByVal IsEnron As Boolean, ByVal NewWordSwap As Boolean, ByVal NewByteSwap As Boolean, ByVal NewMaxPerPacket As Integer)
        Try
            m_DriverInterfaceName = NewDriverInterfaceName
            m_DeviceAddress = NewDeviceAddress
            m_ModbusMemoryType = CType(NewModbusMemoryType, ClassParameterModbusTag.ModbusMemoryTypes)
            m_ModbusAddress = NewModbusAddress
            m_ModbusDataType = CType(NewModbusDataType, ClassParameterModbusTag.ModbusDataTypes)
            m_NumberOfWordsForString = NewNumberOfWordsForString
            m_ZeroBasedAddressing = NewZeroBasedAddressing
            m_WordSwap = NewWordSwap
            m_ByteSwap = NewByteSwap
            MaxPerPacket = NewMaxPerPacket

            ' Length counts 16-bit registers. A non-Enron Float64Bit register tag gets 4 and an
            ' Enron one gets 2. Coils and inputs get 1, and memory types not listed keep 0.
            Select Case m_ModbusMemoryType
                Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus, ClassParameterModbusTag.ModbusMemoryTypes.InputStatus
                    Length = 1
                Case ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusMemoryTypes.InputRegister
                    Select Case m_ModbusDataType
                        Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger16Bit, ClassParameterModbusTag.ModbusDataTypes.Integer16BitAsBoolean
                            Length = 1
                        Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger32Bit, ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger32Bit, ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean, ClassParameterModbusTag.ModbusDataTypes.Float32Bit
                            If IsEnron Then
                                Length = 1
                            Else
                                Length = 2
                            End If
                        Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger64Bit, ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger64Bit, ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean, ClassParameterModbusTag.ModbusDataTypes.Float64Bit
                            If IsEnron Then
                                Length = 2
                            Else
                                Length = 4
                            End If
                        ' For strings the configured word count is the length, so a 10-word string
                        ' reserves 10 registers.
                        Case ClassParameterModbusTag.ModbusDataTypes.StringType
                            Length = NewNumberOfWordsForString
                    End Select
            End Select

            ' Slots 6 and 7 are left empty here and are written on each new value in UpdateValue.
            m_ValueUpdateArray(0) = m_DriverInterfaceName
            m_ValueUpdateArray(1) = m_DeviceAddress
            m_ValueUpdateArray(2) = m_ModbusMemoryType
            m_ValueUpdateArray(3) = m_ModbusAddress
            m_ValueUpdateArray(4) = m_ModbusDataType
            m_ValueUpdateArray(5) = m_ZeroBasedAddressing
            m_ValueUpdateArray(8) = m_WordSwap
            m_ValueUpdateArray(9) = m_ByteSwap

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Posts a value through UpdateDelegate, with the last argument False when the value or quality
    ''' is new and True when it repeats the previous post. For example, a good UInt16() {5} followed
    ''' by the same {5} gives False then True. A change of quality, of value type or of array length
    ''' always counts as new.
    ''' </summary>
    Friend Sub UpdateValue(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean, ByVal IsBoolean As Boolean, ByVal IsUInt32 As Boolean)
        Dim IsEqual As Boolean = False
        Dim Q As Integer

        If Not m_FailedUpdate Then
            Try
                ' Nothing has been posted yet, so the comparison is skipped and the value is
                ' posted below.
                If PostedOnce Then
                    'Check if this value already sent
                    If m_PrevQuality = Quality Then
                        'Quality is the same
                        If Quality Then
                            'Quality is good - check if this value is the same as the previous one posted
                            If Value IsNot Nothing Then
                                ' If the value type differs from the previous one (Boolean, UInt32
                                ' array, UInt16 array), the values are not compared and the new
                                ' value is posted.
                                If m_PrevBooleanType = IsBoolean And
                                   m_PrevUIntegerArrayType = IsUInt32 Then
                                    If IsBoolean Then
                                        If m_PrevBooleanValueSet Then
                                            If m_PrevBooleanValue = CBool(Value) Then
                                                Try
                                                    ' The repeat is signalled with the record as last
                                                    ' posted, because slot 6 still holds the earlier
                                                    ' equal value.
                                                    UpdateDelegate(m_ValueUpdateArray, TimeStamp, Quality, True)
                                                Catch ex As Exception
                                                    m_FailedUpdate = True
                                                End Try
                                                Exit Sub
                                            End If
                                        End If
                                    Else
                                        If IsUInt32 Then
                                            If m_PrevUIntegerValues IsNot Nothing Then
                                                Dim valueArray() As UInt32
                                                valueArray = CType(Value, UInt32())
                                                ' Arrays of different length are treated as changed
                                                ' and fall through to posting.
                                                If m_PrevUIntegerValues.GetLength(0) <> valueArray.GetLength(0) Then
                                                    'ok
                                                Else
                                                    IsEqual = True
                                                    For Q = 0 To valueArray.GetLength(0) - 1
                                                        If m_PrevUIntegerValues(Q) <> valueArray(Q) Then
                                                            IsEqual = False
                                                            Exit For
                                                        End If
                                                    Next
                                                    If IsEqual Then
                                                        'dont post value
                                                        Try
                                                            UpdateDelegate(m_ValueUpdateArray, TimeStamp, Quality, True)
                                                        Catch ex As Exception
                                                            m_FailedUpdate = True
                                                        End Try
                                                        Exit Sub
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If m_PrevUShortValues IsNot Nothing Then
                                                Dim valueArray() As UInt16
                                                valueArray = CType(Value, UInt16())
                                                If m_PrevUShortValues.GetLength(0) <> valueArray.GetLength(0) Then
                                                    'ok
                                                Else
                                                    IsEqual = True
                                                    For Q = 0 To valueArray.GetLength(0) - 1
                                                        If m_PrevUShortValues(Q) <> valueArray(Q) Then
                                                            IsEqual = False
                                                            Exit For
                                                        End If
                                                    Next
                                                    If IsEqual Then
                                                        'dont post value
                                                        Try
                                                            UpdateDelegate(m_ValueUpdateArray, TimeStamp, Quality, True)
                                                        Catch ex As Exception
                                                            m_FailedUpdate = True
                                                        End Try
                                                        Exit Sub
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' A good quality with no value is turned into bad quality. Because
                                ' the previous quality was good, this is then posted as a change.
                                Quality = False
                            End If
                        Else
                            'Quality is bad and already sent - don't send anything else
                            Try
                                ' Repeated bad quality only signals a repeat. The value is not
                                ' compared.
                                UpdateDelegate(m_ValueUpdateArray, TimeStamp, Quality, True)
                            Catch ex As Exception
                                m_FailedUpdate = True
                            End Try
                            Exit Sub
                        End If
                    End If
                Else
                    PostedOnce = True
                End If

                ' The posted quality and value type become the reference for the next call's
                ' comparison.
                m_PrevQuality = Quality
                m_PrevBooleanType = IsBoolean
                m_PrevUIntegerArrayType = IsUInt32

                If Quality Then
                    If m_PrevBooleanType Then
                        ' Only one of the three previous-value holders is kept, so a later
                        ' comparison reads the holder that matches the stored type.
                        m_PrevBooleanValue = CBool(Value)
                        m_PrevBooleanValueSet = True
                        m_PrevUShortValues = Nothing
                        m_PrevUIntegerValues = Nothing
                    Else
                        If m_PrevUIntegerArrayType Then
                            ' The caller's array reference is stored as it is, and later calls
                            ' compare against its contents.
                            m_PrevUIntegerValues = CType(Value, UInt32())
                            m_PrevBooleanValueSet = False
                            m_PrevUShortValues = Nothing
                        Else
                            m_PrevUShortValues = CType(Value, UInt16())
                            m_PrevBooleanValueSet = False
                            m_PrevUIntegerValues = Nothing
                        End If
                    End If
                Else
                    ' After bad quality no value is kept, so the next good value is posted even if
                    ' it equals an earlier one.
                    m_PrevBooleanValueSet = False
                    m_PrevUShortValues = Nothing
                    m_PrevUIntegerValues = Nothing
                End If

                ' The same array instance is handed to the delegate on every post, with slots 6
                ' and 7 overwritten each time.
                m_ValueUpdateArray(6) = Value
                m_ValueUpdateArray(7) = IsUInt32
                Try
                    UpdateDelegate(m_ValueUpdateArray, TimeStamp, Quality, False)
                Catch ex As Exception
                    m_FailedUpdate = True
                End Try
            Catch ex As Exception
                ' Errors outside the delegate call are only logged and do not set the failed flag,
                ' so the next call is processed again.
                If m_LogErrors Then LogError("ClassDriverInterfaceModbusRuntimeAddressUpdate: UpdateValue: Main Exception: " & ex.Message)
            End Try
        End If
    End Sub
End Class

''' <summary>
''' One polling group: all tags of one device, memory type and polling rate. It records when the
''' group was last polled and turns the tag addresses into read packets, each with the update
''' objects it feeds.
''' </summary>
Public Class ClassDriverInterfaceModbusRuntimeObjects
    Private m_SystemErrorModbusConfig02 As Boolean
    Private m_LastNameForSystemError As String = ""

    'Group variables that are grouped per polling rate and per address within each Polling rate 
    Private m_PollingRate As Double
    Private m_MemoryType As ClassParameterModbusTag.ModbusMemoryTypes
    Private m_IsEnron As Boolean = False
    ''' <summary>
    ''' Set far in the past so that the first TimeToPoll call returns True.
    ''' </summary>
    Friend LastPollTime As Date = Date.UtcNow.AddYears(-1000)
    ''' <summary>
    ''' These three lists run in parallel: index i holds a packet's start address, its register
    ''' count and its map of addresses to update lists.
    ''' </summary>
    Friend ListOfStartingAddressesForPoll As New List(Of Object)
    Friend ListOfLengthForPoll As New List(Of Object)
    Friend ListOfUpdates As New List(Of Object)
    ''' <summary>
    ''' Address to the update objects of every tag there. It is filled by TagConfigChange and read
    ''' by SetupUpdateAddress.
    ''' </summary>
    Friend ListOfAddressesForUpdate As New SortedDictionary(Of Integer, List(Of Object))
    ''' <summary>
    ''' Address to the largest length and MaxPerPacket among the tags there, kept in ascending
    ''' address order for packet building.
    ''' </summary>
    Friend ListOfAddressesWithLength As New SortedDictionary(Of Integer, ClassModbusAddressLength)

    Public Sub New(ByVal NewPollRate As Double, ByVal NewMemoryType As Integer, ByVal IsEnron As Boolean)
        m_PollingRate = NewPollRate
        m_MemoryType = CType(NewMemoryType, ClassParameterModbusTag.ModbusMemoryTypes)
        m_IsEnron = IsEnron
    End Sub

    ''' <summary>
    ''' Returns True and records the time when the rate has elapsed. With rate 5 and last poll
    ''' 10:00:00, 10:00:04 gives False and 10:00:05 gives True. A time earlier than the last poll,
    ''' as after a clock change, also polls at once.
    ''' </summary>
    Friend Function TimeToPoll(ByVal currentTime As DateTime) As Boolean
        Dim TestTime As Date

        If currentTime < LastPollTime Then
            LastPollTime = currentTime
            Return True
        End If

        TestTime = LastPollTime.AddSeconds(m_PollingRate)

        If currentTime >= TestTime Then
            LastPollTime = currentTime
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Walks addresses in ascending order and extends the open packet while its span stays within
    ''' the limit. Trace with MaxPerPacket 10 and non-Enron: address 10 with length 1, then 11 with
    ''' length 2, gives a span of 3 and length 3. Address 20 with length 1 gives a span of 11, which
    ''' is over 10, so packet (10, 3) is emitted and a new packet starts at 20. It ends as (20, 1).
    ''' </summary>
    Friend Sub SetupPollingOrder(ByVal DriverInterfaceName As String)
        Try
            ListOfStartingAddressesForPoll.Clear()
            ListOfLengthForPoll.Clear()
            ListOfUpdates.Clear()

            'Setup polling
            Dim currentAddress, currentLength, scanningAddress As Integer
            Dim startScanAddress, startLength As Integer
            Dim scanningLength As Integer
            Dim scanningLengthObject As ClassModbusAddressLength
            ' MinValue marks that no packet is open yet. MaxValue lets the first entry's limit
            ' always apply.
            startScanAddress = Int32.MinValue
            scanningLength = Int32.MaxValue

            For Each entry In ListOfAddressesWithLength
                currentAddress = entry.Key
                scanningLengthObject = entry.Value

                If m_IsEnron AndAlso (m_MemoryType = ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister Or m_MemoryType = ClassParameterModbusTag.ModbusMemoryTypes.InputRegister) Then
                    ' Enron register packets get a smaller limit. For example, MaxPerPacket 124
                    ' gives 124 / 2 - 2 = 60 registers. The limit only ever decreases here, so the
                    ' smallest limit seen in the open packet applies.
                    If scanningLength > (scanningLengthObject.MaxPerPacket / 2) - 2 Then scanningLength = CInt((scanningLengthObject.MaxPerPacket / 2) - 2)
                Else
                    'DEFAULT
                    If scanningLength > scanningLengthObject.MaxPerPacket Then scanningLength = scanningLengthObject.MaxPerPacket
                End If

                If startScanAddress = Int32.MinValue Then
                    startScanAddress = currentAddress
                    startLength = scanningLengthObject.Length
                    currentLength = startLength
                End If

                ' Span from the packet start to the end of this address's registers, for example
                ' 20 + 1 - 10 = 11.
                scanningAddress = currentAddress + scanningLengthObject.Length - startScanAddress

                If scanningAddress > scanningLength Then
                    'Send read command and update old addresses
                    ListOfStartingAddressesForPoll.Add(startScanAddress)
                    ListOfLengthForPoll.Add(currentLength)
                    SetupUpdateAddress(startScanAddress, currentLength)
                    'Setup next address read command
                    startScanAddress = currentAddress
                    startLength = scanningLengthObject.Length
                    currentLength = startLength
                    ' The new packet starts with this entry's MaxPerPacket as its limit. The Enron
                    ' check lowers it again on the next entry.
                    scanningLength = scanningLengthObject.MaxPerPacket
                Else
                    'Keep adding addresses
                    startLength = currentAddress - startScanAddress + scanningLengthObject.Length
                    If currentLength < startLength Then
                        currentLength = startLength
                    End If
                End If
            Next
            'Send remaining commands
            ListOfStartingAddressesForPoll.Add(startScanAddress)
            ListOfLengthForPoll.Add(currentLength)
            SetupUpdateAddress(startScanAddress, currentLength)

            If m_SystemErrorModbusConfig02 Then
                'This functionality is back to OK
                'SYSTEM ERROR and System Log - "OK"
                m_SystemErrorModbusConfig02 = False
                LogSystemError(0, False, "Modbus", m_LastNameForSystemError, "Configuration - 002", 2, "ClassDriverInterfaceModbusRuntimeObjects: SetupPollingOrder: OK")
            End If
        Catch ex As Exception
            If Not m_SystemErrorModbusConfig02 Then
                'This function is not working
                'SYSTEM ERROR and System Log - "NOT OK"
                m_SystemErrorModbusConfig02 = True
                m_LastNameForSystemError = DriverInterfaceName
                LogSystemErrorWithStack(0, True, "Modbus", m_LastNameForSystemError, "Configuration - 002", 2, "ClassDriverInterfaceModbusRuntimeObjects: SetupPollingOrder: Exception: " & ex.Message)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Collects, in address order, the update lists of all addresses inside one packet, for example
    ''' addresses 10 to 12 for packet (10, 3). Adding the result to ListOfUpdates keeps it at the
    ''' same index as that packet's start and length.
    ''' </summary>
    Private Sub SetupUpdateAddress(ByVal StartAddress As Integer, ByVal NumberOfPoints As Integer)
        Dim ListOfAddress As New SortedDictionary(Of Integer, List(Of Object))

        For X As Integer = StartAddress To StartAddress + NumberOfPoints - 1
            If ListOfAddressesForUpdate.ContainsKey(X) Then
                ListOfAddress.Add(X, ListOfAddressesForUpdate(X))
            End If
        Next
        ListOfUpdates.Add(ListOfAddress)
    End Sub

End Class

''' <summary>
''' A mutable class, so changing Length or MaxPerPacket on a fetched instance changes the entry held
''' in the dictionary.
''' </summary>
Public Class ClassModbusAddressLength
    Friend Length, MaxPerPacket As Integer

    Friend Sub New(ByVal NewLength As Integer, ByVal NewMaxPerPacket As Integer)
        Length = NewLength
        MaxPerPacket = NewMaxPerPacket
    End Sub

End Class

Public Module ModbusSlaveNetworkExtensions

    ''' <summary>
    ''' Runs the slave network's listen loop on a dedicated long-running task and returns that task.
    ''' Cancelling the token ends the loop, and the task then completes normally.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function ListenInBackgroundAsync(ByVal network As IModbusSlaveNetwork, ByVal cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task

        If network Is Nothing Then Throw New ArgumentNullException("network")

        ' Because the token is passed to StartNew, a token that is already cancelled leaves the
        ' task Canceled without running the body.
        Return Threading.Tasks.Task.Factory.StartNew(Sub()
                                                         ' On cancellation the network is disposed, which
                                                         ' ends the listen call. Ending the Using block
                                                         ' removes the registration once listening returns.
                                                         Using cancellationToken.Register(Sub() network.Dispose())
                                                             Try
                                                                 ' Wait blocks this dedicated thread until listening
                                                                 ' ends. Exceptions raised after cancellation is
                                                                 ' requested are swallowed, while others fault the
                                                                 ' returned task.
                                                                 network.ListenAsync(cancellationToken).Wait()
                                                             Catch ex As Exception When cancellationToken.IsCancellationRequested
                                                             End Try
                                                         End Using
                                                     End Sub,
                                                        cancellationToken,
                                                        Threading.Tasks.TaskCreationOptions.LongRunning,
                                                        Threading.Tasks.TaskScheduler.Default)
    End Function

End Module
