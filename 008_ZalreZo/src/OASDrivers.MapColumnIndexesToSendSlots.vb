' Builds, for one import, a label list and a zero-based slot number for every recognised column
' the file contains, and keeps all of it in the ClassCSVImportState passed by reference. Its one
' method first rejects input that has no Name column. It then runs a fixed sequence of presence
' tests. For a present column it appends a label to ParameterTypeStrings, reallocates ValuesArray
' one larger than the slot taken, stores that slot in the matching Send...Index field and advances
' NumberOfParameterTypesToSend. Names from UDIColumnNames get slots partway through the sequence,
' and the older and newer override type columns can share a single slot. Because every
' reallocation discards earlier contents, the mapping must run to completion before any row values
' are written into ValuesArray.
Partial Friend Class OASDrivers

    ''' <summary>
    ''' Assigns every recognised import column a slot in the set of values sent for each row. It
    ''' returns Nothing on success. If the Name column was not found, it returns a two-element array
    ''' with "Error" first and the message second. Only the presence of each column is tested: each
    ''' XIndex is compared with -1, and its value, the column's position in the file, is never used
    ''' as a slot number. Slots are handed out in the fixed order of the blocks below, not in the
    ''' order the columns appear in the file. Example: with Driver in file column 0 and Name in file
    ''' column 3, and the counter starting at 0, Name gets slot 0 and Driver gets slot 1.
    ''' </summary>
    Private Shared Function MapColumnIndexesToSendSlots(ByRef state As ClassCSVImportState) As String()
        ' This check runs before anything in state is touched. An error return therefore leaves
        ' ParameterTypeStrings, the counter, ValuesArray and every Send...Index field exactly as
        ' they came in. The caller must test for the array before reading any of them.
        If state.NameIndex < 0 Then
            ' The array always has two elements, the marker "Error" at index 0 and the message at
            ' index 1. Checking index 0 is therefore enough to tell it from the Nothing returned
            ' on success.
            Return {"Error", "No Driver Interfaces were imported.  Name column is required"}
        End If

        ' Because of the early return above, this branch always runs. Name therefore always takes
        ' the first slot handed out, equal to the counter's value on entry.
        If state.NameIndex > -1 Then 'Name
            ' The literal added is the label the slot is sent under, and it is the only label the
            ' slot carries. Changing the spelling of any of these literals, including irregular
            ' ones such as "MQTTProtcolVersion" and "mySQLPort", changes what is sent.
            state.ParameterTypeStrings.Add("Name")
            ' ReDim without Preserve allocates a fresh array and drops any values already in
            ' ValuesArray. Row values can therefore only be written after all mapping is finished.
            ' The upper bound used is the count before the increment, so once the counter is
            ' incremented the array length equals the new count. Example: counter at 0, ReDim(0)
            ' gives length 1, and the counter becomes 1.
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            ' Recorded before the increment, so this is the zero-based slot being taken. If
            ' ParameterTypeStrings held as many entries as the counter on entry (for example, both
            ' empty), the name just added sits at this same index in the list.
            state.SendNameIndex = state.NumberOfParameterTypesToSend
            ' The increment must come last in each block. Every later block relies on the counter
            ' pointing at the next free slot when it starts.
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Every block from here on repeats the four steps of the Name block in the same order: add
        ' the name, resize the array, record the slot, increment the counter. Removing or moving a
        ' block renumbers the slots of every block after it, for any file that contains that
        ' column. Code that fills or reads values should go through the Send...Index fields, not
        ' fixed numbers. When a column's XIndex is -1, its Send...Index field is left unchanged
        ' here.
        If state.DriverIndex > -1 Then 'Driver
            ' Driver is test 1, counting the Name test as test 0. Its slot is therefore always the
            ' entry counter plus 1. With the counter at 0 it gets slot 1, even when Driver is the
            ' first column of the file.
            state.ParameterTypeStrings.Add("Driver")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDriverIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 2: with the counter at 0 on entry, Enable gets slot 2 when Driver is present and
        ' slot 1 when it is not. Only earlier columns that are present use up numbers.
        If state.EnableIndex > -1 Then 'Enable
            state.ParameterTypeStrings.Add("Enable")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendEnableIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter starting at 0, EnableByTag can land anywhere from slot 1 to slot 3.
        ' Name always counts, and Driver and Enable each add one if present.
        If state.EnableByTagIndex > -1 Then 'EnableByTag
            state.ParameterTypeStrings.Add("EnableByTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendEnableByTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' EnableByTag and EnableTag are tested independently. With the counter at 0 and only Name,
        ' EnableByTag and EnableTag present, they take slots 1 and 2 in that order.
        If state.EnableTagIndex > -1 Then 'EnableTag
            state.ParameterTypeStrings.Add("EnableTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendEnableTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 5 ends the opening group. With the counter at 0 and Name through
        ' GoodQualityWhenDisabled all present, this takes slot 5 and leaves the counter at 6.
        If state.GoodQualityWhenDisabledIndex > -1 Then 'GoodQualityWhenDisabled
            state.ParameterTypeStrings.Add("GoodQualityWhenDisabled")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendGoodQualityWhenDisabledIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Each Comm_ setting and its ...Tag partner are checked separately. A file can carry
        ' either one without the other, and only the columns actually present take slots.
        If state.Comm_BadIndex > -1 Then 'Comm_Bad
            ' Test 6: with every opening column present and the counter at 0, Comm_Bad takes slot
            ' 6. Each opening column missing from the file lowers it by one.
            state.ParameterTypeStrings.Add("Comm_Bad")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' If Comm_BadTag is present without Comm_Bad, it takes the number Comm_Bad would have
        ' used. Neither Send field can be assumed to be one more than the other.
        If state.Comm_BadTagIndex > -1 Then 'Comm_BadTag
            state.ParameterTypeStrings.Add("Comm_BadTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Comm_Good's slot is one, two or three above the last present opening column, depending
        ' on how many of Comm_Bad and Comm_BadTag came in.
        If state.Comm_GoodIndex > -1 Then 'Comm_Good
            state.ParameterTypeStrings.Add("Comm_Good")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Because these tests are consecutive, when both Comm_Good and Comm_GoodTag are present
        ' the "Comm_GoodTag" label sits directly after "Comm_Good" in ParameterTypeStrings.
        If state.Comm_GoodTagIndex > -1 Then 'Comm_GoodTag
            state.ParameterTypeStrings.Add("Comm_GoodTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Example with the counter at 0, no user-defined names, and only Name, Comm_Good and
        ' Comm_Buffering present: they take slots 0, 1 and 2, the counter ends at 3 and
        ' ValuesArray has length 3.
        If state.Comm_BufferingIndex > -1 Then 'Comm_Buffering
            state.ParameterTypeStrings.Add("Comm_Buffering")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BufferingIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 11: with the counter at 0 and every earlier column present, Comm_BufferingTag takes
        ' slot 11. Nothing ties its slot to the Comm_Buffering slot except the order of these two
        ' tests.
        If state.Comm_BufferingTagIndex > -1 Then 'Comm_BufferingTag
            state.ParameterTypeStrings.Add("Comm_BufferingTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BufferingTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Starts eight tests that alternate a Comm_Bad counter column with its Tag partner. Each
        ' one that is present adds exactly one label, one slot and one to the counter.
        If state.Comm_BadCountIndex > -1 Then 'Comm_BadCount
            state.ParameterTypeStrings.Add("Comm_BadCount")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadCountIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Comm_BadCountTag present, this gets slot 1, the
        ' same number Comm_BadCount would have taken had it been the only optional column.
        If state.Comm_BadCountTagIndex > -1 Then 'Comm_BadCountTag
            state.ParameterTypeStrings.Add("Comm_BadCountTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadCountTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 14: its slot equals the entry counter plus the number of present columns among
        ' tests 0 through 13, so it ranges from entry+1 to entry+14.
        If state.Comm_BadReadCountIndex > -1 Then 'Comm_BadReadCount
            state.ParameterTypeStrings.Add("Comm_BadReadCount")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadReadCountIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' A file that lists Comm_BadReadCountTag before Comm_BadReadCount still gives
        ' Comm_BadReadCount the lower slot. These tests, not the file order, decide the numbering.
        If state.Comm_BadReadCountTagIndex > -1 Then 'Comm_BadReadCountTag
            state.ParameterTypeStrings.Add("Comm_BadReadCountTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadReadCountTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, Comm_BadCount and Comm_BadTime present,
        ' Comm_BadTime takes slot 2. The skipped Comm_BadReadCount pair leaves no gap in the
        ' numbering.
        If state.Comm_BadTimeIndex > -1 Then 'Comm_BadTime
            state.ParameterTypeStrings.Add("Comm_BadTime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadTimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 17: with all earlier columns present and the counter at 0, Comm_BadTimeTag gets
        ' slot 17 and the counter becomes 18.
        If state.Comm_BadTimeTagIndex > -1 Then 'Comm_BadTimeTag
            state.ParameterTypeStrings.Add("Comm_BadTimeTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadTimeTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' An XIndex of 0, meaning the first column of the file, passes the > -1 test just as any
        ' higher index does. Only -1 or below skips the block.
        If state.Comm_BadWriteCountIndex > -1 Then 'Comm_BadWriteCount
            state.ParameterTypeStrings.Add("Comm_BadWriteCount")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadWriteCountIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Last of the Comm_Bad counter group. If all eight of its columns are present, they occupy
        ' eight consecutive slots ending here, and the counter rises by eight across them.
        If state.Comm_BadWriteCountTagIndex > -1 Then 'Comm_BadWriteCountTag
            state.ParameterTypeStrings.Add("Comm_BadWriteCountTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_BadWriteCountTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 20 opens the Comm_Good counter group. It keeps the order of the Comm_Bad group
        ' above: Count, ReadCount, Time, WriteCount, each followed by its Tag.
        If state.Comm_GoodCountIndex > -1 Then 'Comm_GoodCount
            state.ParameterTypeStrings.Add("Comm_GoodCount")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodCountIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, Comm_GoodCount and Comm_GoodCountTag present, the
        ' pair takes slots 1 and 2.
        If state.Comm_GoodCountTagIndex > -1 Then 'Comm_GoodCountTag
            state.ParameterTypeStrings.Add("Comm_GoodCountTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodCountTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 22: the slot is at most entry+22, reached only when every column from Name through
        ' Comm_GoodCountTag is present.
        If state.Comm_GoodReadCountIndex > -1 Then 'Comm_GoodReadCount
            state.ParameterTypeStrings.Add("Comm_GoodReadCount")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodReadCountIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' When Comm_GoodReadCount and this column are both present, this slot is exactly one
        ' higher. When only this one is present, it takes the slot the other would have had.
        If state.Comm_GoodReadCountTagIndex > -1 Then 'Comm_GoodReadCountTag
            state.ParameterTypeStrings.Add("Comm_GoodReadCountTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodReadCountTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 24: with the counter at 0 and all earlier columns present, Comm_GoodTime takes slot
        ' 24.
        If state.Comm_GoodTimeIndex > -1 Then 'Comm_GoodTime
            state.ParameterTypeStrings.Add("Comm_GoodTime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodTimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' The Send field set here holds a position in ValuesArray and ParameterTypeStrings, not a
        ' file column. It can therefore differ from Comm_GoodTimeTagIndex for the same column.
        If state.Comm_GoodTimeTagIndex > -1 Then 'Comm_GoodTimeTag
            state.ParameterTypeStrings.Add("Comm_GoodTimeTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodTimeTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, only Name and Comm_GoodWriteCount present gives slot 1. Adding
        ' all six earlier Comm_Good columns pushes it to slot 7.
        If state.Comm_GoodWriteCountIndex > -1 Then 'Comm_GoodWriteCount
            state.ParameterTypeStrings.Add("Comm_GoodWriteCount")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodWriteCountIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 27 ends the Comm_Good group. If all eight of its columns are present, they fill
        ' eight consecutive slots.
        If state.Comm_GoodWriteCountTagIndex > -1 Then 'Comm_GoodWriteCountTag
            state.ParameterTypeStrings.Add("Comm_GoodWriteCountTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_GoodWriteCountTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 28: Comm_CountReset and its Tag come after both counter groups. With all earlier
        ' columns present and the counter at 0, this is slot 28.
        If state.Comm_CountResetIndex > -1 Then 'Comm_CountReset
            state.ParameterTypeStrings.Add("Comm_CountReset")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_CountResetIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' If Comm_CountReset is absent, Comm_CountResetTag takes the slot it would have had. The
        ' two are adjacent in ValuesArray only when both are present.
        If state.Comm_CountResetTagIndex > -1 Then 'Comm_CountResetTag
            state.ParameterTypeStrings.Add("Comm_CountResetTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendComm_CountResetTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 30 starts the connection columns. From here on, each slot equals the entry counter
        ' plus the count of present columns tested before it.
        If state.ConnectionIndex > -1 Then 'Connection
            state.ParameterTypeStrings.Add("Connection")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendConnectionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name, Connection and Simulation
        ' present, Simulation gets slot 2 and ValuesArray ends with length 3.
        If state.SimulationIndex > -1 Then 'Simulation
            state.ParameterTypeStrings.Add("Simulation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSimulationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 32: with everything before it present and the counter at 0, IPAddress takes slot
        ' 32.
        If state.IPAddressIndex > -1 Then 'IPAddress
            state.ParameterTypeStrings.Add("IPAddress")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendIPAddressIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' A file with both IPAddress and MachineName gives them adjacent slots in that order,
        ' whichever of them comes first in the file.
        If state.MachineNameIndex > -1 Then 'MachineName
            state.ParameterTypeStrings.Add("MachineName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMachineNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' TCPPortNumber and the later Failover_TCPPortNumber are tested separately and get
        ' unrelated slots. The presence of one does not imply the other.
        If state.TCPPortNumberIndex > -1 Then 'TCPPortNumber
            state.ParameterTypeStrings.Add("TCPPortNumber")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendTCPPortNumberIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 35: SerialPortNumber ranges from entry+1 to entry+35, depending on how many earlier
        ' columns the file contains.
        If state.SerialPortNumberIndex > -1 Then 'SerialPortNumber
            state.ParameterTypeStrings.Add("SerialPortNumber")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSerialPortNumberIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' SerialPortName is tested separately from SerialPortNumber. A file may carry either, both
        ' or neither, and only those present take slots.
        If state.SerialPortNameIndex > -1 Then 'SerialPortName
            state.ParameterTypeStrings.Add("SerialPortName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSerialPortNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and SerialType present, SerialType gets slot 1 and
        ' the counter ends at 2.
        If state.SerialTypeIndex > -1 Then 'SerialType
            state.ParameterTypeStrings.Add("SerialType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSerialTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 38: ModbusEthernetType is mapped here, far ahead of ModbusType. Their slots are
        ' adjacent only if no column tested in between is present.
        If state.ModbusEthernetTypeIndex > -1 Then 'ModbusEthernetType
            state.ParameterTypeStrings.Add("ModbusEthernetType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendModbusEthernetTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 39: with every earlier column present and the counter at 0, BaudRate takes slot 39.
        If state.BaudRateIndex > -1 Then 'BaudRate
            state.ParameterTypeStrings.Add("BaudRate")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBaudRateIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' When BaudRate, DataBits, Parity and StopBits are all present, they take four consecutive
        ' slots in that order, whatever their order in the file.
        If state.DataBitsIndex > -1 Then 'DataBits
            state.ParameterTypeStrings.Add("DataBits")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDataBitsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, DataBits and Parity present, Parity gets slot 2.
        If state.ParityIndex > -1 Then 'Parity
            state.ParameterTypeStrings.Add("Parity")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendParityIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 42: StopBits is the last of the four serial framing tests. Its slot is at most
        ' entry+42.
        If state.StopBitsIndex > -1 Then 'StopBits
            state.ParameterTypeStrings.Add("StopBits")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendStopBitsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Each block, this one included, runs its ReDim even though the next present column
        ' discards the array it makes. Only the last ReDim that runs decides the final size.
        If state.NumberOfRetriesIndex > -1 Then 'NumberOfRetries
            state.ParameterTypeStrings.Add("NumberOfRetries")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendNumberOfRetriesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 44: with all earlier columns present and the counter at 0,
        ' NumberOfBadMessagesToOffline gets slot 44.
        If state.NumberOfBadMessagesToOfflineIndex > -1 Then 'NumberOfBadMessagesToOffline
            state.ParameterTypeStrings.Add("NumberOfBadMessagesToOffline")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendNumberOfBadMessagesToOfflineIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and OfflineOnError present, OfflineOnError takes
        ' slot 1, the same as any single optional column tested before the user-defined names.
        If state.OfflineOnErrorIndex > -1 Then 'OfflineOnError
            state.ParameterTypeStrings.Add("OfflineOnError")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOfflineOnErrorIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 46: the slot is one above the nearest earlier present column, or one above Name's
        ' slot if no other earlier column is present.
        If state.CheckToReturnToOnlineRateIndex > -1 Then 'CheckToReturnToOnlineRate
            state.ParameterTypeStrings.Add("CheckToReturnToOnlineRate")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendCheckToReturnToOnlineRateIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 47: ABLogixProcessorType and ABClassicProcessorType are separate tests. A file with
        ' both gets two labels and two slots, with the Logix one first.
        If state.ABLogixProcessorTypeIndex > -1 Then 'ABLogixProcessorType
            state.ParameterTypeStrings.Add("ABLogixProcessorType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendABLogixProcessorTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and ABClassicProcessorType present, it takes slot 1.
        ' With ABLogixProcessorType also present, it takes slot 2.
        If state.ABClassicProcessorTypeIndex > -1 Then 'ABClassicProcessorType
            state.ParameterTypeStrings.Add("ABClassicProcessorType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendABClassicProcessorTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 49: with all earlier columns present and the counter at 0, SiemensProcessorType
        ' takes slot 49.
        If state.SiemensProcessorTypeIndex > -1 Then 'SiemensProcessorType
            state.ParameterTypeStrings.Add("SiemensProcessorType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSiemensProcessorTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' SiemensLinkType directly follows SiemensProcessorType in the test order, so when both
        ' are present their slots differ by one.
        If state.SiemensLinkTypeIndex > -1 Then 'SiemensLinkType
            state.ParameterTypeStrings.Add("SiemensLinkType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSiemensLinkTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 51: Backplane and Slot are tested here, separately from SiemensRack and SiemensSlot
        ' just below, so a file may carry any mix of the four.
        If state.BackplaneIndex > -1 Then 'Backplane
            state.ParameterTypeStrings.Add("Backplane")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBackplaneIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' The label added is "Slot". Like every Send field, SendSlotIndex receives the position
        ' taken in ValuesArray, not anything read from the column.
        If state.SlotIndex > -1 Then 'Slot
            state.ParameterTypeStrings.Add("Slot")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSlotIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 53: with the counter at 0 and all earlier columns present, SiemensRack gets slot
        ' 53.
        If state.SiemensRackIndex > -1 Then 'SiemensRack
            state.ParameterTypeStrings.Add("SiemensRack")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSiemensRackIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, SiemensRack and SiemensSlot present, the pair takes
        ' slots 1 and 2.
        If state.SiemensSlotIndex > -1 Then 'SiemensSlot
            state.ParameterTypeStrings.Add("SiemensSlot")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSiemensSlotIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Simulate is a different column from Simulation and is tested at position 55 rather than
        ' 31. When both are present they get separate labels and separate slots.
        If state.SimulateIndex > -1 Then 'Simulate
            state.ParameterTypeStrings.Add("Simulate")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSimulateIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 56: Gateway's slot ranges from entry+1 to entry+56.
        If state.GatewayIndex > -1 Then 'Gateway
            state.ParameterTypeStrings.Add("Gateway")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendGatewayIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 57: with every earlier column present and the counter at 0, ABDriver takes slot 57,
        ' and the counter then stands at 58.
        If state.ABDriverIndex > -1 Then 'ABDriver
            state.ParameterTypeStrings.Add("ABDriver")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendABDriverIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' From here on, slot numbers depend on how many of the optional columns above the file
        ' contained. The same setting can land in a different slot from one file to the next.
        If state.TransactionTimeoutIndex > -1 Then 'TransactionTimeout
            ' Test 58: with every earlier column present and the counter at 0, TransactionTimeout
            ' gets slot 58. With only Name before it, it gets slot 1.
            state.ParameterTypeStrings.Add("TransactionTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendTransactionTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' TransactionTimeout and ConnectionTimeout are independent tests. When both are present
        ' they get consecutive slots, with TransactionTimeout first.
        If state.ConnectionTimeoutIndex > -1 Then 'ConnectionTimeout
            state.ParameterTypeStrings.Add("ConnectionTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendConnectionTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 60: AB_CSP_TCPPortNumber is mapped apart from TCPPortNumber at test 34, so each
        ' keeps its own label and slot.
        If state.AB_CSP_TCPPortNumberIndex > -1 Then 'AB_CSP_TCPPortNumber
            state.ParameterTypeStrings.Add("AB_CSP_TCPPortNumber")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAB_CSP_TCPPortNumberIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, AB_CSP_TCPPortNumber and AB_EIP_TCPPortNumber
        ' present, they take slots 1 and 2.
        If state.AB_EIP_TCPPortNumberIndex > -1 Then 'AB_EIP_TCPPortNumber
            state.ParameterTypeStrings.Add("AB_EIP_TCPPortNumber")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAB_EIP_TCPPortNumberIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 62: with all earlier columns present and the counter at 0, SSL gets slot 62.
        If state.SSLIndex > -1 Then 'SSL
            state.ParameterTypeStrings.Add("SSL")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSSLIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' When SSL and TLSVersion are both present, their labels sit next to each other in
        ' ParameterTypeStrings, with SSL first.
        If state.TLSVersionIndex > -1 Then 'TLSVersion
            state.ParameterTypeStrings.Add("TLSVersion")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendTLSVersionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 64: UserName is distinct from the later DBUserName, Failover_UserName and
        ' OPCUAUsername columns. Each one that is present gets its own slot.
        If state.UserNameIndex > -1 Then 'UserName
            state.ParameterTypeStrings.Add("UserName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendUserNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Password present, Password takes slot 1.
        If state.PasswordIndex > -1 Then 'Password
            state.ParameterTypeStrings.Add("Password")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 66: KeepAliveTime's slot is one above the nearest earlier present column.
        If state.KeepAliveTimeIndex > -1 Then 'KeepAliveTime
            state.ParameterTypeStrings.Add("KeepAliveTime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKeepAliveTimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, KeepAliveTime and SessionExpiryInterval present,
        ' SessionExpiryInterval gets slot 2.
        If state.SessionExpiryIntervalIndex > -1 Then 'SessionExpiryInterval
            state.ParameterTypeStrings.Add("SessionExpiryInterval")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSessionExpiryIntervalIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 68: ReconnectTime is tested separately from DBReconnectTime further down, so the
        ' two never share a slot.
        If state.ReconnectTimeIndex > -1 Then 'ReconnectTime
            state.ParameterTypeStrings.Add("ReconnectTime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendReconnectTimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, MQTTBufferTimeout takes slot 69.
        If state.MQTTBufferTimeoutIndex > -1 Then 'MQTTBufferTimeout
            state.ParameterTypeStrings.Add("MQTTBufferTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMQTTBufferTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' MQTTBufferTimeout and MQTTMaxBufferMessages are consecutive tests, so when both are
        ' present their slots are one apart.
        If state.MQTTMaxBufferMessagesIndex > -1 Then 'MQTTMaxBufferMessages
            state.ParameterTypeStrings.Add("MQTTMaxBufferMessages")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMQTTMaxBufferMessagesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 71: RetainMessages is the last test before the Kafka group. With all earlier
        ' columns present and the counter at 0, it takes slot 71.
        If state.RetainMessagesIndex > -1 Then 'RetainMessages
            state.ParameterTypeStrings.Add("RetainMessages")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendRetainMessagesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Each Kafka setting and its Failover_ counterpart are independent columns. The failover
        ' ones are mapped further down, after Kafka_TransactionTimeoutMs, so their slots never sit
        ' next to the primary ones.
        If state.Kafka_BootstrapServersIndex > -1 Then 'Kafka_BootstrapServers
            ' Test 72: with every earlier column present and the counter at 0,
            ' Kafka_BootstrapServers takes slot 72. Its failover counterpart is test 102, so with
            ' every column in between also present the two slots are 30 apart.
            state.ParameterTypeStrings.Add("Kafka_BootstrapServers")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_BootstrapServersIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Kafka_SecurityProtocol present, it takes slot 1.
        If state.Kafka_SecurityProtocolIndex > -1 Then 'Kafka_SecurityProtocol
            state.ParameterTypeStrings.Add("Kafka_SecurityProtocol")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SecurityProtocolIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 74: the slot stored in SendKafka_SaslMechanismIndex is at most entry+74.
        If state.Kafka_SaslMechanismIndex > -1 Then 'Kafka_SaslMechanism
            state.ParameterTypeStrings.Add("Kafka_SaslMechanism")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SaslMechanismIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' When Kafka_SaslUsername and Kafka_SaslPassword are both present, the username label
        ' comes first and their slots differ by one.
        If state.Kafka_SaslUsernameIndex > -1 Then 'Kafka_SaslUsername
            state.ParameterTypeStrings.Add("Kafka_SaslUsername")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SaslUsernameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 76: Kafka_SaslPassword and Kafka_Failover_SaslPassword, test 106, are separate
        ' labels. Each is mapped only when its own column is present.
        If state.Kafka_SaslPasswordIndex > -1 Then 'Kafka_SaslPassword
            state.ParameterTypeStrings.Add("Kafka_SaslPassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SaslPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and all earlier columns present, Kafka_SslCaLocation gets slot 77.
        If state.Kafka_SslCaLocationIndex > -1 Then 'Kafka_SslCaLocation
            state.ParameterTypeStrings.Add("Kafka_SslCaLocation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SslCaLocationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Kafka_SslCaLocation and Kafka_SslCaPem are tested one after the other and independently,
        ' so a file may carry either one without the other.
        If state.Kafka_SslCaPemIndex > -1 Then 'Kafka_SslCaPem
            state.ParameterTypeStrings.Add("Kafka_SslCaPem")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SslCaPemIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 79: with everything before it present and the counter at 0,
        ' Kafka_SslCertificateLocation takes slot 79.
        If state.Kafka_SslCertificateLocationIndex > -1 Then 'Kafka_SslCertificateLocation
            state.ParameterTypeStrings.Add("Kafka_SslCertificateLocation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SslCertificateLocationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, Kafka_SslCertificateLocation and
        ' Kafka_SslCertificatePem present, they take slots 1 and 2.
        If state.Kafka_SslCertificatePemIndex > -1 Then 'Kafka_SslCertificatePem
            state.ParameterTypeStrings.Add("Kafka_SslCertificatePem")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SslCertificatePemIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 81: Kafka_SslKeyLocation's slot ranges from entry+1 to entry+81.
        If state.Kafka_SslKeyLocationIndex > -1 Then 'Kafka_SslKeyLocation
            state.ParameterTypeStrings.Add("Kafka_SslKeyLocation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SslKeyLocationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Kafka_SslKeyPassword sits between the key location and key PEM tests. With all three
        ' present, its slot is the middle of three consecutive numbers.
        If state.Kafka_SslKeyPasswordIndex > -1 Then 'Kafka_SslKeyPassword
            state.ParameterTypeStrings.Add("Kafka_SslKeyPassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SslKeyPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and every earlier column present, Kafka_SslKeyPem takes slot 83.
        If state.Kafka_SslKeyPemIndex > -1 Then 'Kafka_SslKeyPem
            state.ParameterTypeStrings.Add("Kafka_SslKeyPem")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SslKeyPemIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 84: Kafka_SslKeystoreLocation and the next test, Kafka_SslKeystorePassword, close
        ' the primary Kafka security run.
        If state.Kafka_SslKeystoreLocationIndex > -1 Then 'Kafka_SslKeystoreLocation
            state.ParameterTypeStrings.Add("Kafka_SslKeystoreLocation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SslKeystoreLocationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Kafka_SslKeystorePassword present, it takes slot
        ' 1. Its failover counterpart is test 115.
        If state.Kafka_SslKeystorePasswordIndex > -1 Then 'Kafka_SslKeystorePassword
            state.ParameterTypeStrings.Add("Kafka_SslKeystorePassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SslKeystorePasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 86: with all earlier columns present and the counter at 0, Kafka_Acks gets slot 86.
        If state.Kafka_AcksIndex > -1 Then 'Kafka_Acks
            state.ParameterTypeStrings.Add("Kafka_Acks")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_AcksIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Kafka_BatchNumMessages and Kafka_BatchSize are separate columns. When both are present
        ' they get consecutive slots in that order.
        If state.Kafka_BatchNumMessagesIndex > -1 Then 'Kafka_BatchNumMessages
            state.ParameterTypeStrings.Add("Kafka_BatchNumMessages")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_BatchNumMessagesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Kafka_BatchSize present, Kafka_BatchSize gets
        ' slot 1.
        If state.Kafka_BatchSizeIndex > -1 Then 'Kafka_BatchSize
            state.ParameterTypeStrings.Add("Kafka_BatchSize")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_BatchSizeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 89: Kafka_ClientId is a separate column from the later ClientID and gets its own
        ' label even when both are present.
        If state.Kafka_ClientIdIndex > -1 Then 'Kafka_ClientId
            state.ParameterTypeStrings.Add("Kafka_ClientId")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_ClientIdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Kafka_CompressionType takes slot
        ' 90.
        If state.Kafka_CompressionTypeIndex > -1 Then 'Kafka_CompressionType
            state.ParameterTypeStrings.Add("Kafka_CompressionType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_CompressionTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 91: Kafka_LingerMs's slot is one above the nearest earlier present column.
        If state.Kafka_LingerMsIndex > -1 Then 'Kafka_LingerMs
            state.ParameterTypeStrings.Add("Kafka_LingerMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_LingerMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, Kafka_LingerMs and Kafka_MaxInFlight present,
        ' Kafka_MaxInFlight takes slot 2.
        If state.Kafka_MaxInFlightIndex > -1 Then 'Kafka_MaxInFlight
            state.ParameterTypeStrings.Add("Kafka_MaxInFlight")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_MaxInFlightIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 93: with all earlier columns present and the counter at 0, Kafka_MessageMaxBytes
        ' gets slot 93.
        If state.Kafka_MessageMaxBytesIndex > -1 Then 'Kafka_MessageMaxBytes
            state.ParameterTypeStrings.Add("Kafka_MessageMaxBytes")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_MessageMaxBytesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Kafka_MessageTimeoutMs directly follows Kafka_MessageMaxBytes, so when both are present
        ' their slots are adjacent.
        If state.Kafka_MessageTimeoutMsIndex > -1 Then 'Kafka_MessageTimeoutMs
            state.ParameterTypeStrings.Add("Kafka_MessageTimeoutMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_MessageTimeoutMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 95: Kafka_QueueBufferingMaxKbytes ranges from entry+1 to entry+95.
        If state.Kafka_QueueBufferingMaxKbytesIndex > -1 Then 'Kafka_QueueBufferingMaxKbytes
            state.ParameterTypeStrings.Add("Kafka_QueueBufferingMaxKbytes")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_QueueBufferingMaxKbytesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and the two Kafka_QueueBuffering columns present,
        ' this one takes slot 2.
        If state.Kafka_QueueBufferingMaxMessagesIndex > -1 Then 'Kafka_QueueBufferingMaxMessages
            state.ParameterTypeStrings.Add("Kafka_QueueBufferingMaxMessages")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_QueueBufferingMaxMessagesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 97: Kafka_RequestTimeoutMs is distinct from Snowflake_RequestTimeoutMs further
        ' down. Each is mapped only from its own index.
        If state.Kafka_RequestTimeoutMsIndex > -1 Then 'Kafka_RequestTimeoutMs
            state.ParameterTypeStrings.Add("Kafka_RequestTimeoutMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_RequestTimeoutMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0,
        ' Kafka_SocketConnectionSetupTimeoutMs takes slot 98.
        If state.Kafka_SocketConnectionSetupTimeoutMsIndex > -1 Then 'Kafka_SocketConnectionSetupTimeoutMs
            state.ParameterTypeStrings.Add("Kafka_SocketConnectionSetupTimeoutMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SocketConnectionSetupTimeoutMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 99: Kafka_SocketKeepaliveEnable sits between the two other Kafka_Socket tests. When
        ' all three are present they take three consecutive slots, with this one in the middle.
        If state.Kafka_SocketKeepaliveEnableIndex > -1 Then 'Kafka_SocketKeepaliveEnable
            state.ParameterTypeStrings.Add("Kafka_SocketKeepaliveEnable")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SocketKeepaliveEnableIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Kafka_SocketTimeoutMs present, it takes slot 1.
        If state.Kafka_SocketTimeoutMsIndex > -1 Then 'Kafka_SocketTimeoutMs
            state.ParameterTypeStrings.Add("Kafka_SocketTimeoutMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SocketTimeoutMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 101, the last test before the Kafka failover run: with all earlier columns present
        ' and the counter at 0, Kafka_TransactionTimeoutMs gets slot 101.
        If state.Kafka_TransactionTimeoutMsIndex > -1 Then 'Kafka_TransactionTimeoutMs
            state.ParameterTypeStrings.Add("Kafka_TransactionTimeoutMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_TransactionTimeoutMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 102: with the counter at 0 and only Name and Kafka_Failover_BootstrapServers
        ' present, it takes slot 1. Its slot does not depend on whether the primary column is
        ' present, except that a present primary pushes it up by one.
        If state.Kafka_Failover_BootstrapServersIndex > -1 Then 'Kafka_Failover_BootstrapServers
            state.ParameterTypeStrings.Add("Kafka_Failover_BootstrapServers")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_BootstrapServersIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' The failover run from here to Kafka_Failover_SslKeystorePassword keeps the order of the
        ' primary run that starts at Kafka_BootstrapServers. Each run has fourteen tests.
        If state.Kafka_Failover_SecurityProtocolIndex > -1 Then 'Kafka_Failover_SecurityProtocol
            state.ParameterTypeStrings.Add("Kafka_Failover_SecurityProtocol")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SecurityProtocolIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 104: with all earlier columns present and the counter at 0,
        ' Kafka_Failover_SaslMechanism takes slot 104.
        If state.Kafka_Failover_SaslMechanismIndex > -1 Then 'Kafka_Failover_SaslMechanism
            state.ParameterTypeStrings.Add("Kafka_Failover_SaslMechanism")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SaslMechanismIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' When Kafka_SaslUsername, this column and every test between them are all present, their
        ' slots are 30 apart.
        If state.Kafka_Failover_SaslUsernameIndex > -1 Then 'Kafka_Failover_SaslUsername
            state.ParameterTypeStrings.Add("Kafka_Failover_SaslUsername")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SaslUsernameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 106: Kafka_Failover_SaslPassword's slot ranges from entry+1 to entry+106.
        If state.Kafka_Failover_SaslPasswordIndex > -1 Then 'Kafka_Failover_SaslPassword
            state.ParameterTypeStrings.Add("Kafka_Failover_SaslPassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SaslPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Kafka_Failover_SslCaLocation present, it gets
        ' slot 1.
        If state.Kafka_Failover_SslCaLocationIndex > -1 Then 'Kafka_Failover_SslCaLocation
            state.ParameterTypeStrings.Add("Kafka_Failover_SslCaLocation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SslCaLocationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 108: with every earlier column present and the counter at 0,
        ' Kafka_Failover_SslCaPem takes slot 108.
        If state.Kafka_Failover_SslCaPemIndex > -1 Then 'Kafka_Failover_SslCaPem
            state.ParameterTypeStrings.Add("Kafka_Failover_SslCaPem")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SslCaPemIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Kafka_Failover_SslCertificateLocation and Kafka_Failover_SslCertificatePem are
        ' consecutive tests. When both are present they get adjacent slots, with the location
        ' first.
        If state.Kafka_Failover_SslCertificateLocationIndex > -1 Then 'Kafka_Failover_SslCertificateLocation
            state.ParameterTypeStrings.Add("Kafka_Failover_SslCertificateLocation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SslCertificateLocationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 110: with the counter at 0 and all earlier columns present,
        ' Kafka_Failover_SslCertificatePem gets slot 110.
        If state.Kafka_Failover_SslCertificatePemIndex > -1 Then 'Kafka_Failover_SslCertificatePem
            state.ParameterTypeStrings.Add("Kafka_Failover_SslCertificatePem")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SslCertificatePemIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Kafka_Failover_SslKeyLocation present, it takes
        ' slot 1.
        If state.Kafka_Failover_SslKeyLocationIndex > -1 Then 'Kafka_Failover_SslKeyLocation
            state.ParameterTypeStrings.Add("Kafka_Failover_SslKeyLocation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SslKeyLocationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 112: Kafka_Failover_SslKeyPassword is mapped from its own index only. The primary
        ' Kafka_SslKeyPassword column has no effect on whether it gets a slot.
        If state.Kafka_Failover_SslKeyPasswordIndex > -1 Then 'Kafka_Failover_SslKeyPassword
            state.ParameterTypeStrings.Add("Kafka_Failover_SslKeyPassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SslKeyPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Kafka_Failover_SslKeyPem takes
        ' slot 113.
        If state.Kafka_Failover_SslKeyPemIndex > -1 Then 'Kafka_Failover_SslKeyPem
            state.ParameterTypeStrings.Add("Kafka_Failover_SslKeyPem")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SslKeyPemIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 114: Kafka_Failover_SslKeystoreLocation's slot is one above the nearest earlier
        ' present column.
        If state.Kafka_Failover_SslKeystoreLocationIndex > -1 Then 'Kafka_Failover_SslKeystoreLocation
            state.ParameterTypeStrings.Add("Kafka_Failover_SslKeystoreLocation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SslKeystoreLocationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 115 ends the Kafka failover security run. With all earlier columns present and the
        ' counter at 0, it takes slot 115.
        If state.Kafka_Failover_SslKeystorePasswordIndex > -1 Then 'Kafka_Failover_SslKeystorePassword
            state.ParameterTypeStrings.Add("Kafka_Failover_SslKeystorePassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SslKeystorePasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Kafka_AutomaticallyCreateTopics comes after the failover run, so its slot depends on how
        ' many of those fourteen failover columns the file carries.
        If state.Kafka_AutomaticallyCreateTopicsIndex > -1 Then 'Kafka_AutomaticallyCreateTopics
            state.ParameterTypeStrings.Add("Kafka_AutomaticallyCreateTopics")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_AutomaticallyCreateTopicsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 117: with the counter at 0 and only Name and Kafka_ReplicationFactor present, it
        ' gets slot 1. With every earlier column present, it gets slot 117.
        If state.Kafka_ReplicationFactorIndex > -1 Then 'Kafka_ReplicationFactor
            state.ParameterTypeStrings.Add("Kafka_ReplicationFactor")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_ReplicationFactorIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Kafka_ReplicationFactor and Kafka_NumberPartitions are consecutive tests, so when both
        ' are present their slots are one apart.
        If state.Kafka_NumberPartitionsIndex > -1 Then 'Kafka_NumberPartitions
            state.ParameterTypeStrings.Add("Kafka_NumberPartitions")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_NumberPartitionsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 119: with every earlier column present and the counter at 0,
        ' Kafka_EnableSchemaRegistry takes slot 119.
        If state.Kafka_EnableSchemaRegistryIndex > -1 Then 'Kafka_EnableSchemaRegistry
            state.ParameterTypeStrings.Add("Kafka_EnableSchemaRegistry")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_EnableSchemaRegistryIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, Kafka_EnableSchemaRegistry and
        ' Kafka_SchemaRegistryUrl present, the Url column gets slot 2.
        If state.Kafka_SchemaRegistryUrlIndex > -1 Then 'Kafka_SchemaRegistryUrl
            state.ParameterTypeStrings.Add("Kafka_SchemaRegistryUrl")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SchemaRegistryUrlIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 121: Kafka_SchemaRegistryUsername's slot ranges from entry+1 to entry+121.
        If state.Kafka_SchemaRegistryUsernameIndex > -1 Then 'Kafka_SchemaRegistryUsername
            state.ParameterTypeStrings.Add("Kafka_SchemaRegistryUsername")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SchemaRegistryUsernameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Kafka_SchemaRegistryApiKey takes
        ' slot 122.
        If state.Kafka_SchemaRegistryApiKeyIndex > -1 Then 'Kafka_SchemaRegistryApiKey
            state.ParameterTypeStrings.Add("Kafka_SchemaRegistryApiKey")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SchemaRegistryApiKeyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 123: the schema registry failover tests directly follow their primary tests. With
        ' all six of those columns present, the primary and failover Url slots are three apart.
        If state.Kafka_Failover_SchemaRegistryUrlIndex > -1 Then 'Kafka_Failover_SchemaRegistryUrl
            state.ParameterTypeStrings.Add("Kafka_Failover_SchemaRegistryUrl")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SchemaRegistryUrlIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Kafka_Failover_SchemaRegistryUsername present,
        ' it takes slot 1.
        If state.Kafka_Failover_SchemaRegistryUsernameIndex > -1 Then 'Kafka_Failover_SchemaRegistryUsername
            state.ParameterTypeStrings.Add("Kafka_Failover_SchemaRegistryUsername")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SchemaRegistryUsernameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 125: with all earlier columns present and the counter at 0,
        ' Kafka_Failover_SchemaRegistryApiKey gets slot 125.
        If state.Kafka_Failover_SchemaRegistryApiKeyIndex > -1 Then 'Kafka_Failover_SchemaRegistryApiKey
            state.ParameterTypeStrings.Add("Kafka_Failover_SchemaRegistryApiKey")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_Failover_SchemaRegistryApiKeyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Kafka_SchemaSubjectName follows the schema registry tests. Its slot is one above the
        ' nearest earlier present column.
        If state.Kafka_SchemaSubjectNameIndex > -1 Then 'Kafka_SchemaSubjectName
            state.ParameterTypeStrings.Add("Kafka_SchemaSubjectName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_SchemaSubjectNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 127: OutputFormat has no Kafka_ prefix but is mapped inside this run. With every
        ' earlier column present and the counter at 0, it takes slot 127.
        If state.OutputFormatIndex > -1 Then 'OutputFormat
            state.ParameterTypeStrings.Add("OutputFormat")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOutputFormatIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, OutputFormat and AvroSchema present, AvroSchema
        ' gets slot 2.
        If state.AvroSchemaIndex > -1 Then 'AvroSchema
            state.ParameterTypeStrings.Add("AvroSchema")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAvroSchemaIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 129: AvroSchema and AvroSchemaMap are separate columns. When both are present they
        ' get consecutive slots, with AvroSchema first.
        If state.AvroSchemaMapIndex > -1 Then 'AvroSchemaMap
            state.ParameterTypeStrings.Add("AvroSchemaMap")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAvroSchemaMapIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, BatchedMessages takes slot 130.
        If state.BatchedMessagesIndex > -1 Then 'BatchedMessages
            state.ParameterTypeStrings.Add("BatchedMessages")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBatchedMessagesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 131: Kafka_ForceAvroBinary's slot ranges from entry+1 to entry+131.
        If state.Kafka_ForceAvroBinaryIndex > -1 Then 'Kafka_ForceAvroBinary
            state.ParameterTypeStrings.Add("Kafka_ForceAvroBinary")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendKafka_ForceAvroBinaryIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 132: with all earlier columns present and the counter at 0, MaxTagsPerPublish takes
        ' slot 132, the last number before the Azure tests.
        If state.MaxTagsPerPublishIndex > -1 Then 'MaxTagsPerPublish
            state.ParameterTypeStrings.Add("MaxTagsPerPublish")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMaxTagsPerPublishIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 133 starts the Azure and certificate tests. With all earlier columns present and
        ' the counter at 0, Azure_Type takes slot 133.
        If state.Azure_TypeIndex > -1 Then 'Azure_Type
            state.ParameterTypeStrings.Add("Azure_Type")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzure_TypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Schema_Type is tested between Azure_Type and AzureEventHubHost, so when all three are
        ' present it takes the middle slot.
        If state.Schema_TypeIndex > -1 Then 'Schema_Type
            state.ParameterTypeStrings.Add("Schema_Type")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSchema_TypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 135: AzureEventHubHost is mapped here and Failover_AzureEventHubHost much later, at
        ' test 287. Their slots are adjacent only if no column tested in between is present.
        If state.AzureEventHubHostIndex > -1 Then 'AzureEventHubHost
            state.ParameterTypeStrings.Add("AzureEventHubHost")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureEventHubHostIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, AzureEventHubHost and AzureTenantId present,
        ' AzureTenantId takes slot 2.
        If state.AzureTenantIdIndex > -1 Then 'AzureTenantId
            state.ParameterTypeStrings.Add("AzureTenantId")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureTenantIdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 137: AzureClientId is separate from Kafka_ClientId and ClientID. Each of the three
        ' is mapped only from its own index.
        If state.AzureClientIdIndex > -1 Then 'AzureClientId
            state.ParameterTypeStrings.Add("AzureClientId")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureClientIdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, AzureClientSecret takes slot
        ' 138.
        If state.AzureClientSecretIndex > -1 Then 'AzureClientSecret
            state.ParameterTypeStrings.Add("AzureClientSecret")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureClientSecretIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 139: AzureSchemaGroup and AzureSchemaGUID are consecutive tests. When both are
        ' present their slots are one apart, with the group first.
        If state.AzureSchemaGroupIndex > -1 Then 'AzureSchemaGroup
            state.ParameterTypeStrings.Add("AzureSchemaGroup")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureSchemaGroupIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and AzureSchemaGUID present, it gets slot 1.
        If state.AzureSchemaGUIDIndex > -1 Then 'AzureSchemaGUID
            state.ParameterTypeStrings.Add("AzureSchemaGUID")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureSchemaGUIDIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 141: AzureIoTDeviceID's slot ranges from entry+1 to entry+141.
        If state.AzureIoTDeviceIDIndex > -1 Then 'AzureIoTDeviceID
            state.ParameterTypeStrings.Add("AzureIoTDeviceID")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureIoTDeviceIDIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, AzureIoTConnectionString takes
        ' slot 142.
        If state.AzureIoTConnectionStringIndex > -1 Then 'AzureIoTConnectionString
            state.ParameterTypeStrings.Add("AzureIoTConnectionString")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureIoTConnectionStringIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 143: AzureIoTHubURL follows the connection string test. A file can carry either or
        ' both, and only those present take slots.
        If state.AzureIoTHubURLIndex > -1 Then 'AzureIoTHubURL
            state.ParameterTypeStrings.Add("AzureIoTHubURL")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureIoTHubURLIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, AzureIoTHubURL and AzurePartitionKey present,
        ' AzurePartitionKey gets slot 2.
        If state.AzurePartitionKeyIndex > -1 Then 'AzurePartitionKey
            state.ParameterTypeStrings.Add("AzurePartitionKey")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzurePartitionKeyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 145: with all earlier columns present and the counter at 0, AzureIoTTransport takes
        ' slot 145.
        If state.AzureIoTTransportIndex > -1 Then 'AzureIoTTransport
            state.ParameterTypeStrings.Add("AzureIoTTransport")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAzureIoTTransportIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' CreateCertificate opens a run of certificate tests. Their Failover_ copies come far
        ' later, at tests 298 to 305.
        If state.CreateCertificateIndex > -1 Then 'CreateCertificate
            state.ParameterTypeStrings.Add("CreateCertificate")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendCreateCertificateIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 147: with the counter at 0 and only Name and CertificateFilePath present, it takes
        ' slot 1.
        If state.CertificateFilePathIndex > -1 Then 'CertificateFilePath
            state.ParameterTypeStrings.Add("CertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendCertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' CertificateFilePath and PrivateKeyFilePath are consecutive tests, so when both are
        ' present they get adjacent slots in that order.
        If state.PrivateKeyFilePathIndex > -1 Then 'PrivateKeyFilePath
            state.ParameterTypeStrings.Add("PrivateKeyFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPrivateKeyFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 149: with every earlier column present and the counter at 0, PFXCertificateFilePath
        ' takes slot 149.
        If state.PFXCertificateFilePathIndex > -1 Then 'PFXCertificateFilePath
            state.ParameterTypeStrings.Add("PFXCertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPFXCertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, PFXCertificateFilePath and PFXCertificatePassword
        ' present, the password column takes slot 2.
        If state.PFXCertificatePasswordIndex > -1 Then 'PFXCertificatePassword
            state.ParameterTypeStrings.Add("PFXCertificatePassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPFXCertificatePasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 151: ServerCertificateFilePath is tested apart from CertificateFilePath, so when
        ' both are present they get two labels and two slots.
        If state.ServerCertificateFilePathIndex > -1 Then 'ServerCertificateFilePath
            state.ParameterTypeStrings.Add("ServerCertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendServerCertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, ServerPFXCertificateFilePath
        ' takes slot 152.
        If state.ServerPFXCertificateFilePathIndex > -1 Then 'ServerPFXCertificateFilePath
            state.ParameterTypeStrings.Add("ServerPFXCertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendServerPFXCertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 153: ServerPFXCertificatePassword's slot is one above the nearest earlier present
        ' column.
        If state.ServerPFXCertificatePasswordIndex > -1 Then 'ServerPFXCertificatePassword
            state.ParameterTypeStrings.Add("ServerPFXCertificatePassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendServerPFXCertificatePasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and IoTEndPoint present, IoTEndPoint gets slot 1.
        ' With all earlier columns present, it gets slot 154.
        If state.IoTEndPointIndex > -1 Then 'IoTEndPoint
            state.ParameterTypeStrings.Add("IoTEndPoint")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendIoTEndPointIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 155: AWSBrokerPort and MQTTPort are consecutive, independent tests. When both are
        ' present their slots are one apart.
        If state.AWSBrokerPortIndex > -1 Then 'AWSBrokerPort
            state.ParameterTypeStrings.Add("AWSBrokerPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAWSBrokerPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' MQTTPort is distinct from TCPPortNumber and the database port columns. Each one that is
        ' present takes its own slot.
        If state.MQTTPortIndex > -1 Then 'MQTTPort
            state.ParameterTypeStrings.Add("MQTTPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMQTTPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 157: with every earlier column present and the counter at 0, RTSEnable takes slot
        ' 157.
        If state.RTSEnableIndex > -1 Then 'RTSEnable
            state.ParameterTypeStrings.Add("RTSEnable")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendRTSEnableIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and DisableNagle present, DisableNagle gets slot 1.
        If state.DisableNagleIndex > -1 Then 'DisableNagle
            state.ParameterTypeStrings.Add("DisableNagle")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDisableNagleIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 159: EnableSingleWrite is separate from the later SingleWrite column at test 225,
        ' so a file with both gets two labels.
        If state.EnableSingleWriteIndex > -1 Then 'EnableSingleWrite
            state.ParameterTypeStrings.Add("EnableSingleWrite")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendEnableSingleWriteIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' EnableSingleWrite and EnableMultipleWrite are consecutive tests. When both are present,
        ' the EnableSingleWrite slot is one lower.
        If state.EnableMultipleWriteIndex > -1 Then 'EnableMultipleWrite
            state.ParameterTypeStrings.Add("EnableMultipleWrite")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendEnableMultipleWriteIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 161: Timeout is its own column, apart from DBTimeout and SNMP_Timeout, and is
        ' mapped only from TimeoutIndex.
        If state.TimeoutIndex > -1 Then 'Timeout
            state.ParameterTypeStrings.Add("Timeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, OPCUAServer takes slot 162.
        If state.OPCUAServerIndex > -1 Then 'OPCUAServer
            state.ParameterTypeStrings.Add("OPCUAServer")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAServerIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 163: when OPCUAServer and OPCUAEndPoint are both present they get consecutive
        ' slots, with the server first.
        If state.OPCUAEndPointIndex > -1 Then 'OPCUAEndPoint
            state.ParameterTypeStrings.Add("OPCUAEndPoint")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAEndPointIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and OPCUAUseSecurity present, it gets slot 1.
        If state.OPCUAUseSecurityIndex > -1 Then 'OPCUAUseSecurity
            state.ParameterTypeStrings.Add("OPCUAUseSecurity")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAUseSecurityIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 165: OPCUADomainNameSecurityOverride's slot ranges from entry+1 to entry+165.
        If state.OPCUADomainNameSecurityOverrideIndex > -1 Then 'OPCUADomainNameSecurityOverride
            state.ParameterTypeStrings.Add("OPCUADomainNameSecurityOverride")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUADomainNameSecurityOverrideIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' AllowInvalidCertificate is tested between the OPCUA and MTConnect tests. With all
        ' earlier columns present and the counter at 0, it takes slot 166.
        If state.AllowInvalidCertificateIndex > -1 Then 'AllowInvalidCertificate
            state.ParameterTypeStrings.Add("AllowInvalidCertificate")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAllowInvalidCertificateIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 167 starts three MTConnect_ tests. When all three are present they take three
        ' consecutive slots in test order.
        If state.MTConnect_EnableIndex > -1 Then 'MTConnect_Enable
            state.ParameterTypeStrings.Add("MTConnect_Enable")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMTConnect_EnableIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and MTConnect_AddTagsAutomatically present, it takes
        ' slot 1. It is a different column from AddTagsAutomatically at test 328.
        If state.MTConnect_AddTagsAutomaticallyIndex > -1 Then 'MTConnect_AddTagsAutomatically
            state.ParameterTypeStrings.Add("MTConnect_AddTagsAutomatically")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMTConnect_AddTagsAutomaticallyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 169: with every earlier column present and the counter at 0, MTConnect_LiveDataUrl
        ' takes slot 169. Failover_MTConnect_LiveDataUrl comes later, at test 313.
        If state.MTConnect_LiveDataUrlIndex > -1 Then 'MTConnect_LiveDataUrl
            state.ParameterTypeStrings.Add("MTConnect_LiveDataUrl")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMTConnect_LiveDataUrlIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 170: Interval is separate from Publish_Interval. With all earlier columns present
        ' and the counter at 0, Interval takes slot 170.
        If state.IntervalIndex > -1 Then 'Interval
            state.ParameterTypeStrings.Add("Interval")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendIntervalIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and DBProvider present, DBProvider gets slot 1.
        If state.DBProviderIndex > -1 Then 'DBProvider
            state.ParameterTypeStrings.Add("DBProvider")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBProviderIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 172: DBServerName, UseTagValueForDBServerName and TagForDBServerName are three
        ' separate tests. Any subset of them that is present takes consecutive slots in this
        ' order.
        If state.DBServerNameIndex > -1 Then 'DBServerName
            state.ParameterTypeStrings.Add("DBServerName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBServerNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, DBServerName and UseTagValueForDBServerName
        ' present, the latter takes slot 2.
        If state.UseTagValueForDBServerNameIndex > -1 Then 'UseTagValueForDBServerName
            state.ParameterTypeStrings.Add("UseTagValueForDBServerName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendUseTagValueForDBServerNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 174: with every earlier column present and the counter at 0, TagForDBServerName
        ' takes slot 174.
        If state.TagForDBServerNameIndex > -1 Then 'TagForDBServerName
            state.ParameterTypeStrings.Add("TagForDBServerName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendTagForDBServerNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' DBEnableSSL is independent of the SSL column at test 62. A file with both gets both
        ' labels and two slots.
        If state.DBEnableSSLIndex > -1 Then 'DBEnableSSL
            state.ParameterTypeStrings.Add("DBEnableSSL")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBEnableSSLIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 176: with the counter at 0 and only Name and DBSSLCertificate present, it takes
        ' slot 1.
        If state.DBSSLCertificateIndex > -1 Then 'DBSSLCertificate
            state.ParameterTypeStrings.Add("DBSSLCertificate")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBSSLCertificateIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' DBSSLCertificate and DBSSLKey are consecutive tests, so when both are present they get
        ' adjacent slots, with the certificate first.
        If state.DBSSLKeyIndex > -1 Then 'DBSSLKey
            state.ParameterTypeStrings.Add("DBSSLKey")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBSSLKeyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 178: with every earlier column present and the counter at 0, MySQLSSLMode takes
        ' slot 178.
        If state.MySQLSSLModeIndex > -1 Then 'MySQLSSLMode
            state.ParameterTypeStrings.Add("MySQLSSLMode")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMySQLSSLModeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' CassandraPort begins six port tests, each mapped from its own index. Any subset of them
        ' that is present takes consecutive slots in test order.
        If state.CassandraPortIndex > -1 Then 'CassandraPort
            state.ParameterTypeStrings.Add("CassandraPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendCassandraPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 180: with the counter at 0 and only Name and PostgreSQLPort present, it gets slot
        ' 1.
        If state.PostgreSQLPortIndex > -1 Then 'PostgreSQLPort
            state.ParameterTypeStrings.Add("PostgreSQLPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPostgreSQLPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, SQLServerPort takes slot 181.
        If state.SQLServerPortIndex > -1 Then 'SQLServerPort
            state.ParameterTypeStrings.Add("SQLServerPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSQLServerPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 182: OraclePort sits between SQLServerPort and mySQLPort, so when all three are
        ' present it takes the middle slot.
        If state.OraclePortIndex > -1 Then 'OraclePort
            state.ParameterTypeStrings.Add("OraclePort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOraclePortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' The label added here is "mySQLPort" in that letter case. It is tested separately from
        ' MySQLSSLMode and MariaDBPort.
        If state.mySQLPortIndex > -1 Then 'mySQLPort
            state.ParameterTypeStrings.Add("mySQLPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendmySQLPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 184: with every earlier column present and the counter at 0, MariaDBPort takes slot
        ' 184.
        If state.MariaDBPortIndex > -1 Then 'MariaDBPort
            state.ParameterTypeStrings.Add("MariaDBPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMariaDBPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and OracleUseTNSNamesFile present, it gets slot 1.
        If state.OracleUseTNSNamesFileIndex > -1 Then 'OracleUseTNSNamesFile
            state.ParameterTypeStrings.Add("OracleUseTNSNamesFile")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOracleUseTNSNamesFileIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 186: OracleUseTNSNamesFile and OracleTNSNamesFolder are independent. A file may
        ' carry the folder without the flag and still get a folder slot.
        If state.OracleTNSNamesFolderIndex > -1 Then 'OracleTNSNamesFolder
            state.ParameterTypeStrings.Add("OracleTNSNamesFolder")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOracleTNSNamesFolderIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, DatabaseName takes slot 187.
        If state.DatabaseNameIndex > -1 Then 'DatabaseName
            state.ParameterTypeStrings.Add("DatabaseName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDatabaseNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 188: DatabaseName, UseTagValueForDatabaseName and TagForDatabaseName follow the
        ' same three-test pattern as the DBServerName tests above.
        If state.UseTagValueForDatabaseNameIndex > -1 Then 'UseTagValueForDatabaseName
            state.ParameterTypeStrings.Add("UseTagValueForDatabaseName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendUseTagValueForDatabaseNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and TagForDatabaseName present, it takes slot 1.
        If state.TagForDatabaseNameIndex > -1 Then 'TagForDatabaseName
            state.ParameterTypeStrings.Add("TagForDatabaseName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendTagForDatabaseNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 190: with every earlier column present and the counter at 0, UseWinNTAuthentication
        ' takes slot 190.
        If state.UseWinNTAuthenticationIndex > -1 Then 'UseWinNTAuthentication
            state.ParameterTypeStrings.Add("UseWinNTAuthentication")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendUseWinNTAuthenticationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' DBUserName and DBPassword are consecutive tests. When both are present their slots are
        ' one apart, with the user name first.
        If state.DBUserNameIndex > -1 Then 'DBUserName
            state.ParameterTypeStrings.Add("DBUserName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBUserNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 192: DBPassword is separate from Password, Failover_Password and OPCUAPassword.
        ' Each is mapped only from its own index.
        If state.DBPasswordIndex > -1 Then 'DBPassword
            state.ParameterTypeStrings.Add("DBPassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and TrustServerCertificate present, it gets slot 1.
        If state.TrustServerCertificateIndex > -1 Then 'TrustServerCertificate
            state.ParameterTypeStrings.Add("TrustServerCertificate")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendTrustServerCertificateIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 194: DBConnectTimeout's slot ranges from entry+1 to entry+194.
        If state.DBConnectTimeoutIndex > -1 Then 'DBConnectTimeout
            state.ParameterTypeStrings.Add("DBConnectTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBConnectTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, DBReconnectTime takes slot 195.
        If state.DBReconnectTimeIndex > -1 Then 'DBReconnectTime
            state.ParameterTypeStrings.Add("DBReconnectTime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBReconnectTimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 196: DBTimeout follows DBReconnectTime, so when both are present their slots are
        ' adjacent.
        If state.DBTimeoutIndex > -1 Then 'DBTimeout
            state.ParameterTypeStrings.Add("DBTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDBTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and DisableWritingNullValues present, it takes slot
        ' 1.
        If state.DisableWritingNullValuesIndex > -1 Then 'DisableWritingNullValues
            state.ParameterTypeStrings.Add("DisableWritingNullValues")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendDisableWritingNullValuesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 198: with every earlier column present and the counter at 0, AllowWrites takes slot
        ' 198.
        If state.AllowWritesIndex > -1 Then 'AllowWrites
            state.ParameterTypeStrings.Add("AllowWrites")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAllowWritesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 199: with the counter at 0 and only Name and MQTTProtcolVersion present, it gets
        ' slot 1. With all earlier columns present, it gets slot 199.
        If state.MQTTProtcolVersionIndex > -1 Then 'MQTTProtcolVersion
            state.ParameterTypeStrings.Add("MQTTProtcolVersion")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMQTTProtcolVersionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 200: ClientID, in this letter case, is a separate column from Kafka_ClientId and
        ' AzureClientId. With all earlier columns present and the counter at 0, it takes slot 200.
        If state.ClientIDIndex > -1 Then 'ClientID
            state.ParameterTypeStrings.Add("ClientID")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendClientIDIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 201 starts a run of twenty OPCUA-prefixed tests. With every earlier column present
        ' and the counter at 0, OPCUADisableEndpointValidation takes slot 201.
        If state.OPCUADisableEndpointValidationIndex > -1 Then 'OPCUADisableEndpointValidation
            state.ParameterTypeStrings.Add("OPCUADisableEndpointValidation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUADisableEndpointValidationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and OPCUAUseUsername present, it gets slot 1. Its
        ' failover copy is test 314.
        If state.OPCUAUseUsernameIndex > -1 Then 'OPCUAUseUsername
            state.ParameterTypeStrings.Add("OPCUAUseUsername")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAUseUsernameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 203: OPCUAAuthenticationType sits between OPCUAUseUsername and OPCUAUsername. When
        ' all three are present they get three consecutive slots, with this one in the middle.
        If state.OPCUAAuthenticationTypeIndex > -1 Then 'OPCUAAuthenticationType
            state.ParameterTypeStrings.Add("OPCUAAuthenticationType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAAuthenticationTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' OPCUAUsername is separate from UserName and DBUserName. Only OPCUAUsernameIndex decides
        ' whether it gets a slot.
        If state.OPCUAUsernameIndex > -1 Then 'OPCUAUsername
            state.ParameterTypeStrings.Add("OPCUAUsername")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAUsernameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 205: with every earlier column present and the counter at 0, OPCUAPassword takes
        ' slot 205.
        If state.OPCUAPasswordIndex > -1 Then 'OPCUAPassword
            state.ParameterTypeStrings.Add("OPCUAPassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and OPCUAPFXCertificateFilePath present, it takes
        ' slot 1.
        If state.OPCUAPFXCertificateFilePathIndex > -1 Then 'OPCUAPFXCertificateFilePath
            state.ParameterTypeStrings.Add("OPCUAPFXCertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAPFXCertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 207: OPCUAPFXCertificatePassword follows its file path test, so when both are
        ' present their slots are adjacent.
        If state.OPCUAPFXCertificatePasswordIndex > -1 Then 'OPCUAPFXCertificatePassword
            state.ParameterTypeStrings.Add("OPCUAPFXCertificatePassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAPFXCertificatePasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, OPCUAWatchdogTimeout takes slot
        ' 208.
        If state.OPCUAWatchdogTimeoutIndex > -1 Then 'OPCUAWatchdogTimeout
            state.ParameterTypeStrings.Add("OPCUAWatchdogTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAWatchdogTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 209: OPCUASessionTimeout's slot ranges from entry+1 to entry+209.
        If state.OPCUASessionTimeoutIndex > -1 Then 'OPCUASessionTimeout
            state.ParameterTypeStrings.Add("OPCUASessionTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUASessionTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, OPCUASessionTimeout and OPCUAOperationTimeout
        ' present, the latter gets slot 2.
        If state.OPCUAOperationTimeoutIndex > -1 Then 'OPCUAOperationTimeout
            state.ParameterTypeStrings.Add("OPCUAOperationTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAOperationTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 211: with every earlier column present and the counter at 0, OPCUAPublishTimeout
        ' takes slot 211.
        If state.OPCUAPublishTimeoutIndex > -1 Then 'OPCUAPublishTimeout
            state.ParameterTypeStrings.Add("OPCUAPublishTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAPublishTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and OPCUASecureChannelTimeout present, it gets slot
        ' 1.
        If state.OPCUASecureChannelTimeoutIndex > -1 Then 'OPCUASecureChannelTimeout
            state.ParameterTypeStrings.Add("OPCUASecureChannelTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUASecureChannelTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 213: OPCUAMaxKeepAliveTime is distinct from KeepAliveTime at test 66. Each is
        ' mapped only from its own index.
        If state.OPCUAMaxKeepAliveTimeIndex > -1 Then 'OPCUAMaxKeepAliveTime
            state.ParameterTypeStrings.Add("OPCUAMaxKeepAliveTime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAMaxKeepAliveTimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, OPCUALifetime takes slot 214.
        If state.OPCUALifetimeIndex > -1 Then 'OPCUALifetime
            state.ParameterTypeStrings.Add("OPCUALifetime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUALifetimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 215: OPCUAMaxNotificationsPerPublish is distinct from MaxTagsPerPublish. When both
        ' are present they take two separate slots.
        If state.OPCUAMaxNotificationsPerPublishIndex > -1 Then 'OPCUAMaxNotificationsPerPublish
            state.ParameterTypeStrings.Add("OPCUAMaxNotificationsPerPublish")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAMaxNotificationsPerPublishIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and OPCUAPriority present, OPCUAPriority gets slot
        ' 1.
        If state.OPCUAPriorityIndex > -1 Then 'OPCUAPriority
            state.ParameterTypeStrings.Add("OPCUAPriority")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAPriorityIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 217: OPCUAWatchdogCycleTime is tested well after OPCUAWatchdogTimeout. The two are
        ' adjacent only when no column tested between them is present.
        If state.OPCUAWatchdogCycleTimeIndex > -1 Then 'OPCUAWatchdogCycleTime
            state.ParameterTypeStrings.Add("OPCUAWatchdogCycleTime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAWatchdogCycleTimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, OPCUAReconnectDelay takes slot
        ' 218.
        If state.OPCUAReconnectDelayIndex > -1 Then 'OPCUAReconnectDelay
            state.ParameterTypeStrings.Add("OPCUAReconnectDelay")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAReconnectDelayIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 219: when OPCUAReconnectDelay and OPCUAReconnectTimeout are both present they get
        ' consecutive slots, with the delay first.
        If state.OPCUAReconnectTimeoutIndex > -1 Then 'OPCUAReconnectTimeout
            state.ParameterTypeStrings.Add("OPCUAReconnectTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUAReconnectTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' The column is OPCUADefaultNamespaceIndex, so its presence field is
        ' OPCUADefaultNamespaceIndexIndex. The value stored in SendOPCUADefaultNamespaceIndexIndex
        ' is a ValuesArray position, not anything read from the column.
        If state.OPCUADefaultNamespaceIndexIndex > -1 Then 'OPCUADefaultNamespaceIndex
            state.ParameterTypeStrings.Add("OPCUADefaultNamespaceIndex")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOPCUADefaultNamespaceIndexIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 221: ModbusType is separate from ModbusEthernetType at test 38. With every earlier
        ' column present and the counter at 0, it takes slot 221.
        If state.ModbusTypeIndex > -1 Then 'ModbusType
            state.ParameterTypeStrings.Add("ModbusType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendModbusTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and ModbusSlaveDeviceAddress present, it gets slot
        ' 1.
        If state.ModbusSlaveDeviceAddressIndex > -1 Then 'ModbusSlaveDeviceAddress
            state.ParameterTypeStrings.Add("ModbusSlaveDeviceAddress")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendModbusSlaveDeviceAddressIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 223: ModbusDelayBetweenPackets' slot ranges from entry+1 to entry+223.
        If state.ModbusDelayBetweenPacketsIndex > -1 Then 'ModbusDelayBetweenPackets
            state.ParameterTypeStrings.Add("ModbusDelayBetweenPackets")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendModbusDelayBetweenPacketsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, WriteLatestValueOnly takes slot
        ' 224.
        If state.WriteLatestValueOnlyIndex > -1 Then 'WriteLatestValueOnly
            state.ParameterTypeStrings.Add("WriteLatestValueOnly")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendWriteLatestValueOnlyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 225: SingleWrite is a different column from EnableSingleWrite. Each one that is
        ' present gets its own label and slot.
        If state.SingleWriteIndex > -1 Then 'SingleWrite
            state.ParameterTypeStrings.Add("SingleWrite")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSingleWriteIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, SingleWrite and ReadAfterWrite present,
        ' ReadAfterWrite gets slot 2.
        If state.ReadAfterWriteIndex > -1 Then 'ReadAfterWrite
            state.ParameterTypeStrings.Add("ReadAfterWrite")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendReadAfterWriteIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 227 starts the Publish_ tests. With every earlier column present and the counter at
        ' 0, Publish_SpB_Group_ID_Filter takes slot 227.
        If state.Publish_SpB_Group_ID_FilterIndex > -1 Then 'Publish_SpB_Group_ID_Filter
            state.ParameterTypeStrings.Add("Publish_SpB_Group_ID_Filter")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_SpB_Group_ID_FilterIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' The three Publish_SpB_ filter tests run group, edge node, device. Any subset of them
        ' that is present gets consecutive slots in that order.
        If state.Publish_SpB_Edge_Node_ID_FilterIndex > -1 Then 'Publish_SpB_Edge_Node_ID_Filter
            state.ParameterTypeStrings.Add("Publish_SpB_Edge_Node_ID_Filter")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_SpB_Edge_Node_ID_FilterIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 229: with the counter at 0 and only Name and Publish_SpB_Device_ID_Filter present,
        ' it takes slot 1.
        If state.Publish_SpB_Device_ID_FilterIndex > -1 Then 'Publish_SpB_Device_ID_Filter
            state.ParameterTypeStrings.Add("Publish_SpB_Device_ID_Filter")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_SpB_Device_ID_FilterIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Publish_Selected_Tags takes slot
        ' 230.
        If state.Publish_Selected_TagsIndex > -1 Then 'Publish_Selected_Tags
            state.ParameterTypeStrings.Add("Publish_Selected_Tags")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Selected_TagsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 231: Tags_To_Publish follows Publish_Selected_Tags, so when both are present their
        ' slots are adjacent.
        If state.Tags_To_PublishIndex > -1 Then 'Tags_To_Publish
            state.ParameterTypeStrings.Add("Tags_To_Publish")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendTags_To_PublishIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Publish_Payload_Name present, it gets slot 1.
        If state.Publish_Payload_NameIndex > -1 Then 'Publish_Payload_Name
            state.ParameterTypeStrings.Add("Publish_Payload_Name")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Payload_NameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 233: Publish_Include_Payload_Timestamp and the next test are separate columns, even
        ' though one name extends the other. When both are present they take two slots.
        If state.Publish_Include_Payload_TimestampIndex > -1 Then 'Publish_Include_Payload_Timestamp
            state.ParameterTypeStrings.Add("Publish_Include_Payload_Timestamp")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Include_Payload_TimestampIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0,
        ' Publish_Include_Payload_Timestamp_In_Each_Value takes slot 234.
        If state.Publish_Include_Payload_Timestamp_In_Each_ValueIndex > -1 Then 'Publish_Include_Payload_Timestamp_In_Each_Value
            state.ParameterTypeStrings.Add("Publish_Include_Payload_Timestamp_In_Each_Value")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Include_Payload_Timestamp_In_Each_ValueIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 235 begins three Publish_Payload_Timestamp_ tests, Id, Type and Format. They mirror
        ' the Publish_Timestamp_ tests at 247 to 249.
        If state.Publish_Payload_Timestamp_IdIndex > -1 Then 'Publish_Payload_Timestamp_Id
            state.ParameterTypeStrings.Add("Publish_Payload_Timestamp_Id")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Payload_Timestamp_IdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Publish_Payload_Timestamp_Type present, it takes
        ' slot 1.
        If state.Publish_Payload_Timestamp_TypeIndex > -1 Then 'Publish_Payload_Timestamp_Type
            state.ParameterTypeStrings.Add("Publish_Payload_Timestamp_Type")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Payload_Timestamp_TypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 237: with every earlier column present and the counter at 0,
        ' Publish_Payload_Timestamp_Format takes slot 237.
        If state.Publish_Payload_Timestamp_FormatIndex > -1 Then 'Publish_Payload_Timestamp_Format
            state.ParameterTypeStrings.Add("Publish_Payload_Timestamp_Format")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Payload_Timestamp_FormatIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Publish_Include_Payload_Id is tested before Publish_Payload_Id_Name and
        ' Publish_Payload_Id. When all three are present it has the lowest of their three
        ' consecutive slots.
        If state.Publish_Include_Payload_IdIndex > -1 Then 'Publish_Include_Payload_Id
            state.ParameterTypeStrings.Add("Publish_Include_Payload_Id")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Include_Payload_IdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 239: Publish_Payload_Id_Name's slot ranges from entry+1 to entry+239.
        If state.Publish_Payload_Id_NameIndex > -1 Then 'Publish_Payload_Id_Name
            state.ParameterTypeStrings.Add("Publish_Payload_Id_Name")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Payload_Id_NameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Publish_Payload_Id takes slot
        ' 240.
        If state.Publish_Payload_IdIndex > -1 Then 'Publish_Payload_Id
            state.ParameterTypeStrings.Add("Publish_Payload_Id")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Payload_IdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 241: Publish_Values_Id and Publish_Value_Id, test 243, are different columns with
        ' different labels. When both are present they take separate slots.
        If state.Publish_Values_IdIndex > -1 Then 'Publish_Values_Id
            state.ParameterTypeStrings.Add("Publish_Values_Id")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Values_IdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Publish_Tag_Id present, it gets slot 1.
        If state.Publish_Tag_IdIndex > -1 Then 'Publish_Tag_Id
            state.ParameterTypeStrings.Add("Publish_Tag_Id")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Tag_IdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 243: with every earlier column present and the counter at 0, Publish_Value_Id takes
        ' slot 243.
        If state.Publish_Value_IdIndex > -1 Then 'Publish_Value_Id
            state.ParameterTypeStrings.Add("Publish_Value_Id")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Value_IdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Publish_Include_Quality and Publish_Quality_Id are consecutive tests. When both are
        ' present they get adjacent slots, with the include flag first.
        If state.Publish_Include_QualityIndex > -1 Then 'Publish_Include_Quality
            state.ParameterTypeStrings.Add("Publish_Include_Quality")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Include_QualityIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 245: with the counter at 0 and only Name and Publish_Quality_Id present, it takes
        ' slot 1.
        If state.Publish_Quality_IdIndex > -1 Then 'Publish_Quality_Id
            state.ParameterTypeStrings.Add("Publish_Quality_Id")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Quality_IdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Publish_Include_Timestamp takes
        ' slot 246.
        If state.Publish_Include_TimestampIndex > -1 Then 'Publish_Include_Timestamp
            state.ParameterTypeStrings.Add("Publish_Include_Timestamp")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Include_TimestampIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 247: Publish_Timestamp_Id is separate from Publish_Payload_Timestamp_Id at test
        ' 235. Each is mapped only from its own index.
        If state.Publish_Timestamp_IdIndex > -1 Then 'Publish_Timestamp_Id
            state.ParameterTypeStrings.Add("Publish_Timestamp_Id")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Timestamp_IdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, Publish_Timestamp_Id and Publish_Timestamp_Type
        ' present, the type column gets slot 2.
        If state.Publish_Timestamp_TypeIndex > -1 Then 'Publish_Timestamp_Type
            state.ParameterTypeStrings.Add("Publish_Timestamp_Type")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Timestamp_TypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 249: Publish_Timestamp_Format's slot ranges from entry+1 to entry+249.
        If state.Publish_Timestamp_FormatIndex > -1 Then 'Publish_Timestamp_Format
            state.ParameterTypeStrings.Add("Publish_Timestamp_Format")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Timestamp_FormatIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Publish_Interval takes slot 250.
        ' It is a different column from Interval.
        If state.Publish_IntervalIndex > -1 Then 'Publish_Interval
            state.ParameterTypeStrings.Add("Publish_Interval")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_IntervalIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 251: with the counter at 0 and only Name and Publish_On_Startup present, it gets
        ' slot 1.
        If state.Publish_On_StartupIndex > -1 Then 'Publish_On_Startup
            state.ParameterTypeStrings.Add("Publish_On_Startup")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_On_StartupIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Publish_Latest_Value_Only is separate from WriteLatestValueOnly at test 224. When both
        ' are present they take two slots.
        If state.Publish_Latest_Value_OnlyIndex > -1 Then 'Publish_Latest_Value_Only
            state.ParameterTypeStrings.Add("Publish_Latest_Value_Only")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Latest_Value_OnlyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 253 hands out the last slot before the override columns. With every earlier column
        ' present and the counter at 0, it is slot 253.
        If state.Publish_Boolean_As_NumberIndex > -1 Then 'Publish_Boolean_As_Number
            state.ParameterTypeStrings.Add("Publish_Boolean_As_Number")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Boolean_As_NumberIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' The older Override_Value_When_Bad column gets no slot or name of its own. It is sent
        ' under "Override_Value_When_Bad_Type" and its slot is stored in
        ' SendOverride_Value_When_Bad_TypeIndex. The < 0 test assumes that field is negative on
        ' entry. If it already holds a slot, this block adds nothing, even when the column is
        ' present.
        If state.Override_Value_When_BadIndex > -1 AndAlso state.SendOverride_Value_When_Bad_TypeIndex < 0 Then 'Override_Value_When_Bad
            ' The label added is the newer column's name, not "Override_Value_When_Bad". With
            ' every earlier column present, the counter at 0 and
            ' SendOverride_Value_When_Bad_TypeIndex negative on entry, this slot is 254.
            state.ParameterTypeStrings.Add("Override_Value_When_Bad_Type")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOverride_Value_When_Bad_TypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' When both the older and the newer column are present, they share the one slot made just
        ' above.
        If state.Override_Value_When_Bad_TypeIndex > -1 Then
            ' Set only when the newer column itself exists, whether the slot was created here or
            ' by the older column above. This is what lets later code tell the two cases apart. It
            ' is never cleared in this method, so it keeps its incoming value when the newer
            ' column is absent.
            state.newOverride_Value_When_Bad_TypeFound = True
            ' Without this check, a file with both columns would add a second
            ' "Override_Value_When_Bad_Type" entry and take a second slot.
            ' SendOverride_Value_When_Bad_TypeIndex would then point at the later slot, and the
            ' earlier one would be left with no field referring to it.
            If state.SendOverride_Value_When_Bad_TypeIndex < 0 Then
                ' Runs only when the older column took no slot and
                ' SendOverride_Value_When_Bad_TypeIndex was negative on entry. The newer column
                ' then gets the slot: slot 1, for example, with the counter at 0 and only Name
                ' before it.
                state.ParameterTypeStrings.Add("Override_Value_When_Bad_Type")
                ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
                state.SendOverride_Value_When_Bad_TypeIndex = state.NumberOfParameterTypesToSend
                state.NumberOfParameterTypesToSend += 1
            End If
        End If
        ' Only the two type columns above are merged into one slot. Override_Value_Hold_Time and
        ' Value_When_Bad each take their own slot as normal.
        If state.Override_Value_Hold_TimeIndex > -1 Then 'Override_Value_Hold_Time
            ' This is test 256, but the two override type columns give at most one slot. With
            ' every earlier column present, the counter at 0 and the override field negative on
            ' entry, Override_Value_Hold_Time takes slot 255, not 256.
            state.ParameterTypeStrings.Add("Override_Value_Hold_Time")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendOverride_Value_Hold_TimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Value_When_Bad present, it gets slot 1. The
        ' override type columns add nothing when they are absent.
        If state.Value_When_BadIndex > -1 Then 'Value_When_Bad
            state.ParameterTypeStrings.Add("Value_When_Bad")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendValue_When_BadIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Until the user-defined names, a test numbered k gives at most slot entry+k-1, because
        ' the override pair uses at most one slot. The figures below for every earlier column
        ' present assume the override field was negative on entry; if it was not, they drop by one
        ' more. Publish_All_Tags_As_One_Topic is test 258.
        If state.Publish_All_Tags_As_One_TopicIndex > -1 Then 'Publish_All_Tags_As_One_Topic
            state.ParameterTypeStrings.Add("Publish_All_Tags_As_One_Topic")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_All_Tags_As_One_TopicIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Publish_Topic_ID, with uppercase ID, and Publish_Include_Topic_Id are separate columns.
        ' When both are present they take adjacent slots in that order.
        If state.Publish_Topic_IDIndex > -1 Then 'Publish_Topic_ID
            state.ParameterTypeStrings.Add("Publish_Topic_ID")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Topic_IDIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 260: with the counter at 0 and only Name and Publish_Include_Topic_Id present, it
        ' takes slot 1.
        If state.Publish_Include_Topic_IdIndex > -1 Then 'Publish_Include_Topic_Id
            state.ParameterTypeStrings.Add("Publish_Include_Topic_Id")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Include_Topic_IdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 261: with every earlier column present and the counter at 0,
        ' Include_All_Tags_Each_Publish takes slot 260.
        If state.Include_All_Tags_Each_PublishIndex > -1 Then 'Include_All_Tags_Each_Publish
            state.ParameterTypeStrings.Add("Include_All_Tags_Each_Publish")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendInclude_All_Tags_Each_PublishIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Include_Tags_For_Period and Include_Tags_Time are consecutive tests, so when both are
        ' present their slots are adjacent.
        If state.Include_Tags_For_PeriodIndex > -1 Then 'Include_Tags_For_Period
            state.ParameterTypeStrings.Add("Include_Tags_For_Period")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendInclude_Tags_For_PeriodIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 263: with the counter at 0 and only Name and Include_Tags_Time present, it gets
        ' slot 1.
        If state.Include_Tags_TimeIndex > -1 Then 'Include_Tags_Time
            state.ParameterTypeStrings.Add("Include_Tags_Time")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendInclude_Tags_TimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Publish_Type, test 264, starts four Publish_ tests. With every earlier column present
        ' and the counter at 0, it takes slot 263.
        If state.Publish_TypeIndex > -1 Then 'Publish_Type
            state.ParameterTypeStrings.Add("Publish_Type")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_TypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 265: Publish_Trigger_Tag's slot ranges from entry+1 to entry+264.
        If state.Publish_Trigger_TagIndex > -1 Then 'Publish_Trigger_Tag
            state.ParameterTypeStrings.Add("Publish_Trigger_Tag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Trigger_TagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, Publish_Trigger_Tag and
        ' Publish_Digital_Trigger_Type present, the latter gets slot 2.
        If state.Publish_Digital_Trigger_TypeIndex > -1 Then 'Publish_Digital_Trigger_Type
            state.ParameterTypeStrings.Add("Publish_Digital_Trigger_Type")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Digital_Trigger_TypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 267: with every earlier column present and the counter at 0, Publish_Time_of_Day
        ' takes slot 266.
        If state.Publish_Time_of_DayIndex > -1 Then 'Publish_Time_of_Day
            state.ParameterTypeStrings.Add("Publish_Time_of_Day")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendPublish_Time_of_DayIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and EnableStoreAndForward present, it takes slot 1.
        If state.EnableStoreAndForwardIndex > -1 Then 'EnableStoreAndForward
            state.ParameterTypeStrings.Add("EnableStoreAndForward")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendEnableStoreAndForwardIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 269: LastInFirstOut follows EnableStoreAndForward, so when both are present their
        ' slots are adjacent.
        If state.LastInFirstOutIndex > -1 Then 'LastInFirstOut
            state.ParameterTypeStrings.Add("LastInFirstOut")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendLastInFirstOutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' EnableFailover is tested just before the Failover_ columns, but their presence is
        ' checked independently. A Failover_ column gets a slot whether or not EnableFailover is
        ' present.
        If state.EnableFailoverIndex > -1 Then 'EnableFailover
            state.ParameterTypeStrings.Add("EnableFailover")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendEnableFailoverIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 271: with every earlier column present and the counter at 0, Failover_IPAddress
        ' takes slot 270.
        If state.Failover_IPAddressIndex > -1 Then 'Failover_IPAddress
            state.ParameterTypeStrings.Add("Failover_IPAddress")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_IPAddressIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Failover_TCPPortNumber is mapped from its own index only. The primary TCPPortNumber at
        ' test 34 affects it only by moving its slot up one when present.
        If state.Failover_TCPPortNumberIndex > -1 Then 'Failover_TCPPortNumber
            state.ParameterTypeStrings.Add("Failover_TCPPortNumber")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_TCPPortNumberIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 273: with the counter at 0 and only Name and Failover_SerialPortNumber present, it
        ' gets slot 1.
        If state.Failover_SerialPortNumberIndex > -1 Then 'Failover_SerialPortNumber
            state.ParameterTypeStrings.Add("Failover_SerialPortNumber")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_SerialPortNumberIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Failover_SerialPortName takes
        ' slot 273.
        If state.Failover_SerialPortNameIndex > -1 Then 'Failover_SerialPortName
            state.ParameterTypeStrings.Add("Failover_SerialPortName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_SerialPortNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 275 begins the four failover serial framing tests, in the same order as BaudRate
        ' through StopBits at tests 39 to 42.
        If state.Failover_BaudRateIndex > -1 Then 'Failover_BaudRate
            state.ParameterTypeStrings.Add("Failover_BaudRate")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_BaudRateIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, Failover_BaudRate and Failover_DataBits present,
        ' Failover_DataBits takes slot 2.
        If state.Failover_DataBitsIndex > -1 Then 'Failover_DataBits
            state.ParameterTypeStrings.Add("Failover_DataBits")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_DataBitsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 277: Failover_Parity's slot ranges from entry+1 to entry+276.
        If state.Failover_ParityIndex > -1 Then 'Failover_Parity
            state.ParameterTypeStrings.Add("Failover_Parity")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_ParityIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Failover_StopBits takes slot
        ' 277.
        If state.Failover_StopBitsIndex > -1 Then 'Failover_StopBits
            state.ParameterTypeStrings.Add("Failover_StopBits")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_StopBitsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 279: Failover_Backplane and Failover_Slot mirror Backplane and Slot. When both are
        ' present they take adjacent slots.
        If state.Failover_BackplaneIndex > -1 Then 'Failover_Backplane
            state.ParameterTypeStrings.Add("Failover_Backplane")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_BackplaneIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Failover_Slot present, it gets slot 1.
        If state.Failover_SlotIndex > -1 Then 'Failover_Slot
            state.ParameterTypeStrings.Add("Failover_Slot")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_SlotIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 281: with every earlier column present and the counter at 0, Failover_SiemensRack
        ' takes slot 280.
        If state.Failover_SiemensRackIndex > -1 Then 'Failover_SiemensRack
            state.ParameterTypeStrings.Add("Failover_SiemensRack")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_SiemensRackIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Failover_SiemensRack and Failover_SiemensSlot are consecutive tests, and a file may
        ' carry either one alone.
        If state.Failover_SiemensSlotIndex > -1 Then 'Failover_SiemensSlot
            state.ParameterTypeStrings.Add("Failover_SiemensSlot")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_SiemensSlotIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 283: with the counter at 0 and only Name and Failover_AB_CSP_TCPPortNumber present,
        ' it takes slot 1.
        If state.Failover_AB_CSP_TCPPortNumberIndex > -1 Then 'Failover_AB_CSP_TCPPortNumber
            state.ParameterTypeStrings.Add("Failover_AB_CSP_TCPPortNumber")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AB_CSP_TCPPortNumberIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Failover_AB_EIP_TCPPortNumber
        ' takes slot 283.
        If state.Failover_AB_EIP_TCPPortNumberIndex > -1 Then 'Failover_AB_EIP_TCPPortNumber
            state.ParameterTypeStrings.Add("Failover_AB_EIP_TCPPortNumber")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AB_EIP_TCPPortNumberIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 285: when Failover_UserName and Failover_Password are both present they get
        ' adjacent slots, with the user name first.
        If state.Failover_UserNameIndex > -1 Then 'Failover_UserName
            state.ParameterTypeStrings.Add("Failover_UserName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_UserNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Failover_Password present, it gets slot 1.
        If state.Failover_PasswordIndex > -1 Then 'Failover_Password
            state.ParameterTypeStrings.Add("Failover_Password")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_PasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 287 starts the Failover_Azure tests. They follow the order of the primary Azure
        ' tests from AzureEventHubHost to AzureIoTTransport.
        If state.Failover_AzureEventHubHostIndex > -1 Then 'Failover_AzureEventHubHost
            state.ParameterTypeStrings.Add("Failover_AzureEventHubHost")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureEventHubHostIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Failover_AzureTenantId takes
        ' slot 287.
        If state.Failover_AzureTenantIdIndex > -1 Then 'Failover_AzureTenantId
            state.ParameterTypeStrings.Add("Failover_AzureTenantId")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureTenantIdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 289: with the counter at 0 and only Name and Failover_AzureClientId present, it
        ' gets slot 1.
        If state.Failover_AzureClientIdIndex > -1 Then 'Failover_AzureClientId
            state.ParameterTypeStrings.Add("Failover_AzureClientId")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureClientIdIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Failover_AzureClientSecret's slot ranges from entry+1 to entry+289.
        If state.Failover_AzureClientSecretIndex > -1 Then 'Failover_AzureClientSecret
            state.ParameterTypeStrings.Add("Failover_AzureClientSecret")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureClientSecretIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 291: with every earlier column present and the counter at 0,
        ' Failover_AzureSchemaGroup takes slot 290.
        If state.Failover_AzureSchemaGroupIndex > -1 Then 'Failover_AzureSchemaGroup
            state.ParameterTypeStrings.Add("Failover_AzureSchemaGroup")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureSchemaGroupIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Failover_AzureSchemaGroup and Failover_AzureSchemaGUID are consecutive tests, so when
        ' both are present their slots are adjacent.
        If state.Failover_AzureSchemaGUIDIndex > -1 Then 'Failover_AzureSchemaGUID
            state.ParameterTypeStrings.Add("Failover_AzureSchemaGUID")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureSchemaGUIDIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 293: with the counter at 0 and only Name and Failover_AzureIoTDeviceID present, it
        ' takes slot 1.
        If state.Failover_AzureIoTDeviceIDIndex > -1 Then 'Failover_AzureIoTDeviceID
            state.ParameterTypeStrings.Add("Failover_AzureIoTDeviceID")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureIoTDeviceIDIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0,
        ' Failover_AzureIoTConnectionString takes slot 293.
        If state.Failover_AzureIoTConnectionStringIndex > -1 Then 'Failover_AzureIoTConnectionString
            state.ParameterTypeStrings.Add("Failover_AzureIoTConnectionString")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureIoTConnectionStringIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 295: Failover_AzureIoTHubURL is mapped only from its own index, whatever the
        ' primary AzureIoTHubURL column holds.
        If state.Failover_AzureIoTHubURLIndex > -1 Then 'Failover_AzureIoTHubURL
            state.ParameterTypeStrings.Add("Failover_AzureIoTHubURL")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureIoTHubURLIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Failover_AzurePartitionKey present, it gets slot
        ' 1.
        If state.Failover_AzurePartitionKeyIndex > -1 Then 'Failover_AzurePartitionKey
            state.ParameterTypeStrings.Add("Failover_AzurePartitionKey")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzurePartitionKeyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 297: with every earlier column present and the counter at 0,
        ' Failover_AzureIoTTransport takes slot 296.
        If state.Failover_AzureIoTTransportIndex > -1 Then 'Failover_AzureIoTTransport
            state.ParameterTypeStrings.Add("Failover_AzureIoTTransport")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AzureIoTTransportIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Failover_CreateCertificate starts the failover certificate tests. They keep the order of
        ' CreateCertificate through ServerPFXCertificatePassword at tests 146 to 153.
        If state.Failover_CreateCertificateIndex > -1 Then 'Failover_CreateCertificate
            state.ParameterTypeStrings.Add("Failover_CreateCertificate")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_CreateCertificateIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 299: with the counter at 0 and only Name and Failover_CertificateFilePath present,
        ' it takes slot 1.
        If state.Failover_CertificateFilePathIndex > -1 Then 'Failover_CertificateFilePath
            state.ParameterTypeStrings.Add("Failover_CertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_CertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Failover_PrivateKeyFilePath
        ' takes slot 299.
        If state.Failover_PrivateKeyFilePathIndex > -1 Then 'Failover_PrivateKeyFilePath
            state.ParameterTypeStrings.Add("Failover_PrivateKeyFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_PrivateKeyFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 301: when Failover_PFXCertificateFilePath and Failover_PFXCertificatePassword are
        ' both present their slots are adjacent.
        If state.Failover_PFXCertificateFilePathIndex > -1 Then 'Failover_PFXCertificateFilePath
            state.ParameterTypeStrings.Add("Failover_PFXCertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_PFXCertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Failover_PFXCertificatePassword's slot ranges from entry+1 to entry+301.
        If state.Failover_PFXCertificatePasswordIndex > -1 Then 'Failover_PFXCertificatePassword
            state.ParameterTypeStrings.Add("Failover_PFXCertificatePassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_PFXCertificatePasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 303: with the counter at 0 and only Name and Failover_ServerCertificateFilePath
        ' present, it gets slot 1.
        If state.Failover_ServerCertificateFilePathIndex > -1 Then 'Failover_ServerCertificateFilePath
            state.ParameterTypeStrings.Add("Failover_ServerCertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_ServerCertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0,
        ' Failover_ServerPFXCertificateFilePath takes slot 303.
        If state.Failover_ServerPFXCertificateFilePathIndex > -1 Then 'Failover_ServerPFXCertificateFilePath
            state.ParameterTypeStrings.Add("Failover_ServerPFXCertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_ServerPFXCertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 305: Failover_ServerPFXCertificatePassword ends the failover certificate run.
        If state.Failover_ServerPFXCertificatePasswordIndex > -1 Then 'Failover_ServerPFXCertificatePassword
            state.ParameterTypeStrings.Add("Failover_ServerPFXCertificatePassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_ServerPFXCertificatePasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Failover_IoTEndPoint present, it takes slot 1.
        If state.Failover_IoTEndPointIndex > -1 Then 'Failover_IoTEndPoint
            state.ParameterTypeStrings.Add("Failover_IoTEndPoint")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_IoTEndPointIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 307: with every earlier column present and the counter at 0, Failover_AWSBrokerPort
        ' takes slot 306.
        If state.Failover_AWSBrokerPortIndex > -1 Then 'Failover_AWSBrokerPort
            state.ParameterTypeStrings.Add("Failover_AWSBrokerPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_AWSBrokerPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Failover_AWSBrokerPort and Failover_MQTTPort are consecutive tests, as their primary
        ' columns are at tests 155 and 156.
        If state.Failover_MQTTPortIndex > -1 Then 'Failover_MQTTPort
            state.ParameterTypeStrings.Add("Failover_MQTTPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_MQTTPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 309: Failover_RTSEnable's slot ranges from entry+1 to entry+308.
        If state.Failover_RTSEnableIndex > -1 Then 'Failover_RTSEnable
            state.ParameterTypeStrings.Add("Failover_RTSEnable")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_RTSEnableIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Failover_OPCUAServer takes slot
        ' 309.
        If state.Failover_OPCUAServerIndex > -1 Then 'Failover_OPCUAServer
            state.ParameterTypeStrings.Add("Failover_OPCUAServer")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_OPCUAServerIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 311: when Failover_OPCUAServer and Failover_OPCUAEndPoint are both present they get
        ' adjacent slots, with the server first.
        If state.Failover_OPCUAEndPointIndex > -1 Then 'Failover_OPCUAEndPoint
            state.ParameterTypeStrings.Add("Failover_OPCUAEndPoint")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_OPCUAEndPointIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Failover_OPCUAUseSecurity present, it gets slot
        ' 1.
        If state.Failover_OPCUAUseSecurityIndex > -1 Then 'Failover_OPCUAUseSecurity
            state.ParameterTypeStrings.Add("Failover_OPCUAUseSecurity")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_OPCUAUseSecurityIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 313: Failover_MTConnect_LiveDataUrl is mapped between Failover_OPCUAUseSecurity and
        ' Failover_OPCUAUseUsername, so it splits the failover OPCUA run instead of following it.
        If state.Failover_MTConnect_LiveDataUrlIndex > -1 Then 'Failover_MTConnect_LiveDataUrl
            state.ParameterTypeStrings.Add("Failover_MTConnect_LiveDataUrl")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_MTConnect_LiveDataUrlIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, Failover_OPCUAUseUsername takes
        ' slot 313.
        If state.Failover_OPCUAUseUsernameIndex > -1 Then 'Failover_OPCUAUseUsername
            state.ParameterTypeStrings.Add("Failover_OPCUAUseUsername")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_OPCUAUseUsernameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 315: Failover_OPCUAAuthenticationType's slot is one above the nearest earlier
        ' present column.
        If state.Failover_OPCUAAuthenticationTypeIndex > -1 Then 'Failover_OPCUAAuthenticationType
            state.ParameterTypeStrings.Add("Failover_OPCUAAuthenticationType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_OPCUAAuthenticationTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and Failover_OPCUAUsername present, it takes slot 1.
        If state.Failover_OPCUAUsernameIndex > -1 Then 'Failover_OPCUAUsername
            state.ParameterTypeStrings.Add("Failover_OPCUAUsername")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_OPCUAUsernameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 317: with every earlier column present and the counter at 0, Failover_OPCUAPassword
        ' takes slot 316.
        If state.Failover_OPCUAPasswordIndex > -1 Then 'Failover_OPCUAPassword
            state.ParameterTypeStrings.Add("Failover_OPCUAPassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_OPCUAPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Failover_OPCUAPFXCertificateFilePath and the next test, its password, mirror the primary
        ' pair at tests 206 and 207.
        If state.Failover_OPCUAPFXCertificateFilePathIndex > -1 Then 'Failover_OPCUAPFXCertificateFilePath
            state.ParameterTypeStrings.Add("Failover_OPCUAPFXCertificateFilePath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_OPCUAPFXCertificateFilePathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 319 is the last Failover_ test in this run. With every earlier column present and
        ' the counter at 0, it takes slot 318.
        If state.Failover_OPCUAPFXCertificatePasswordIndex > -1 Then 'Failover_OPCUAPFXCertificatePassword
            state.ParameterTypeStrings.Add("Failover_OPCUAPFXCertificatePassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_OPCUAPFXCertificatePasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 320: with every earlier column present and the counter at 0, Host takes slot 319.
        If state.HostIndex > -1 Then 'Host
            state.ParameterTypeStrings.Add("Host")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendHostIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Host and Failover_Host are mapped here rather than with the other Failover_ columns
        ' above. Their slots therefore come after all of those.
        If state.Failover_HostIndex > -1 Then 'Failover_Host
            ' With Host and every earlier column present and the counter at 0, Failover_Host takes
            ' slot 320. With only Name and Failover_Host present, it takes slot 1.
            state.ParameterTypeStrings.Add("Failover_Host")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_HostIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 322 starts the SpB tests. With every earlier column present and the counter at 0,
        ' SpBMode takes slot 321.
        If state.SpBModeIndex > -1 Then 'SpBMode
            state.ParameterTypeStrings.Add("SpBMode")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBModeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name, SpBMode and SpBSCADAHostMode present,
        ' SpBSCADAHostMode gets slot 2.
        If state.SpBSCADAHostModeIndex > -1 Then 'SpBSCADAHostMode
            state.ParameterTypeStrings.Add("SpBSCADAHostMode")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBSCADAHostModeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 324: SpBSCADAHostID's slot ranges from entry+1 to entry+323.
        If state.SpBSCADAHostIDIndex > -1 Then 'SpBSCADAHostID
            state.ParameterTypeStrings.Add("SpBSCADAHostID")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBSCADAHostIDIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, SpBSubscribe takes slot 324.
        If state.SpBSubscribeIndex > -1 Then 'SpBSubscribe
            state.ParameterTypeStrings.Add("SpBSubscribe")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBSubscribeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 326: SpBVersion is separate from InfluxDBVersion, SNMP_Version and oBIX_Version.
        ' Each is mapped only from its own index.
        If state.SpBVersionIndex > -1 Then 'SpBVersion
            state.ParameterTypeStrings.Add("SpBVersion")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBVersionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and SpBReorderTimeout present, it gets slot 1.
        If state.SpBReorderTimeoutIndex > -1 Then 'SpBReorderTimeout
            state.ParameterTypeStrings.Add("SpBReorderTimeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBReorderTimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 328: AddTagsAutomatically is a different column from MTConnect_AddTagsAutomatically
        ' at test 168. When both are present they take separate slots.
        If state.AddTagsAutomaticallyIndex > -1 Then 'AddTagsAutomatically
            state.ParameterTypeStrings.Add("AddTagsAutomatically")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAddTagsAutomaticallyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present and the counter at 0, SpBFilterGroups takes slot 328.
        If state.SpBFilterGroupsIndex > -1 Then 'SpBFilterGroups
            state.ParameterTypeStrings.Add("SpBFilterGroups")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBFilterGroupsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 330: the three SpBFilter tests run groups, edge nodes, devices. Any subset of them
        ' that is present gets consecutive slots in that order.
        If state.SpBFilterEdgeNodesIndex > -1 Then 'SpBFilterEdgeNodes
            state.ParameterTypeStrings.Add("SpBFilterEdgeNodes")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBFilterEdgeNodesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0 and only Name and SpBFilterDevices present, it takes slot 1.
        If state.SpBFilterDevicesIndex > -1 Then 'SpBFilterDevices
            state.ParameterTypeStrings.Add("SpBFilterDevices")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBFilterDevicesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 332 is the last before the user-defined names. With every earlier column present
        ' and the counter at 0, SpBExcludeMetrics takes slot 331, so the first user-defined name
        ' would then get slot 332.
        If state.SpBExcludeMetricsIndex > -1 Then 'SpBExcludeMetrics
            state.ParameterTypeStrings.Add("SpBExcludeMetrics")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSpBExcludeMetricsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' User-defined columns are inserted in the middle of the fixed list. Every slot handed out
        ' after this point, from the Snowflake settings through to BACnet, shifts by
        ' UDIColumnNames.Count. With an empty list this block adds nothing and those later slots
        ' keep the same numbers as without it.
        If state.UDIColumnNames.Count > 0 Then
            ' j counts positions in UDIColumnNames. Each pass appends exactly one entry to
            ' SendUDIColumnIndexes, so j is also the position of the matching slot there whenever
            ' that list starts out empty.
            Dim j As Integer
            ' Step 1 walks the names in list order, and that is the order their slots are handed
            ' out in. Reversing the loop would reverse the slot numbers.
            For j = 0 To state.UDIColumnNames.Count - 1 Step 1
                ' Names go in as stored in UDIColumnNames. Nothing here compares them with the
                ' built-in names or with each other, so a name that appears twice gets two slots.
                state.ParameterTypeStrings.Add(CStr(state.UDIColumnNames(j)))
                ' As with the fixed columns, the array is reallocated on each pass. After the last
                ' pass its length equals the counter's new value, one past the last name's slot.
                ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
                ' Slots are appended in the same order as UDIColumnNames, so
                ' SendUDIColumnIndexes(j) is the slot for UDIColumnNames(j). For example, with 40
                ' slots already taken and two names, they get slots 40 and 41 and the counter ends
                ' at 42.
                state.SendUDIColumnIndexes.Add(state.NumberOfParameterTypesToSend)
                ' The counter goes up once per name. With the counter at 332 and three names, the
                ' loop leaves it at 335, and Snowflake_TransportType, if present, gets slot 335.
                state.NumberOfParameterTypesToSend += 1
            Next j
        End If

        ' Slots from here on also depend on UDIColumnNames.Count, on top of every optional column
        ' above.
        If state.Snowflake_TransportTypeIndex > -1 Then 'Snowflake_TransportType
            ' Test 333 is the first slot shifted by the user-defined names. With every earlier
            ' column present, the counter at 0 and U names, Snowflake_TransportType takes slot 332
            ' + U.
            state.ParameterTypeStrings.Add("Snowflake_TransportType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_TransportTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and
        ' Snowflake_AccountIdentifier present, it gets slot 1. Each user-defined name adds one.
        If state.Snowflake_AccountIdentifierIndex > -1 Then 'Snowflake_AccountIdentifier
            state.ParameterTypeStrings.Add("Snowflake_AccountIdentifier")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_AccountIdentifierIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 335: Snowflake_AccountHostOverride's slot ranges from entry+1+U to entry+334+U,
        ' where U is UDIColumnNames.Count.
        If state.Snowflake_AccountHostOverrideIndex > -1 Then 'Snowflake_AccountHostOverride
            state.ParameterTypeStrings.Add("Snowflake_AccountHostOverride")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_AccountHostOverrideIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Snowflake_User is separate from UserName and DBUserName. Only Snowflake_UserIndex
        ' decides whether it gets a slot.
        If state.Snowflake_UserIndex > -1 Then 'Snowflake_User
            state.ParameterTypeStrings.Add("Snowflake_User")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_UserIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 337: with every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_AuthType takes slot 336.
        If state.Snowflake_AuthTypeIndex > -1 Then 'Snowflake_AuthType
            state.ParameterTypeStrings.Add("Snowflake_AuthType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_AuthTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Snowflake_PrivateKeyPem and Snowflake_PrivateKeyPath are consecutive, independent tests,
        ' and a file may carry either one alone.
        If state.Snowflake_PrivateKeyPemIndex > -1 Then 'Snowflake_PrivateKeyPem
            state.ParameterTypeStrings.Add("Snowflake_PrivateKeyPem")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_PrivateKeyPemIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 339: with the counter at 0, two user-defined names, and only Name and
        ' Snowflake_PrivateKeyPath present, it gets slot 3.
        If state.Snowflake_PrivateKeyPathIndex > -1 Then 'Snowflake_PrivateKeyPath
            state.ParameterTypeStrings.Add("Snowflake_PrivateKeyPath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_PrivateKeyPathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_PrivateKeyPassphrase takes slot 339.
        If state.Snowflake_PrivateKeyPassphraseIndex > -1 Then 'Snowflake_PrivateKeyPassphrase
            state.ParameterTypeStrings.Add("Snowflake_PrivateKeyPassphrase")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_PrivateKeyPassphraseIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 341: Snowflake_ProgrammaticAccessToken's slot is one above the highest slot already
        ' handed out, which may belong to a user-defined name.
        If state.Snowflake_ProgrammaticAccessTokenIndex > -1 Then 'Snowflake_ProgrammaticAccessToken
            state.ParameterTypeStrings.Add("Snowflake_ProgrammaticAccessToken")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_ProgrammaticAccessTokenIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and
        ' Snowflake_IngestHostOverride present, it takes slot 1.
        If state.Snowflake_IngestHostOverrideIndex > -1 Then 'Snowflake_IngestHostOverride
            state.ParameterTypeStrings.Add("Snowflake_IngestHostOverride")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_IngestHostOverrideIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 343: with every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_Database takes slot 342.
        If state.Snowflake_DatabaseIndex > -1 Then 'Snowflake_Database
            state.ParameterTypeStrings.Add("Snowflake_Database")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_DatabaseIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Snowflake_Database, Snowflake_SchemaName, Snowflake_Table and Snowflake_Pipe run in the
        ' same order as their failover copies at tests 377 to 380.
        If state.Snowflake_SchemaNameIndex > -1 Then 'Snowflake_SchemaName
            state.ParameterTypeStrings.Add("Snowflake_SchemaName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_SchemaNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 345: with the counter at 0, one user-defined name, and only Name and
        ' Snowflake_Table present, it gets slot 2.
        If state.Snowflake_TableIndex > -1 Then 'Snowflake_Table
            state.ParameterTypeStrings.Add("Snowflake_Table")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_TableIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_Pipe takes slot 345.
        If state.Snowflake_PipeIndex > -1 Then 'Snowflake_Pipe
            state.ParameterTypeStrings.Add("Snowflake_Pipe")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_PipeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 347: Snowflake_ChannelName has no failover test. Its slot ranges from entry+1+U to
        ' entry+346+U.
        If state.Snowflake_ChannelNameIndex > -1 Then 'Snowflake_ChannelName
            state.ParameterTypeStrings.Add("Snowflake_ChannelName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_ChannelNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and
        ' Snowflake_CreateTableIfMissing present, it takes slot 1.
        If state.Snowflake_CreateTableIfMissingIndex > -1 Then 'Snowflake_CreateTableIfMissing
            state.ParameterTypeStrings.Add("Snowflake_CreateTableIfMissing")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_CreateTableIfMissingIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 349: with every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_FailOnUncommittedRows takes slot 348.
        If state.Snowflake_FailOnUncommittedRowsIndex > -1 Then 'Snowflake_FailOnUncommittedRows
            state.ParameterTypeStrings.Add("Snowflake_FailOnUncommittedRows")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_FailOnUncommittedRowsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Snowflake_ColumnMap is a separate column from AvroSchemaMap. When both are present they
        ' take separate slots.
        If state.Snowflake_ColumnMapIndex > -1 Then 'Snowflake_ColumnMap
            state.ParameterTypeStrings.Add("Snowflake_ColumnMap")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_ColumnMapIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 351: when Snowflake_MaxRequestBytes and Snowflake_MaxLatencyMs are both present
        ' their slots are adjacent.
        If state.Snowflake_MaxRequestBytesIndex > -1 Then 'Snowflake_MaxRequestBytes
            state.ParameterTypeStrings.Add("Snowflake_MaxRequestBytes")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_MaxRequestBytesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_MaxLatencyMs takes slot 351.
        If state.Snowflake_MaxLatencyMsIndex > -1 Then 'Snowflake_MaxLatencyMs
            state.ParameterTypeStrings.Add("Snowflake_MaxLatencyMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_MaxLatencyMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 353: Snowflake_Compression is separate from Kafka_CompressionType and is mapped
        ' only from its own index.
        If state.Snowflake_CompressionIndex > -1 Then 'Snowflake_Compression
            state.ParameterTypeStrings.Add("Snowflake_Compression")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_CompressionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and
        ' Snowflake_RequestTimeoutMs present, it gets slot 1.
        If state.Snowflake_RequestTimeoutMsIndex > -1 Then 'Snowflake_RequestTimeoutMs
            state.ParameterTypeStrings.Add("Snowflake_RequestTimeoutMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_RequestTimeoutMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 355: with every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_MaxRetries takes slot 354.
        If state.Snowflake_MaxRetriesIndex > -1 Then 'Snowflake_MaxRetries
            state.ParameterTypeStrings.Add("Snowflake_MaxRetries")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_MaxRetriesIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Snowflake_MaxRetries and Snowflake_RetryBackoffMs are consecutive tests, so when both
        ' are present their slots are adjacent.
        If state.Snowflake_RetryBackoffMsIndex > -1 Then 'Snowflake_RetryBackoffMs
            state.ParameterTypeStrings.Add("Snowflake_RetryBackoffMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_RetryBackoffMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 357 starts three Snowflake validation settings followed by five value and Tag
        ' pairs. Each of these thirteen columns is mapped only when present.
        If state.Snowflake_EnableValidationIndex > -1 Then 'Snowflake_EnableValidation
            state.ParameterTypeStrings.Add("Snowflake_EnableValidation")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_EnableValidationIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_ValidationInterval takes slot 357.
        If state.Snowflake_ValidationIntervalIndex > -1 Then 'Snowflake_ValidationInterval
            state.ParameterTypeStrings.Add("Snowflake_ValidationInterval")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_ValidationIntervalIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 359: Snowflake_ValidationErrorAction's slot ranges from entry+1+U to entry+358+U.
        If state.Snowflake_ValidationErrorActionIndex > -1 Then 'Snowflake_ValidationErrorAction
            state.ParameterTypeStrings.Add("Snowflake_ValidationErrorAction")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_ValidationErrorActionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and
        ' Snowflake_Validation_RowsInserted present, it takes slot 1.
        If state.Snowflake_Validation_RowsInsertedIndex > -1 Then 'Snowflake_Validation_RowsInserted
            state.ParameterTypeStrings.Add("Snowflake_Validation_RowsInserted")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_RowsInsertedIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 361: like the Comm_ Tag partners, Snowflake_Validation_RowsInsertedTag is tested
        ' separately from its value column and may be present alone.
        If state.Snowflake_Validation_RowsInsertedTagIndex > -1 Then 'Snowflake_Validation_RowsInsertedTag
            state.ParameterTypeStrings.Add("Snowflake_Validation_RowsInsertedTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_RowsInsertedTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_Validation_RowsErrorCount takes slot 361.
        If state.Snowflake_Validation_RowsErrorCountIndex > -1 Then 'Snowflake_Validation_RowsErrorCount
            state.ParameterTypeStrings.Add("Snowflake_Validation_RowsErrorCount")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_RowsErrorCountIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 363: with the counter at 0, no user-defined names, and only Name, the
        ' RowsErrorCount column and this Tag present, the Tag gets slot 2.
        If state.Snowflake_Validation_RowsErrorCountTagIndex > -1 Then 'Snowflake_Validation_RowsErrorCountTag
            state.ParameterTypeStrings.Add("Snowflake_Validation_RowsErrorCountTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_RowsErrorCountTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Snowflake_Validation_LastErrorMessage's slot is one above the highest slot already
        ' handed out.
        If state.Snowflake_Validation_LastErrorMessageIndex > -1 Then 'Snowflake_Validation_LastErrorMessage
            state.ParameterTypeStrings.Add("Snowflake_Validation_LastErrorMessage")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_LastErrorMessageIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 365: with every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_Validation_LastErrorMessageTag takes slot 364.
        If state.Snowflake_Validation_LastErrorMessageTagIndex > -1 Then 'Snowflake_Validation_LastErrorMessageTag
            state.ParameterTypeStrings.Add("Snowflake_Validation_LastErrorMessageTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_LastErrorMessageTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and
        ' Snowflake_Validation_LatencyMs present, it gets slot 1.
        If state.Snowflake_Validation_LatencyMsIndex > -1 Then 'Snowflake_Validation_LatencyMs
            state.ParameterTypeStrings.Add("Snowflake_Validation_LatencyMs")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_LatencyMsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 367: Snowflake_Validation_LatencyMsTag follows its value column, so when both are
        ' present their slots are adjacent.
        If state.Snowflake_Validation_LatencyMsTagIndex > -1 Then 'Snowflake_Validation_LatencyMsTag
            state.ParameterTypeStrings.Add("Snowflake_Validation_LatencyMsTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_LatencyMsTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_Validation_LastCommittedOffset takes slot 367.
        If state.Snowflake_Validation_LastCommittedOffsetIndex > -1 Then 'Snowflake_Validation_LastCommittedOffset
            state.ParameterTypeStrings.Add("Snowflake_Validation_LastCommittedOffset")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_LastCommittedOffsetIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 369 is the last primary Snowflake test. With every earlier column present, the
        ' counter at 0 and no user-defined names, it takes slot 368.
        If state.Snowflake_Validation_LastCommittedOffsetTagIndex > -1 Then 'Snowflake_Validation_LastCommittedOffsetTag
            state.ParameterTypeStrings.Add("Snowflake_Validation_LastCommittedOffsetTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Validation_LastCommittedOffsetTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' The Snowflake failover columns cover only some of the primary Snowflake settings. Each
        ' of them is still mapped only when present.
        If state.Snowflake_Failover_AccountIdentifierIndex > -1 Then 'Snowflake_Failover_AccountIdentifier
            ' Test 370: with every earlier column present, the counter at 0 and no user-defined
            ' names, Snowflake_Failover_AccountIdentifier takes slot 369.
            state.ParameterTypeStrings.Add("Snowflake_Failover_AccountIdentifier")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_AccountIdentifierIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and
        ' Snowflake_Failover_AccountHostOverride present, it gets slot 1.
        If state.Snowflake_Failover_AccountHostOverrideIndex > -1 Then 'Snowflake_Failover_AccountHostOverride
            state.ParameterTypeStrings.Add("Snowflake_Failover_AccountHostOverride")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_AccountHostOverrideIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 372: Snowflake_Failover_User is mapped only from its own index, whatever
        ' Snowflake_User holds.
        If state.Snowflake_Failover_UserIndex > -1 Then 'Snowflake_Failover_User
            state.ParameterTypeStrings.Add("Snowflake_Failover_User")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_UserIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' There is no failover copy of Snowflake_AuthType, so Snowflake_Failover_PrivateKeyPem
        ' directly follows Snowflake_Failover_User in the test order.
        If state.Snowflake_Failover_PrivateKeyPemIndex > -1 Then 'Snowflake_Failover_PrivateKeyPem
            state.ParameterTypeStrings.Add("Snowflake_Failover_PrivateKeyPem")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_PrivateKeyPemIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 374: with every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_Failover_PrivateKeyPath takes slot 373.
        If state.Snowflake_Failover_PrivateKeyPathIndex > -1 Then 'Snowflake_Failover_PrivateKeyPath
            state.ParameterTypeStrings.Add("Snowflake_Failover_PrivateKeyPath")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_PrivateKeyPathIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Snowflake_Failover_PrivateKeyPassphrase's slot ranges from entry+1+U to entry+374+U.
        If state.Snowflake_Failover_PrivateKeyPassphraseIndex > -1 Then 'Snowflake_Failover_PrivateKeyPassphrase
            state.ParameterTypeStrings.Add("Snowflake_Failover_PrivateKeyPassphrase")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_PrivateKeyPassphraseIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 376: with the counter at 0, no user-defined names, and only Name and
        ' Snowflake_Failover_ProgrammaticAccessToken present, it takes slot 1.
        If state.Snowflake_Failover_ProgrammaticAccessTokenIndex > -1 Then 'Snowflake_Failover_ProgrammaticAccessToken
            state.ParameterTypeStrings.Add("Snowflake_Failover_ProgrammaticAccessToken")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_ProgrammaticAccessTokenIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_Failover_Database takes slot 376.
        If state.Snowflake_Failover_DatabaseIndex > -1 Then 'Snowflake_Failover_Database
            state.ParameterTypeStrings.Add("Snowflake_Failover_Database")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_DatabaseIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 378: when Snowflake_Failover_SchemaName and Snowflake_Failover_Table are both
        ' present their slots are adjacent.
        If state.Snowflake_Failover_SchemaNameIndex > -1 Then 'Snowflake_Failover_SchemaName
            state.ParameterTypeStrings.Add("Snowflake_Failover_SchemaName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_SchemaNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and Snowflake_Failover_Table
        ' present, it gets slot 1.
        If state.Snowflake_Failover_TableIndex > -1 Then 'Snowflake_Failover_Table
            state.ParameterTypeStrings.Add("Snowflake_Failover_Table")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_TableIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 380: with every earlier column present, the counter at 0 and no user-defined names,
        ' Snowflake_Failover_Pipe takes slot 379.
        If state.Snowflake_Failover_PipeIndex > -1 Then 'Snowflake_Failover_Pipe
            state.ParameterTypeStrings.Add("Snowflake_Failover_Pipe")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSnowflake_Failover_PipeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 381: MonitorFailover is tested apart from EnableFailover at test 270. Each one that
        ' is present takes its own slot.
        If state.MonitorFailoverIndex > -1 Then 'MonitorFailover
            state.ParameterTypeStrings.Add("MonitorFailover")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMonitorFailoverIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' FailoverStateTag takes slot 381.
        If state.FailoverStateTagIndex > -1 Then 'FailoverStateTag
            state.ParameterTypeStrings.Add("FailoverStateTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailoverStateTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 383: ForceFailoverByTag and ForceFailoverTag are independent, so a file may carry
        ' the tag column without the flag.
        If state.ForceFailoverByTagIndex > -1 Then 'ForceFailoverByTag
            state.ParameterTypeStrings.Add("ForceFailoverByTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendForceFailoverByTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and ForceFailoverTag
        ' present, it gets slot 1.
        If state.ForceFailoverTagIndex > -1 Then 'ForceFailoverTag
            state.ParameterTypeStrings.Add("ForceFailoverTag")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendForceFailoverTagIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 385 starts fifteen SNMP_ tests. With every earlier column present, the counter at 0
        ' and no user-defined names, SNMP_Port takes slot 384.
        If state.SNMP_PortIndex > -1 Then 'SNMP_Port
            state.ParameterTypeStrings.Add("SNMP_Port")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_PortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' SNMP_Version is separate from the other version columns and is mapped only from its own
        ' index.
        If state.SNMP_VersionIndex > -1 Then 'SNMP_Version
            state.ParameterTypeStrings.Add("SNMP_Version")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_VersionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 387: when SNMP_ReadCommunity and SNMP_WriteCommunity are both present they get
        ' adjacent slots, with read first.
        If state.SNMP_ReadCommunityIndex > -1 Then 'SNMP_ReadCommunity
            state.ParameterTypeStrings.Add("SNMP_ReadCommunity")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_ReadCommunityIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and SNMP_WriteCommunity
        ' present, it takes slot 1.
        If state.SNMP_WriteCommunityIndex > -1 Then 'SNMP_WriteCommunity
            state.ParameterTypeStrings.Add("SNMP_WriteCommunity")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_WriteCommunityIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 389 begins six SNMP_V3 tests. Any subset of them that is present gets consecutive
        ' slots in test order.
        If state.SNMP_V3UserIndex > -1 Then 'SNMP_V3User
            state.ParameterTypeStrings.Add("SNMP_V3User")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_V3UserIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' SNMP_V3AuthProtocol takes slot 389.
        If state.SNMP_V3AuthProtocolIndex > -1 Then 'SNMP_V3AuthProtocol
            state.ParameterTypeStrings.Add("SNMP_V3AuthProtocol")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_V3AuthProtocolIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 391: SNMP_V3AuthPassword's slot ranges from entry+1+U to entry+390+U.
        If state.SNMP_V3AuthPasswordIndex > -1 Then 'SNMP_V3AuthPassword
            state.ParameterTypeStrings.Add("SNMP_V3AuthPassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_V3AuthPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' SNMP_V3PrivProtocol and SNMP_V3PrivPassword follow the same protocol-then-password order
        ' as the Auth pair above them.
        If state.SNMP_V3PrivProtocolIndex > -1 Then 'SNMP_V3PrivProtocol
            state.ParameterTypeStrings.Add("SNMP_V3PrivProtocol")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_V3PrivProtocolIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 393: with the counter at 0, no user-defined names, and only Name and
        ' SNMP_V3PrivPassword present, it gets slot 1.
        If state.SNMP_V3PrivPasswordIndex > -1 Then 'SNMP_V3PrivPassword
            state.ParameterTypeStrings.Add("SNMP_V3PrivPassword")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_V3PrivPasswordIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' SNMP_V3ContextName takes slot 393.
        If state.SNMP_V3ContextNameIndex > -1 Then 'SNMP_V3ContextName
            state.ParameterTypeStrings.Add("SNMP_V3ContextName")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_V3ContextNameIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 395: SNMP_MaxOidsPerRequest is separate from oBIX_MaxItemsPerRequest and
        ' BACnet_MaxObjectsPerRead. Each is mapped from its own index.
        If state.SNMP_MaxOidsPerRequestIndex > -1 Then 'SNMP_MaxOidsPerRequest
            state.ParameterTypeStrings.Add("SNMP_MaxOidsPerRequest")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_MaxOidsPerRequestIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and SNMP_MaxRepetitions
        ' present, it takes slot 1.
        If state.SNMP_MaxRepetitionsIndex > -1 Then 'SNMP_MaxRepetitions
            state.ParameterTypeStrings.Add("SNMP_MaxRepetitions")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_MaxRepetitionsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 397: with every earlier column present, the counter at 0 and no user-defined names,
        ' SNMP_Timeout takes slot 396.
        If state.SNMP_TimeoutIndex > -1 Then 'SNMP_Timeout
            state.ParameterTypeStrings.Add("SNMP_Timeout")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_TimeoutIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' SNMP_ReceiveTraps and SNMP_TrapPort are consecutive tests. A file may carry the port
        ' without the flag and still get a port slot.
        If state.SNMP_ReceiveTrapsIndex > -1 Then 'SNMP_ReceiveTraps
            state.ParameterTypeStrings.Add("SNMP_ReceiveTraps")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_ReceiveTrapsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 399 is the last SNMP_ test. With every earlier column present, the counter at 0 and
        ' no user-defined names, SNMP_TrapPort takes slot 398.
        If state.SNMP_TrapPortIndex > -1 Then 'SNMP_TrapPort
            state.ParameterTypeStrings.Add("SNMP_TrapPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSNMP_TrapPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and MongoDBPort present, it
        ' gets slot 1.
        If state.MongoDBPortIndex > -1 Then 'MongoDBPort
            state.ParameterTypeStrings.Add("MongoDBPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendMongoDBPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 401 starts the InfluxDB tests. InfluxDBPort is separate from the other port columns
        ' tested at 179 to 184.
        If state.InfluxDBPortIndex > -1 Then 'InfluxDBPort
            state.ParameterTypeStrings.Add("InfluxDBPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendInfluxDBPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' InfluxDBVersion takes slot 401.
        If state.InfluxDBVersionIndex > -1 Then 'InfluxDBVersion
            state.ParameterTypeStrings.Add("InfluxDBVersion")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendInfluxDBVersionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 403: InfluxDBUrl is separate from Url at test 407. When both are present they take
        ' separate slots.
        If state.InfluxDBUrlIndex > -1 Then 'InfluxDBUrl
            state.ParameterTypeStrings.Add("InfluxDBUrl")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendInfluxDBUrlIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name, InfluxDBUrl and
        ' InfluxDBBucket present, the bucket column takes slot 2.
        If state.InfluxDBBucketIndex > -1 Then 'InfluxDBBucket
            state.ParameterTypeStrings.Add("InfluxDBBucket")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendInfluxDBBucketIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 405: InfluxDBOrg's slot ranges from entry+1+U to entry+404+U.
        If state.InfluxDBOrgIndex > -1 Then 'InfluxDBOrg
            state.ParameterTypeStrings.Add("InfluxDBOrg")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendInfluxDBOrgIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' InfluxDBToken takes slot 405.
        If state.InfluxDBTokenIndex > -1 Then 'InfluxDBToken
            state.ParameterTypeStrings.Add("InfluxDBToken")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendInfluxDBTokenIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 407: Url, SecretKey, AmazonRegion, Cluster and AccessKey each carry their own label
        ' and are mapped only when present.
        If state.UrlIndex > -1 Then 'Url
            state.ParameterTypeStrings.Add("Url")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendUrlIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and SecretKey present, it
        ' gets slot 1.
        If state.SecretKeyIndex > -1 Then 'SecretKey
            state.ParameterTypeStrings.Add("SecretKey")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendSecretKeyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 409: with every earlier column present, the counter at 0 and no user-defined names,
        ' AmazonRegion takes slot 408.
        If state.AmazonRegionIndex > -1 Then 'AmazonRegion
            state.ParameterTypeStrings.Add("AmazonRegion")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAmazonRegionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Cluster directly follows AmazonRegion, so when both are present their slots are
        ' adjacent.
        If state.ClusterIndex > -1 Then 'Cluster
            state.ParameterTypeStrings.Add("Cluster")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendClusterIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 411: AccessKey is tested after SecretKey. When both are present, the SecretKey slot
        ' is lower even if AccessKey comes first in the file.
        If state.AccessKeyIndex > -1 Then 'AccessKey
            state.ParameterTypeStrings.Add("AccessKey")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendAccessKeyIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With every earlier column present, the counter at 0 and no user-defined names,
        ' RedshiftPort takes slot 411.
        If state.RedshiftPortIndex > -1 Then 'RedshiftPort
            state.ParameterTypeStrings.Add("RedshiftPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendRedshiftPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Test 413 starts the oBIX_ tests. With the counter at 0, no user-defined names, and only
        ' Name and oBIX_LobbyUrl present, it gets slot 1.
        If state.oBIX_LobbyUrlIndex > -1 Then 'oBIX_LobbyUrl
            state.ParameterTypeStrings.Add("oBIX_LobbyUrl")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_LobbyUrlIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Unlike most Failover_ columns, Failover_oBIX_LobbyUrl is tested right after its primary
        ' column, so when both are present their slots are always adjacent.
        If state.Failover_oBIX_LobbyUrlIndex > -1 Then 'Failover_oBIX_LobbyUrl
            state.ParameterTypeStrings.Add("Failover_oBIX_LobbyUrl")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendFailover_oBIX_LobbyUrlIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 415: with every earlier column present, the counter at 0 and no user-defined names,
        ' oBIX_Version takes slot 414.
        If state.oBIX_VersionIndex > -1 Then 'oBIX_Version
            state.ParameterTypeStrings.Add("oBIX_Version")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_VersionIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' oBIX_Binding and oBIX_Encoding are consecutive, independent tests, and a file may carry
        ' either one alone.
        If state.oBIX_BindingIndex > -1 Then 'oBIX_Binding
            state.ParameterTypeStrings.Add("oBIX_Binding")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_BindingIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 417: oBIX_Encoding's slot ranges from entry+1+U to entry+416+U.
        If state.oBIX_EncodingIndex > -1 Then 'oBIX_Encoding
            state.ParameterTypeStrings.Add("oBIX_Encoding")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_EncodingIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' With the counter at 0, no user-defined names, and only Name and oBIX_ReadMode present,
        ' it takes slot 1.
        If state.oBIX_ReadModeIndex > -1 Then 'oBIX_ReadMode
            state.ParameterTypeStrings.Add("oBIX_ReadMode")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_ReadModeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        ' Test 419: with every earlier column present, the counter at 0 and no user-defined names,
        ' oBIX_WatchLease takes slot 418.
        If state.oBIX_WatchLeaseIndex > -1 Then 'oBIX_WatchLease
            state.ParameterTypeStrings.Add("oBIX_WatchLease")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_WatchLeaseIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_MaxItemsPerRequestIndex > -1 Then 'oBIX_MaxItemsPerRequest
            state.ParameterTypeStrings.Add("oBIX_MaxItemsPerRequest")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_MaxItemsPerRequestIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_ImportAlarmsIndex > -1 Then 'oBIX_ImportAlarms
            state.ParameterTypeStrings.Add("oBIX_ImportAlarms")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_ImportAlarmsIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_AlarmSubjectHrefIndex > -1 Then 'oBIX_AlarmSubjectHref
            state.ParameterTypeStrings.Add("oBIX_AlarmSubjectHref")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_AlarmSubjectHrefIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_AlarmTypeIndex > -1 Then 'oBIX_AlarmType
            state.ParameterTypeStrings.Add("oBIX_AlarmType")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_AlarmTypeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_AlarmGroupSourceIndex > -1 Then 'oBIX_AlarmGroupSource
            state.ParameterTypeStrings.Add("oBIX_AlarmGroupSource")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_AlarmGroupSourceIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_AlarmGroupIndex > -1 Then 'oBIX_AlarmGroup
            state.ParameterTypeStrings.Add("oBIX_AlarmGroup")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_AlarmGroupIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_AlarmGroupChildIndex > -1 Then 'oBIX_AlarmGroupChild
            state.ParameterTypeStrings.Add("oBIX_AlarmGroupChild")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_AlarmGroupChildIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_AlarmPriorityChildIndex > -1 Then 'oBIX_AlarmPriorityChild
            state.ParameterTypeStrings.Add("oBIX_AlarmPriorityChild")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_AlarmPriorityChildIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_AlarmDefaultPriorityIndex > -1 Then 'oBIX_AlarmDefaultPriority
            state.ParameterTypeStrings.Add("oBIX_AlarmDefaultPriority")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_AlarmDefaultPriorityIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.oBIX_AlarmAckRemoteIndex > -1 Then 'oBIX_AlarmAckRemote
            state.ParameterTypeStrings.Add("oBIX_AlarmAckRemote")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendoBIX_AlarmAckRemoteIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        If state.BACnet_LocalAddressIndex > -1 Then 'BACnet_LocalAddress
            state.ParameterTypeStrings.Add("BACnet_LocalAddress")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBACnet_LocalAddressIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.BACnet_LocalPortIndex > -1 Then 'BACnet_LocalPort
            state.ParameterTypeStrings.Add("BACnet_LocalPort")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBACnet_LocalPortIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.BACnet_UseBBMDIndex > -1 Then 'BACnet_UseBBMD
            state.ParameterTypeStrings.Add("BACnet_UseBBMD")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBACnet_UseBBMDIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.BACnet_BBMDAddressIndex > -1 Then 'BACnet_BBMDAddress
            state.ParameterTypeStrings.Add("BACnet_BBMDAddress")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBACnet_BBMDAddressIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.BACnet_BBMDTimeToLiveIndex > -1 Then 'BACnet_BBMDTimeToLive
            state.ParameterTypeStrings.Add("BACnet_BBMDTimeToLive")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBACnet_BBMDTimeToLiveIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.BACnet_DiscoveryCacheLifetimeIndex > -1 Then 'BACnet_DiscoveryCacheLifetime
            state.ParameterTypeStrings.Add("BACnet_DiscoveryCacheLifetime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBACnet_DiscoveryCacheLifetimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.BACnet_EnableCOVIndex > -1 Then 'BACnet_EnableCOV
            state.ParameterTypeStrings.Add("BACnet_EnableCOV")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBACnet_EnableCOVIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.BACnet_COVLifetimeIndex > -1 Then 'BACnet_COVLifetime
            state.ParameterTypeStrings.Add("BACnet_COVLifetime")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBACnet_COVLifetimeIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If
        If state.BACnet_MaxObjectsPerReadIndex > -1 Then 'BACnet_MaxObjectsPerRead
            state.ParameterTypeStrings.Add("BACnet_MaxObjectsPerRead")
            ReDim state.ValuesArray(state.NumberOfParameterTypesToSend)
            state.SendBACnet_MaxObjectsPerReadIndex = state.NumberOfParameterTypesToSend
            state.NumberOfParameterTypesToSend += 1
        End If

        ' Nothing signals success, and the caller tells it apart from the error array returned at
        ' the top. At this point every present column has one slot. ParameterTypeStrings holds one
        ' label per slot, added in the same order. ValuesArray is freshly allocated and empty, and
        ' its length equals the counter when the counter started at 0.
        Return Nothing
    End Function


End Class
