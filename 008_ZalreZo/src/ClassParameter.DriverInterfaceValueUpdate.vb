' Turns a driver interface's reply into this parameter's value and quality, and raises
' communication alarms when the source quality changes. DriverInterfaceValueUpdate first screens
' the call: the source must be a driver interface, timestamp-only updates stop early, and a
' disabled connection may only report bad quality. The branch for the parameter's source type then
' unpacks RawValueReturned by fixed positions, checks that the returned driver name and address
' fields match this tag, and exits on any mismatch. Modbus and CANBus replies are decoded from raw
' registers or bytes, while most other sources hand over a ready value. Every accepted reply meets
' at SetValue, which applies the bad-quality policy, bitmask and gain/offset, writes through
' UpdateValue and tracks failure transitions in m_DriverInterfaceFailure.
Imports System.Text

Partial Class ClassParameter

   ''' <summary>
   ''' Provides the rawvalue and the quality from a Device driver then updates the value and quality of the parameter
   ''' </summary>
   ''' <param name="RawValueReturned">The Raw value that is returned by the Driver Interface</param>
   ''' <param name="TimeStamp">
   ''' The TimeStamp when the value was polled by the driver interface or the time when the value was updated in the device driver if the
   ''' device is capable of being event driven.  This time is always in UTC.
   ''' </param>
   ''' <param name="Quality"></param>
   ''' <param name="UpdateTimestampOnly">When true only the Timestamp and Quality are updated, the Raw value is ignored</param>
   ''' <param name="EvenWithCommOff">When this value is true, the value update will happen even if Driver Interface is has Trasnmit Off and Receive Off</param>
   Private Sub DriverInterfaceValueUpdate(
                                             ByVal RawValueReturned As Object(),
                                             ByVal TimeStamp As DateTime,
                                             ByVal Quality As Boolean,
                                             ByVal UpdateTimestampOnly As Boolean,
                                             ByVal EvenWithCommOff As Boolean
                                             )
      ' Any exception that escapes the inner handlers lands in the final Catch, where it is only
      ' logged when m_LogErrors is set. Examples are a payload with fewer elements than a branch
      ' reads, or an element of the wrong type for CStr, CInt or CType. The update is abandoned at
      ' the point of the throw, so later steps such as the client quality refresh and the alarm
      ' bookkeeping are not run for that call.
      Try

         ' Only a timestamp of kind Local is converted, and only when TimeStampIsUTC is set. Utc
         ' and Unspecified kinds pass through unchanged, so a driver that hands over an
         ' Unspecified local time is stored as given. The conversion runs before the source check,
         ' so the adjusted timestamp is the one used by every later step, including the
         ' timestamp-only path.
         If TimeStampIsUTC = True Then
            'Check to see if the Time Stamp is a local time
            If TimeStamp.Kind = DateTimeKind.Local Then
               TimeStamp = TimeStamp.ToUniversalTime
            End If
         End If


         ' ValueToSet stays Nothing unless a source branch assigns it. It also stays Nothing for a
         ' branch that matches but only fills a value on good quality. The value then reaches
         ' SetValue as Nothing, where the bad-quality policy can replace it or the tail writes
         ' Nothing with bad quality. The source check after this declaration means parameters fed
         ' from anything other than a driver interface ignore the call entirely.
         Dim ValueToSet As Object = Nothing

         'First thing check to see if the Parameter Source is the one making the request
         If ParameterSourceIsDriverInterface() = False Then Exit Sub

         'First check if this value is being updated only because a timestamp polled by a driver interface
         If UpdateTimestampOnly = True Then
            ' A timestamp-only update records the polled time and read quality and stops. It skips
            ' value matching, the bad-quality policy, scaling, the client quality refresh and
            ' alarm tracking. It is handled before the communication-enabled check, so polled time
            ' and read quality still advance while communication to the device is switched off.
            UpdatePolledTime(TimeStamp)
            UpdateReadQuality(Quality)
            Exit Sub
         End If

         'First make sure the Communications to the Device are ok
         If DriverInterfaceEnableComm = True And EnableDriverInterfaceComm = False And EvenWithCommOff = False Then
            ' When DriverInterfaceEnableComm is set, EnableDriverInterfaceComm is cleared and the
            ' caller did not pass EvenWithCommOff, a good-quality update is dropped here while a
            ' bad-quality one carries on. A disabled connection can therefore only push the tag
            ' towards bad quality. The And operators evaluate all three operands, which matters
            ' only if one of these members has side effects.
            If Quality = True Then
               'Asking for a good Quality to be entered for a disabled OPC Server
               'Only bad Quality can be entered here, Good will come from Receive Enable
               Exit Sub
            End If
         End If

         ' A Nothing payload with bad quality skips every name and address check and jumps
         ' straight to SetValue with ValueToSet still Nothing. Any parameter whose source is a
         ' driver interface therefore accepts it, whatever its configured address. It then goes
         ' through the bad-quality policy and the failure alarm logic like any other bad reading.
         If RawValueReturned Is Nothing And Quality = False Then
            'Communicaiton is failed for a few attempts
            GoTo SetValue
         End If

         ' A Nothing payload with good quality restores quality without a new reading. m_Quality
         ' is forced to True and the current m_Value is resubmitted with the new timestamp. The
         ' method then exits before the bitmask, gain/offset, client quality refresh and alarm
         ' steps, so m_DriverInterfaceFailure keeps whatever value it had and no
         ' communication-good alarm is queued from this path.
         If RawValueReturned Is Nothing And Quality = True Then
            'Communicaiton has been restored
            m_Quality = True
            'This logic will update the value with the same value, but will update the quality if it is at a bad quality
            UpdateValue(m_Value, TimeStamp, False, m_Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            Exit Sub
         End If

         'Now, check to make sure that Value Returned matches this tag
         If ParameterSource() = ParameterSourceType.UDI Then
            'Found a match, update the value of the parameter
            ValueToSet = RawValueReturned(0)
         End If

         ' The UDI branch above and this one do no driver name or address matching at all. Element
         ' 0 is taken as the value and goes straight on to SetValue with the quality as given, so
         ' every reply passed to such a parameter is accepted.
         If ParameterSource() = ParameterSourceType.oBIX Then
            'Found a match, update the value of the parameter
            ValueToSet = RawValueReturned(0)
         End If

         ' Modbus payload positions as read here: 0 driver name, 1 device address, 2 memory type,
         ' 3 register address, 4 data type, 5 zero-based flag, 6 raw data, 7 whether element 6 is
         ' a UInt32 array rather than a UInt16 array, 8 word swap, 9 byte swap. Elements 0 to 5
         ' and 7 to 9 are converted before any matching, so a short or mistyped payload throws to
         ' the outer Catch even for a tag it was not meant for.
         If ParameterSource() = ParameterSourceType.Modbus Then

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim DeviceAddressReturned As Integer = CInt(RawValueReturned(1))
            Dim ModbusMemoryTypeReturned As ClassParameterModbusTag.ModbusMemoryTypes = CType(RawValueReturned(2), ClassParameterModbusTag.ModbusMemoryTypes)
            Dim ModbusAddressReturned As Integer = CInt(RawValueReturned(3))
            Dim ModbusDataTypeReturned As ClassParameterModbusTag.ModbusDataTypes = CType(RawValueReturned(4), ClassParameterModbusTag.ModbusDataTypes)
            Dim ModbusZeroBasedAddressingReturned As Boolean = CBool(RawValueReturned(5))
            Dim ModbusUseUInt32ValueReturned As Boolean = CBool(RawValueReturned(7))
            Dim ModbusWordSwapReturned As Boolean = CBool(RawValueReturned(8))
            Dim ModbusByteSwapReturned As Boolean = CBool(RawValueReturned(9))
            ' DoLog and lSB are set together, and every later append is guarded by DoLog, so lSB
            ' is only used after it has been created.
            Dim DoLog As Boolean = False
            Dim lSB As StringBuilder
            ' Transaction text is built when Modbus transaction logging is on and its driver
            ' filter is either empty or equal to the returned driver name. The text accumulates
            ' through all the decoding steps. It is written once with LogCustom, only on the
            ' good-quality path and only if decoding finishes without an exception, so a rejected
            ' or failed reply leaves no log entry.
            If OASLogs.m_LogTransactionsModbus = True Then
               If OASLogs.m_LogTransactionsModbus_DriverInterface = "" OrElse OASLogs.m_LogTransactionsModbus_DriverInterface = DriverInterfaceNameReturned Then
                  DoLog = True
                  lSB = New StringBuilder
                  lSB.AppendLine("Value Update for Tag: " & Me.FullTagPath)
                  lSB.AppendLine(" Memory Type: " & ModbusMemoryTypeReturned.ToString)
                  lSB.AppendLine(" Address: " & ModbusAddressReturned.ToString)
                  lSB.AppendLine(" Zero Based Addressing: " & ModbusZeroBasedAddressingReturned.ToString)
                  lSB.AppendLine(" Data Type: " & ModbusDataTypeReturned.ToString)
                  lSB.AppendLine(" Little-Endian: " & ModbusWordSwapReturned.ToString)
                  lSB.AppendLine(" Word Swap: " & ModbusWordSwapReturned.ToString)
                  lSB.AppendLine(" Byte Swap: " & ModbusByteSwapReturned.ToString)
               End If
            End If

            ' Zero-based addresses are moved to one-based before matching, so a returned 0 with
            ' the flag set matches a configured address of 1. A returned 0 without the flag
            ' matches nothing. This runs after the log text is built, so the log shows the address
            ' as returned, while the match and the bit-write helper receive the adjusted address.
            If ModbusZeroBasedAddressingReturned = True Then
               ModbusAddressReturned += 1
            End If

            'Check to see if the name is a match else return
            If DriverInterfaceNameReturned <> DriverInterface() Then
               ' A reply from another driver interface is dropped here. Any log text already
               ' gathered for it is discarded, because LogCustom only runs after decoding.
               Exit Sub
            End If

            'Now, check to make sure that Driver Interface Address Returned matches this tag for all values from the whole device
            'This is to address the situation that a driver interface is shared between two OPC Servers

            If m_ParameterModbusTag Is Nothing Then
               ' Without a Modbus tag configuration, the tag accepts only the reply matching the
               ' default address: device 1, holding register 1, signed 16-bit, with no word or
               ' byte swap. Any other combination exits before decoding.
               If DeviceAddressReturned <> 1 Then Exit Sub
               If ModbusMemoryTypeReturned <> ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister Then Exit Sub
               If ModbusAddressReturned <> 1 Then Exit Sub
               If ModbusDataTypeReturned <> ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit Then Exit Sub
               If ModbusWordSwapReturned = True Then Exit Sub
               If ModbusByteSwapReturned = True Then Exit Sub
            Else
               ' With a configuration, each listed field must equal the configured one. The
               ' zero-based flag is not compared, only the adjusted address. The element-7 UInt32
               ' flag is not compared either, so either array form is decoded for a matching tag.
               If DeviceAddressReturned <> m_ParameterModbusTag.m_DeviceAddress Then Exit Sub
               If ModbusMemoryTypeReturned <> m_ParameterModbusTag.m_ModbusMemoryType Then Exit Sub
               If ModbusAddressReturned <> m_ParameterModbusTag.m_ModbusAddress Then Exit Sub
               If ModbusDataTypeReturned <> m_ParameterModbusTag.m_ModbusDataType Then Exit Sub
               If ModbusWordSwapReturned <> m_ParameterModbusTag.m_WordSwap Then Exit Sub
               If ModbusByteSwapReturned <> m_ParameterModbusTag.m_ByteSwap Then Exit Sub
            End If

            ' Decoding only runs on good quality. Any exception inside turns quality bad and logs
            ' the message when m_LogErrors is set. Typical causes are a wrong array type in
            ' element 6, too few words for the data type, or a conversion failure. ValueToSet
            ' keeps whatever it held when the throw happened, and the bad-quality policy at
            ' SetValue decides what is finally stored.
            If Quality Then
               Try

                  ' Register memory types are decoded according to their data type. Coil and input
                  ' status take element 6 directly as a Boolean. A memory type not listed in this
                  ' Select leaves ValueToSet as Nothing while quality stays good.
                  Select Case ModbusMemoryTypeReturned
                     Case ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusMemoryTypes.InputRegister
                        Dim RawValueUInt16 As UInt16()
                        ' Both arrays start empty so that only the one chosen by element 7 holds
                        ' data. Reading the other one throws IndexOutOfRangeException, which the
                        ' surrounding Try turns into bad quality.
                        RawValueUInt16 = Array.Empty(Of UInt16)
                        Dim RawValueUInt32 As UInt32() = Array.Empty(Of UInt32)
                        If ModbusUseUInt32ValueReturned Then
                           RawValueUInt32 = CType(RawValueReturned(6), UInt32())
                        Else
                           RawValueUInt16 = CType(RawValueReturned(6), UInt16())
                        End If

                        Select Case ModbusDataTypeReturned
                           ' All three 16-bit types share one raw word. Unsigned 16-bit keeps
                           ' RawUInt16 as it is. Signed 16-bit and the bit-as-Boolean type
                           ' reinterpret it after the optional byte swap.
                           Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger16Bit, ClassParameterModbusTag.ModbusDataTypes.Integer16BitAsBoolean
                              Dim RawUInt16 As UInt16
                              Dim ByteSwapInt16() As Byte
                              ' The 16-bit byte swap is decided by the ModbusByteSwap member, and
                              ' word swap has no meaning for a single register.
                              If ModbusByteSwap = True Then
                                 Dim Bytes() As Byte
                                 If ModbusUseUInt32ValueReturned Then
                                    'If this is being used, then use only the lower 16 bits
                                    If DoLog = True Then
                                       Try
                                          lSB.AppendLine(" Raw UInt32: " & RawValueUInt32(0).ToString)
                                       Catch
                                       End Try
                                    End If
                                    ' On a little-endian host, Bytes(0) and Bytes(1) are the two
                                    ' low bytes of the UInt32, so the swap below drops the upper
                                    ' 16 bits.
                                    Bytes = BitConverter.GetBytes(RawValueUInt32(0))
                                 Else
                                    If DoLog = True Then
                                       Try
                                          lSB.AppendLine(" Raw UInt16: " & RawValueUInt16(0).ToString)
                                       Catch
                                       End Try
                                    End If
                                    Bytes = BitConverter.GetBytes(RawValueUInt16(0))
                                 End If
                                 ' ReDim with bound 2 gives three elements, and ToUInt16 reads
                                 ' only the first two. Example on a little-endian host: raw 0x1234
                                 ' gives Bytes 0x34 then 0x12. After the swap the array holds 0x12
                                 ' then 0x34, which reads back as 0x3412.
                                 ReDim ByteSwapInt16(2)
                                 ByteSwapInt16(0) = Bytes(1)
                                 ByteSwapInt16(1) = Bytes(0)
                                 RawUInt16 = BitConverter.ToUInt16(ByteSwapInt16, 0)
                                 If DoLog = True Then
                                    Try
                                       lSB.AppendLine(" Byte 0: " & Bytes(0).ToString)
                                       lSB.AppendLine(" Byte 1: " & Bytes(1).ToString)
                                       lSB.AppendLine(" Byte Swap: ")
                                       lSB.AppendLine(" Byte 0: " & ByteSwapInt16(0).ToString)
                                       lSB.AppendLine(" Byte 1: " & ByteSwapInt16(1).ToString)
                                       lSB.AppendLine(" UInt16 Value: " & RawUInt16.ToString)
                                    Catch
                                    End Try
                                 End If
                              Else
                                 ' Masking with &HFFFF keeps only the low word, for example
                                 ' 0x0001ABCD becomes 0xABCD, so the conversion to UInt16 cannot
                                 ' overflow.
                                 If ModbusUseUInt32ValueReturned Then
                                    'If this is being used, then use only the lower 16 bits
                                    RawUInt16 = CType(RawValueUInt32(0) And &HFFFFUI, UInt16)
                                    If DoLog = True Then
                                       Try
                                          lSB.AppendLine(" Raw UInt32: " & RawValueUInt32(0).ToString)
                                          lSB.AppendLine(" UInt16 Value: " & RawUInt16.ToString)
                                       Catch
                                       End Try
                                    End If
                                 Else
                                    RawUInt16 = RawValueUInt16(0)
                                    If DoLog = True Then
                                       Try
                                          lSB.AppendLine(" Raw UInt16: " & RawValueUInt16(0).ToString)
                                          lSB.AppendLine(" UInt16 Value: " & RawUInt16.ToString)
                                       Catch
                                       End Try
                                    End If
                                 End If
                              End If
                              'Now that the squence is byte swaped based on the Endian value select, now convert the value based on data type
                              ValueToSet = RawUInt16
                              ' The bit is tested by shifting 1 left by ModbusBitPosition and
                              ' ANDing it with the word; the shift binds tighter than And.
                              ' Example: position 3 with raw 0x000A (binary 1010) gives 8, which
                              ' is True. Comparing through CStr against "0" makes any non-zero
                              ' result True. For UInt16 the shift count is taken modulo 16.
                              If ModbusDataTypeReturned = ClassParameterModbusTag.ModbusDataTypes.Integer16BitAsBoolean Then
                                 Dim tmpUInt16 As UInt16 = RawUInt16
                                 ValueToSet = tmpUInt16 And CType(1, UInt16) << ModbusBitPosition
                                 If CStr(ValueToSet) <> CStr(0) Then
                                    ValueToSet = True
                                 Else
                                    ValueToSet = False
                                 End If
                                 'Now verify that the instance of the ClassValueForBitWrite is still valid (ie. has not been removed from the global list)
                                 If localValueForBitWrite Is Nothing Then
                                    localValueForBitWrite = New ClassValueForBitWrite
                                 End If
                                 ' The bit-write helper is given the full unmasked word together
                                 ' with the integer size, the driver interface and the adjusted
                                 ' address. The Boolean stored in the tag is only the single
                                 ' tested bit.
                                 localValueForBitWrite.UpdateValue(ClassValueForBitWrite.IntegerTypes.A16Bit, tmpUInt16, DriverInterface, ModbusAddressReturned)
                              End If

                              If ModbusDataTypeReturned = ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit Then
                                 ' Signed 16-bit reinterprets the same two bytes through GetBytes
                                 ' and ToInt16, so 0xFFFE becomes -2 and 0x7FFF stays 32767.
                                 ValueToSet = BitConverter.ToInt16(BitConverter.GetBytes(RawUInt16), 0)
                                 If DoLog = True Then
                                    Try
                                       lSB.AppendLine(" Int16 Value: " & ValueToSet.ToString)
                                    Catch
                                    End Try
                                 End If
                              End If

                           Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger32Bit, ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger32Bit, ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean, ClassParameterModbusTag.ModbusDataTypes.Float32Bit
                              'Based on the documentation in http://www.simplymodbus.ca/FAQ.htm
                              'The order of the 4 bytes in the Modbus PDU will be in the following order
                              'High Word High Byte, High Word Low Byte, Low Word High Byte, Low Word Low Byte
                              '32 bit = 2 16 bit words (4 bytes)
                              Dim RawByte(3) As Byte
                              ' RawByte is filled least significant byte first, in host order, so
                              ' that ToInt32 reads it directly when no swap is set. ByteSwap32
                              ' holds the rearranged copy used when any swap flag is set.
                              Dim ByteSwap32() As Byte
                              Dim RawInt32 As Int32
                              ' In UInt32 mode the single value's bytes are used as they are. In
                              ' UInt16 mode word 1 supplies bytes 0 and 1 and word 0 supplies
                              ' bytes 2 and 3, so word 0 becomes the high half. Example: words
                              ' 0x1234, 0x5678 read as 0x12345678. Fewer than two words throws and
                              ' makes quality bad.
                              If ModbusUseUInt32ValueReturned = True Then
                                 If DoLog = True Then
                                    Try
                                       lSB.AppendLine(" Raw UInt32: " & RawValueUInt32(0).ToString)
                                    Catch
                                    End Try
                                 End If
                                 RawByte = BitConverter.GetBytes(RawValueUInt32(0))
                              Else
                                 Dim ByteOldAddress As Byte()
                                 Dim ByteAddress As Byte()
                                 ByteOldAddress = BitConverter.GetBytes(RawValueUInt16(1))
                                 ByteAddress = BitConverter.GetBytes(RawValueUInt16(0))
                                 RawByte(0) = ByteOldAddress(0)
                                 RawByte(1) = ByteOldAddress(1)
                                 RawByte(2) = ByteAddress(0)
                                 RawByte(3) = ByteAddress(1)
                                 If DoLog = True Then
                                    Try
                                       lSB.AppendLine(" Raw UInt16 (0): " & RawValueUInt16(0).ToString)
                                       lSB.AppendLine(" Raw UInt16 (1): " & RawValueUInt16(1).ToString)
                                       lSB.AppendLine(" Byte 0: " & RawByte(0).ToString)
                                       lSB.AppendLine(" Byte 1: " & RawByte(1).ToString)
                                       lSB.AppendLine(" Byte 2: " & RawByte(2).ToString)
                                       lSB.AppendLine(" Byte 3: " & RawByte(3).ToString)
                                    Catch
                                    End Try
                                 End If
                              End If
                              ' The 32-bit swap table is given in terms of RawByte, least
                              ' significant first. Word plus byte swap reverses all four bytes.
                              ' Word swap alone exchanges the two 16-bit halves. Byte swap alone
                              ' swaps the bytes inside each half. Starting from 0x12345678 these
                              ' give 0x78563412, 0x56781234 and 0x34127856. ModbusLittleEndian
                              ' plays no part for 32-bit values.
                              ReDim ByteSwap32(3)
                              If ModbusWordSwap = True Then
                                 If ModbusByteSwap = True Then
                                    ByteSwap32(0) = RawByte(3)
                                    ByteSwap32(1) = RawByte(2)
                                    ByteSwap32(2) = RawByte(1)
                                    ByteSwap32(3) = RawByte(0)
                                    If DoLog = True Then
                                       Try
                                          lSB.AppendLine(" Word Swap: ")
                                          lSB.AppendLine(" Byte Swap: ")
                                       Catch
                                       End Try
                                    End If
                                 Else
                                    ByteSwap32(0) = RawByte(2)
                                    ByteSwap32(1) = RawByte(3)
                                    ByteSwap32(2) = RawByte(0)
                                    ByteSwap32(3) = RawByte(1)
                                    If DoLog = True Then
                                       Try
                                          lSB.AppendLine(" Word Swap: ")
                                       Catch
                                       End Try
                                    End If
                                 End If
                              Else
                                 If ModbusByteSwap = True Then
                                    ByteSwap32(0) = RawByte(1)
                                    ByteSwap32(1) = RawByte(0)
                                    ByteSwap32(2) = RawByte(3)
                                    ByteSwap32(3) = RawByte(2)
                                    If DoLog = True Then
                                       Try
                                          lSB.AppendLine(" Byte Swap: ")
                                       Catch
                                       End Try
                                    End If
                                 End If
                              End If
                              ' The rearranged bytes are only logged when a swap actually filled
                              ' ByteSwap32. Otherwise the array is still all zeros and is not
                              ' used.
                              If ModbusWordSwap = True OrElse ModbusByteSwap = True Then
                                 If DoLog = True Then
                                    Try
                                       lSB.AppendLine(" Byte 0: " & ByteSwap32(0).ToString)
                                       lSB.AppendLine(" Byte 1: " & ByteSwap32(1).ToString)
                                       lSB.AppendLine(" Byte 2: " & ByteSwap32(2).ToString)
                                       lSB.AppendLine(" Byte 3: " & ByteSwap32(3).ToString)
                                    Catch
                                    End Try
                                 End If
                              End If
                              ' This condition mirrors the one that filled ByteSwap32: with
                              ' neither swap flag set, the unswapped RawByte is read.
                              If ModbusWordSwap Or ModbusByteSwap Then
                                 RawInt32 = BitConverter.ToInt32(ByteSwap32, 0)
                              Else
                                 RawInt32 = BitConverter.ToInt32(RawByte, 0)
                              End If

                              If DoLog = True Then
                                 Try
                                    lSB.AppendLine(" Raw Int32: " & RawInt32.ToString)
                                 Catch
                                 End Try
                              End If

                              'Now that the squence is byte swaped based on the Endian value select, now convert the value based on data type
                              ValueToSet = RawInt32

                              ' This uses the same bit test as the 16-bit case, applied to the
                              ' UInt32 view of the four bytes, and the shift count is taken modulo
                              ' 32. The helper receives the full 32-bit value.
                              If ModbusDataTypeReturned = ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean Then
                                 Dim tmpInt32 As UInt32 = BitConverter.ToUInt32(BitConverter.GetBytes(RawInt32), 0)
                                 ValueToSet = tmpInt32 And CType(1, UInt32) << (ModbusBitPosition)
                                 If CStr(ValueToSet) <> CStr(0) Then
                                    ValueToSet = True
                                 Else
                                    ValueToSet = False
                                 End If
                                 'Now verify that the instance of the ClassValueForBitWrite is still valid (ie. has not been removed from the global list)
                                 If localValueForBitWrite Is Nothing Then
                                    localValueForBitWrite = New ClassValueForBitWrite
                                 End If
                                 localValueForBitWrite.UpdateValue(ClassValueForBitWrite.IntegerTypes.A32Bit, tmpInt32, DriverInterface, ModbusAddressReturned)
                              End If

                              If ModbusDataTypeReturned = ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger32Bit Then
                                 ' Unsigned 32-bit and float reinterpret the same four bytes. For
                                 ' example, bits 0x3F800000 read as a Single give 1.0, and -1 as
                                 ' Int32 becomes 4294967295 as UInt32. Signed 32-bit keeps
                                 ' RawInt32.
                                 ValueToSet = BitConverter.ToUInt32(BitConverter.GetBytes(RawInt32), 0)
                              End If

                              If ModbusDataTypeReturned = ClassParameterModbusTag.ModbusDataTypes.Float32Bit Then
                                 ValueToSet = BitConverter.ToSingle(BitConverter.GetBytes(RawInt32), 0)
                              End If
                           Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger64Bit, ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger64Bit, ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean, ClassParameterModbusTag.ModbusDataTypes.Float64Bit
                              'Based on the documentation in http://www.simplymodbus.ca/FAQ.htm
                              'The order of the 4 bytes in the Modbus PDU will be in the following order
                              'High Word High Byte, High Word Low Byte, Low Word High Byte, Low Word Low Byte
                              '64 bit = 4 16 bit words (8 bytes)
                              Dim RawByte(7) As Byte
                              Dim ByteSwap64() As Byte
                              ' RawByte is again built least significant first so that ToInt64 can
                              ' read it without rearrangement when no flag is set.
                              Dim RawInt64 As Int64

                              ' In UInt32 mode element 1 supplies the low four bytes and element 0
                              ' the high four. In UInt16 mode word 3 is lowest and word 0 highest.
                              ' Example: words 1, 2, 3, 4 give 0x0001000200030004 on a
                              ' little-endian host. A shorter array throws and makes quality bad.
                              If ModbusUseUInt32ValueReturned = True Then
                                 Dim ByteOldOldAddress As Byte()
                                 Dim ByteOldAddress As Byte()
                                 ByteOldOldAddress = BitConverter.GetBytes(RawValueUInt32(1))
                                 ByteOldAddress = BitConverter.GetBytes(RawValueUInt32(0))
                                 RawByte(0) = ByteOldOldAddress(0)
                                 RawByte(1) = ByteOldOldAddress(1)
                                 RawByte(2) = ByteOldOldAddress(2)
                                 RawByte(3) = ByteOldOldAddress(3)
                                 RawByte(4) = ByteOldAddress(0)
                                 RawByte(5) = ByteOldAddress(1)
                                 RawByte(6) = ByteOldAddress(2)
                                 RawByte(7) = ByteOldAddress(3)
                                 If DoLog = True Then
                                    Try
                                       lSB.AppendLine(" Raw UInt32 (0): " & RawValueUInt32(0).ToString)
                                       lSB.AppendLine(" Raw UInt32 (1): " & RawValueUInt32(1).ToString)
                                       lSB.AppendLine(" Byte 0: " & RawByte(0).ToString)
                                       lSB.AppendLine(" Byte 1: " & RawByte(1).ToString)
                                       lSB.AppendLine(" Byte 2: " & RawByte(2).ToString)
                                       lSB.AppendLine(" Byte 3: " & RawByte(3).ToString)
                                       lSB.AppendLine(" Byte 4: " & RawByte(4).ToString)
                                       lSB.AppendLine(" Byte 5: " & RawByte(5).ToString)
                                       lSB.AppendLine(" Byte 6: " & RawByte(6).ToString)
                                       lSB.AppendLine(" Byte 7: " & RawByte(7).ToString)
                                    Catch
                                    End Try
                                 End If
                              Else
                                 Dim ByteOldOldOldAddress As Byte()
                                 Dim ByteOldOldAddress As Byte()
                                 Dim ByteOldAddress As Byte()
                                 Dim ByteAddress As Byte()
                                 ByteOldOldOldAddress = BitConverter.GetBytes(RawValueUInt16(3))
                                 ByteOldOldAddress = BitConverter.GetBytes(RawValueUInt16(2))
                                 ByteOldAddress = BitConverter.GetBytes(RawValueUInt16(1))
                                 ByteAddress = BitConverter.GetBytes(RawValueUInt16(0))
                                 RawByte(0) = ByteOldOldOldAddress(0)
                                 RawByte(1) = ByteOldOldOldAddress(1)
                                 RawByte(2) = ByteOldOldAddress(0)
                                 RawByte(3) = ByteOldOldAddress(1)
                                 RawByte(4) = ByteOldAddress(0)
                                 RawByte(5) = ByteOldAddress(1)
                                 RawByte(6) = ByteAddress(0)
                                 RawByte(7) = ByteAddress(1)
                                 If DoLog = True Then
                                    Try
                                       lSB.AppendLine(" Raw UInt16 (0): " & RawValueUInt16(0).ToString)
                                       lSB.AppendLine(" Raw UInt16 (1): " & RawValueUInt16(1).ToString)
                                       lSB.AppendLine(" Raw UInt16 (2): " & RawValueUInt16(2).ToString)
                                       lSB.AppendLine(" Raw UInt16 (3): " & RawValueUInt16(3).ToString)
                                       lSB.AppendLine(" Byte 0: " & RawByte(0).ToString)
                                       lSB.AppendLine(" Byte 1: " & RawByte(1).ToString)
                                       lSB.AppendLine(" Byte 2: " & RawByte(2).ToString)
                                       lSB.AppendLine(" Byte 3: " & RawByte(3).ToString)
                                       lSB.AppendLine(" Byte 4: " & RawByte(4).ToString)
                                       lSB.AppendLine(" Byte 5: " & RawByte(5).ToString)
                                       lSB.AppendLine(" Byte 6: " & RawByte(6).ToString)
                                       lSB.AppendLine(" Byte 7: " & RawByte(7).ToString)
                                    Catch
                                    End Try
                                 End If
                              End If
                              ReDim ByteSwap64(7)
                              ' With ModbusLittleEndian set and no swap flag, the word order is
                              ' reversed, giving byte order 6,7,4,5,2,3,0,1, so words 1, 2, 3, 4
                              ' read as 0x0004000300020001. Byte swap alone reverses all eight
                              ' bytes. Word swap alone exchanges the two 32-bit halves. Both
                              ' together exchange the halves and also swap the bytes inside each
                              ' word.
                              If ModbusLittleEndian = True Then
                                 If ModbusWordSwap = True Then
                                    If ModbusByteSwap = True Then
                                       ByteSwap64(0) = RawByte(5)
                                       ByteSwap64(1) = RawByte(4)
                                       ByteSwap64(2) = RawByte(7)
                                       ByteSwap64(3) = RawByte(6)
                                       ByteSwap64(4) = RawByte(1)
                                       ByteSwap64(5) = RawByte(0)
                                       ByteSwap64(6) = RawByte(3)
                                       ByteSwap64(7) = RawByte(2)
                                       If DoLog = True Then
                                          Try
                                             lSB.AppendLine(" Little-Endian: ")
                                             lSB.AppendLine(" Word Swap: ")
                                             lSB.AppendLine(" Byte Swap: ")
                                          Catch
                                          End Try
                                       End If
                                    Else
                                       ByteSwap64(0) = RawByte(4)
                                       ByteSwap64(1) = RawByte(5)
                                       ByteSwap64(2) = RawByte(6)
                                       ByteSwap64(3) = RawByte(7)
                                       ByteSwap64(4) = RawByte(0)
                                       ByteSwap64(5) = RawByte(1)
                                       ByteSwap64(6) = RawByte(2)
                                       ByteSwap64(7) = RawByte(3)
                                       If DoLog = True Then
                                          Try
                                             lSB.AppendLine(" Little-Endian: ")
                                             lSB.AppendLine(" Word Swap: ")
                                          Catch
                                          End Try
                                       End If
                                    End If
                                 Else
                                    If ModbusByteSwap = True Then
                                       ByteSwap64(0) = RawByte(7)
                                       ByteSwap64(1) = RawByte(6)
                                       ByteSwap64(2) = RawByte(5)
                                       ByteSwap64(3) = RawByte(4)
                                       ByteSwap64(4) = RawByte(3)
                                       ByteSwap64(5) = RawByte(2)
                                       ByteSwap64(6) = RawByte(1)
                                       ByteSwap64(7) = RawByte(0)
                                       If DoLog = True Then
                                          Try
                                             lSB.AppendLine(" Little-Endian: ")
                                             lSB.AppendLine(" Byte Swap: ")
                                          Catch
                                          End Try
                                       End If
                                    Else
                                       ByteSwap64(0) = RawByte(6)
                                       ByteSwap64(1) = RawByte(7)
                                       ByteSwap64(2) = RawByte(4)
                                       ByteSwap64(3) = RawByte(5)
                                       ByteSwap64(4) = RawByte(2)
                                       ByteSwap64(5) = RawByte(3)
                                       ByteSwap64(6) = RawByte(0)
                                       ByteSwap64(7) = RawByte(1)
                                       If DoLog = True Then
                                          Try
                                             lSB.AppendLine(" Little-Endian: ")
                                          Catch
                                          End Try
                                       End If
                                    End If
                                 End If
                              Else
                                 ' Without ModbusLittleEndian: word plus byte swap reverses the
                                 ' bytes inside each 32-bit half, word swap alone exchanges the
                                 ' 16-bit words inside each half, and byte swap alone swaps the
                                 ' bytes inside every word. With no flag at all, ByteSwap64 stays
                                 ' unused and RawByte is read directly.
                                 If ModbusWordSwap = True Then
                                    If ModbusByteSwap = True Then
                                       ByteSwap64(0) = RawByte(3)
                                       ByteSwap64(1) = RawByte(2)
                                       ByteSwap64(2) = RawByte(1)
                                       ByteSwap64(3) = RawByte(0)
                                       ByteSwap64(4) = RawByte(7)
                                       ByteSwap64(5) = RawByte(6)
                                       ByteSwap64(6) = RawByte(5)
                                       ByteSwap64(7) = RawByte(4)
                                       If DoLog = True Then
                                          Try
                                             lSB.AppendLine(" Word Swap: ")
                                             lSB.AppendLine(" Byte Swap: ")
                                          Catch
                                          End Try
                                       End If
                                    Else
                                       ByteSwap64(0) = RawByte(2)
                                       ByteSwap64(1) = RawByte(3)
                                       ByteSwap64(2) = RawByte(0)
                                       ByteSwap64(3) = RawByte(1)
                                       ByteSwap64(4) = RawByte(6)
                                       ByteSwap64(5) = RawByte(7)
                                       ByteSwap64(6) = RawByte(4)
                                       ByteSwap64(7) = RawByte(5)
                                       If DoLog = True Then
                                          Try
                                             lSB.AppendLine(" Word Swap: ")
                                          Catch
                                          End Try
                                       End If
                                    End If
                                 Else
                                    If ModbusByteSwap = True Then
                                       ByteSwap64(0) = RawByte(1)
                                       ByteSwap64(1) = RawByte(0)
                                       ByteSwap64(2) = RawByte(3)
                                       ByteSwap64(3) = RawByte(2)
                                       ByteSwap64(4) = RawByte(5)
                                       ByteSwap64(5) = RawByte(4)
                                       ByteSwap64(6) = RawByte(7)
                                       ByteSwap64(7) = RawByte(6)
                                       If DoLog = True Then
                                          Try
                                             lSB.AppendLine(" Byte Swap: ")
                                          Catch
                                          End Try
                                       End If
                                    End If
                                 End If
                              End If
                              If ModbusLittleEndian = True OrElse ModbusWordSwap = True OrElse ModbusByteSwap = True Then
                                 If DoLog = True Then
                                    Try
                                       lSB.AppendLine(" Byte 0: " & ByteSwap64(0).ToString)
                                       lSB.AppendLine(" Byte 1: " & ByteSwap64(1).ToString)
                                       lSB.AppendLine(" Byte 2: " & ByteSwap64(2).ToString)
                                       lSB.AppendLine(" Byte 3: " & ByteSwap64(3).ToString)
                                       lSB.AppendLine(" Byte 4: " & ByteSwap64(4).ToString)
                                       lSB.AppendLine(" Byte 5: " & ByteSwap64(5).ToString)
                                       lSB.AppendLine(" Byte 6: " & ByteSwap64(6).ToString)
                                       lSB.AppendLine(" Byte 7: " & ByteSwap64(7).ToString)
                                    Catch
                                    End Try
                                 End If
                              End If


                              ' This condition repeats the one that decided whether ByteSwap64 was
                              ' filled, so an all-zero ByteSwap64 is never converted.
                              If ModbusLittleEndian Or ModbusWordSwap Or ModbusByteSwap Then
                                 RawInt64 = BitConverter.ToInt64(ByteSwap64, 0)
                              Else
                                 RawInt64 = BitConverter.ToInt64(RawByte, 0)
                              End If

                              If DoLog = True Then
                                 Try
                                    lSB.AppendLine(" Raw Int64: " & RawInt64.ToString)
                                 Catch
                                 End Try
                              End If

                              'Now that the squence is byte swaped based on the Endian value select, now convert the value based on data type
                              ValueToSet = RawInt64

                              If ModbusDataTypeReturned = ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean Then
                                 Dim tmpInt64 As UInt64 = BitConverter.ToUInt64(BitConverter.GetBytes(RawInt64), 0)
                                 ' This is the 64-bit form of the bit test, with the shift count
                                 ' taken modulo 64. The helper is given the full unsigned 64-bit
                                 ' value.
                                 ValueToSet = tmpInt64 And CType(1, UInt64) << (ModbusBitPosition)
                                 If CStr(ValueToSet) <> CStr(0) Then
                                    ValueToSet = True
                                 Else
                                    ValueToSet = False
                                 End If
                                 'Now verify that the instance of the ClassValueForBitWrite is still valid (ie. has not been removed from the global list)
                                 If localValueForBitWrite Is Nothing Then
                                    localValueForBitWrite = New ClassValueForBitWrite
                                 End If
                                 localValueForBitWrite.UpdateValue(ClassValueForBitWrite.IntegerTypes.A64Bit, tmpInt64, DriverInterface, ModbusAddressReturned)
                              End If

                              If ModbusDataTypeReturned = ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger64Bit Then
                                 ' Unsigned 64-bit and double reinterpret the same eight bytes.
                                 ' For example, bits 0x3FF0000000000000 read as a Double give 1.0.
                                 ' Signed 64-bit keeps RawInt64.
                                 ValueToSet = BitConverter.ToUInt64(BitConverter.GetBytes(RawInt64), 0)
                              End If

                              If ModbusDataTypeReturned = ClassParameterModbusTag.ModbusDataTypes.Float64Bit Then
                                 ValueToSet = BitConverter.ToDouble(BitConverter.GetBytes(RawInt64), 0)
                              End If

                           Case ClassParameterModbusTag.ModbusDataTypes.StringType
                              ' The buffer holds exactly two bytes per configured word. Data past
                              ' that size is dropped, and missing data leaves zero bytes. With
                              ' ModbusNumberOfWordsForString at 0 the bound is -1, giving an empty
                              ' array and an empty string.
                              Dim RawString(ModbusNumberOfWordsForString * 2 - 1) As Byte
                              ' In UInt32 mode each element adds four bytes in host order, swapped
                              ' if needed. A chunk is copied only if all four bytes fit, so with 3
                              ' configured words (6 bytes) and two UInt32 elements only the first
                              ' four bytes are filled, and bytes 4 and 5 stay zero.
                              If ModbusUseUInt32ValueReturned = True Then
                                 For I As Integer = 0 To RawValueUInt32.GetLength(0) - 1
                                    'Check to see if the byte swapping is required
                                    'For a string is required, it just helps the string to become correct again
                                    Dim RawByte(3) As Byte
                                    Dim ByteOldAddress As Byte()
                                    ByteOldAddress = BitConverter.GetBytes(RawValueUInt32(I))
                                    RawByte(0) = ByteOldAddress(0)
                                    RawByte(1) = ByteOldAddress(1)
                                    RawByte(2) = ByteOldAddress(2)
                                    RawByte(3) = ByteOldAddress(3)
                                    If DoLog = True Then
                                       Try
                                          lSB.AppendLine(" Raw UInt32: " & RawValueUInt32(I).ToString)
                                          lSB.AppendLine(" Byte 0: " & RawByte(0).ToString)
                                          lSB.AppendLine(" Byte 1: " & RawByte(1).ToString)
                                          lSB.AppendLine(" Byte 2: " & RawByte(2).ToString)
                                          lSB.AppendLine(" Byte 3: " & RawByte(3).ToString)
                                       Catch
                                       End Try
                                    End If
                                    If ModbusWordSwap Or ModbusByteSwap Then
                                       ' ByteSwapString has five elements and only the first four
                                       ' are used. The swap table is the same as for 32-bit
                                       ' numbers: both flags reverse the four bytes, word swap
                                       ' exchanges the halves, and byte swap swaps within each
                                       ' half.
                                       Dim ByteSwapString(4) As Byte
                                       If ModbusWordSwap = True Then
                                          If ModbusByteSwap = True Then
                                             ByteSwapString(0) = RawByte(3)
                                             ByteSwapString(1) = RawByte(2)
                                             ByteSwapString(2) = RawByte(1)
                                             ByteSwapString(3) = RawByte(0)
                                             If DoLog = True Then
                                                Try
                                                   lSB.AppendLine(" Word Swap: ")
                                                   lSB.AppendLine(" Byte Swap: ")
                                                Catch
                                                End Try
                                             End If
                                          Else
                                             ByteSwapString(0) = RawByte(2)
                                             ByteSwapString(1) = RawByte(3)
                                             ByteSwapString(2) = RawByte(0)
                                             ByteSwapString(3) = RawByte(1)
                                             If DoLog = True Then
                                                Try
                                                   lSB.AppendLine(" Word Swap: ")
                                                Catch
                                                End Try
                                             End If
                                          End If
                                       Else
                                          If ModbusByteSwap = True Then
                                             ByteSwapString(0) = RawByte(1)
                                             ByteSwapString(1) = RawByte(0)
                                             ByteSwapString(2) = RawByte(3)
                                             ByteSwapString(3) = RawByte(2)
                                             If DoLog = True Then
                                                Try
                                                   lSB.AppendLine(" Byte Swap: ")
                                                Catch
                                                End Try
                                             End If
                                          End If
                                       End If
                                       RawByte(0) = ByteSwapString(0)
                                       RawByte(1) = ByteSwapString(1)
                                       RawByte(2) = ByteSwapString(2)
                                       RawByte(3) = ByteSwapString(3)
                                       If DoLog = True Then
                                          Try
                                             lSB.AppendLine(" Byte 0: " & ByteSwapString(0).ToString)
                                             lSB.AppendLine(" Byte 1: " & ByteSwapString(1).ToString)
                                             lSB.AppendLine(" Byte 2: " & ByteSwapString(2).ToString)
                                             lSB.AppendLine(" Byte 3: " & ByteSwapString(3).ToString)
                                          Catch
                                          End Try
                                       End If
                                    End If

                                    'Now that the squence is byte swaped based on the Endian value select, add it into the byte array
                                    If (I * 4 + 3) < RawString.GetLength(0) Then
                                       RawString(I * 4) = RawByte(0)
                                       RawString(I * 4 + 1) = RawByte(1)
                                       RawString(I * 4 + 2) = RawByte(2)
                                       RawString(I * 4 + 3) = RawByte(3)
                                    End If
                                 Next
                              Else
                                 ' In UInt16 mode, word swap exchanges each adjacent pair of words
                                 ' in RawValueUInt16, which is the array object taken from element
                                 ' 6. An odd trailing word stays in place because the inner test
                                 ' skips the last unpaired index.
                                 If ModbusWordSwap = True Then
                                    For I As Integer = 0 To RawValueUInt16.GetLength(0) - 1 Step 2
                                       If I < RawValueUInt16.GetLength(0) - 1 Then
                                          Dim Int16One As UInt16 = RawValueUInt16(I)
                                          Dim Int16Two As UInt16 = RawValueUInt16(I + 1)
                                          If DoLog = True Then
                                             Try
                                                lSB.AppendLine(" Raw Int16: " & RawValueUInt16(I).ToString)
                                                lSB.AppendLine(" Raw Int16: " & RawValueUInt16(I + 1).ToString)
                                                lSB.AppendLine(" Word Swap: ")
                                                lSB.AppendLine(" Int16: " & Int16Two.ToString)
                                                lSB.AppendLine(" Int16: " & Int16One.ToString)
                                             Catch
                                             End Try
                                          End If
                                          RawValueUInt16(I) = Int16Two
                                          RawValueUInt16(I + 1) = Int16One
                                       End If
                                    Next
                                 End If
                                 ' Each word is written high byte first, so word 0x4142 adds 0x41
                                 ' then 0x42 to the buffer. J advances by two only for words below
                                 ' ModbusNumberOfWordsForString, so it never passes the end of
                                 ' RawString.
                                 Dim J As Integer = 0
                                 For I As Integer = 0 To RawValueUInt16.GetLength(0) - 1
                                    'Check to see if the byte swapping is required
                                    'For a string is required, it just helps the string to become correct again.
                                    Dim ByteAddress As Byte()
                                    ByteAddress = BitConverter.GetBytes(RawValueUInt16(I))
                                    If I < ModbusNumberOfWordsForString Then
                                       RawString(J) = ByteAddress(1)
                                       J = J + 1
                                       RawString(J) = ByteAddress(0)
                                       J = J + 1
                                       If DoLog = True Then
                                          Try
                                             lSB.AppendLine(" Byte 0: " & ByteAddress(0).ToString)
                                             lSB.AppendLine(" Byte 1: " & ByteAddress(1).ToString)
                                          Catch
                                          End Try
                                       End If
                                    End If
                                 Next
                                 ' Byte swap runs after the words are unpacked and exchanges each
                                 ' pair of bytes across the whole buffer, including any zero
                                 ' padding. RawString always has an even length, so I + 1 stays in
                                 ' range.
                                 If ModbusByteSwap = True Then
                                    If DoLog = True Then
                                       Try
                                          lSB.AppendLine(" Byte Swap: ")
                                       Catch
                                       End Try
                                    End If
                                    For I As Integer = 0 To RawString.GetLength(0) - 1 Step 2
                                       If I < RawString.GetLength(0) + 1 Then
                                          Dim Byte0 As Byte = RawString(I)
                                          Dim Byte1 As Byte = RawString(I + 1)
                                          RawString(I) = Byte1
                                          RawString(I + 1) = Byte0
                                          If DoLog = True Then
                                             Try
                                                lSB.AppendLine(" Byte 0: " & Byte0.ToString)
                                                lSB.AppendLine(" Byte 1: " & Byte1.ToString)
                                             Catch
                                             End Try
                                          End If
                                       End If
                                    Next
                                 End If
                              End If
                              If DoLog = True Then
                                 Try
                                    For I As Integer = 0 To RawString.Length - 1
                                       lSB.AppendLine(" Byte " & I.ToString & " : " & RawString(I).ToString)
                                    Next
                                 Catch
                                 End Try
                              End If
                              ' Encoding.Default depends on the runtime and host. Zero padding
                              ' comes through as NUL characters that are not trimmed, so a short
                              ' reply produces a string of the full configured length.
                              ValueToSet = Encoding.Default.GetString(RawString)
                        End Select
                     Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus, ClassParameterModbusTag.ModbusMemoryTypes.InputStatus
                        ' Coil and input status ignore the data type and swap settings, and
                        ' convert element 6 directly with CBool.
                        ValueToSet = CBool(RawValueReturned(6))
                  End Select

                  ' ValueToSet can still be Nothing here, for example for an unlisted memory type.
                  ' ToString then throws and the Catch logs the exception message in place of the
                  ' value.
                  If DoLog = True Then
                     Try
                        lSB.AppendLine(" Value: " & ValueToSet.ToString)
                     Catch ex As Exception
                        lSB.AppendLine(" Value could not be converted to string: Exception: " & ex.Message)
                     End Try
                     LogCustom("Modbus-" & DriverInterfaceNameReturned, lSB.ToString)
                  End If


               Catch ex As Exception
                  ' Quality is cleared here, so the bit-write helper is marked not ready below and
                  ' the bad-quality policy at SetValue applies.
                  Quality = False
                  If m_LogErrors = True Then LogError("ClassParameter: DriverInterfaceValueUpdate: Tag: " & FullTagPath & " Quality was good, but the value could not be converted.  Exception: " & ex.Message)
               End Try

            End If

            ' Bad quality, whether reported by the driver or caused by a failed decode, marks the
            ' bit-write helper not ready. The helper is created first if needed, so the following
            ' IsNot Nothing test always passes here.
            If Quality = False Then
               'invalidate the write value if it is in necessary
               If localValueForBitWrite Is Nothing Then
                  localValueForBitWrite = New ClassValueForBitWrite
               End If
               'Now verify that the instance of the ClassValueForBitWrite is still valid (ie. has not been removed from the global list)
               If localValueForBitWrite IsNot Nothing Then
                  localValueForBitWrite.Ready = False
               End If

            End If

         End If

         ' CANBus payload positions: 0 driver name, 1 block number, 2 index, 3 block type, 4 raw
         ' bytes. Each mismatch is written to the transaction log when CANBus transaction logging
         ' is on, then the reply is dropped.
         If ParameterSource() = ParameterSourceType.CANBus Then

            Dim DriverInterfaceNameReturned As String = CType(RawValueReturned(0), String)
            Dim BlockNumberReturned As Integer = CType(RawValueReturned(1), Integer)
            Dim IndexReturned As Integer = CType(RawValueReturned(2), Integer)
            Dim BlockTypeReturned As ClassParameterCANBusTag.CANBusBlockTypes = CType(RawValueReturned(3), ClassParameterCANBusTag.CANBusBlockTypes)

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               If m_LogTransactionsCANBus = True Then
                  LogTransaction("*** CANBus Tag: " & FullTagPath & " Driver Interface Name Returned: " & DriverInterfaceNameReturned & " does not match " & DriverInterface)
               End If
               Exit Sub
            End If

            'Now check to see if the Device and message match
            If m_ParameterCANBusTag Is Nothing Then
               ' Without a CANBus tag configuration, only block 0, index 1 of a Binary block is
               ' accepted.
               If BlockNumberReturned <> 0 Then
                  If m_LogTransactionsCANBus = True Then
                     LogTransaction("*** CANBus Tag: " & FullTagPath & " m_ParameterCANBusTag Is Nothing with Block Number Returned: " & BlockNumberReturned.ToString)
                  End If
                  Exit Sub
               End If
               If IndexReturned <> 1 Then
                  If m_LogTransactionsCANBus = True Then
                     LogTransaction("*** CANBus Tag: " & FullTagPath & " m_ParameterCANBusTag Is Nothing with Index Returned: " & IndexReturned.ToString)
                  End If
                  Exit Sub
               End If

               If BlockTypeReturned <> ClassParameterCANBusTag.CANBusBlockTypes.Binary Then
                  If m_LogTransactionsCANBus = True Then
                     LogTransaction("*** CANBus Tag: " & FullTagPath & " m_ParameterCANBusTag Is Nothing with Block Type Returend: " & BlockTypeReturned.ToString)
                  End If
                  Exit Sub
               End If
            Else
               ' With a configuration, block number, index and block type must all equal the
               ' configured ones.
               If BlockNumberReturned <> m_ParameterCANBusTag.m_BlockNumber Then
                  If m_LogTransactionsCANBus = True Then
                     LogTransaction("*** CANBus Tag: " & FullTagPath & " Block Number Returned: " & BlockNumberReturned.ToString & " does not match " & m_ParameterCANBusTag.m_BlockNumber.ToString)
                  End If
                  Exit Sub
               End If
               If IndexReturned <> m_ParameterCANBusTag.m_Index Then
                  If m_LogTransactionsCANBus = True Then
                     LogTransaction("*** CANBus Tag: " & FullTagPath & " Index Returned: " & IndexReturned.ToString & " does not match " & m_ParameterCANBusTag.m_Index.ToString)
                  End If
                  Exit Sub
               End If

               If BlockTypeReturned <> m_ParameterCANBusTag.m_BlockType Then
                  If m_LogTransactionsCANBus = True Then
                     LogTransaction("*** CANBus Tag: " & FullTagPath & " Block Type Returned: " & BlockTypeReturned.ToString & " does not match " & m_ParameterCANBusTag.m_BlockType.ToString)
                  End If
                  Exit Sub
               End If
            End If

            ' When the CANBusBlockNumber member is 1, the reply is taken as good with the value
            ' False, without reading the raw bytes. This holds even when the driver reported bad
            ' quality.
            If CANBusBlockNumber = 1 Then
               Quality = True
               ValueToSet = False
            Else
               If Quality Then
                  Try

                     ' The raw byte array is read only on good quality. A wrong type in element 4
                     ' throws, and the Catch below turns that into bad quality.
                     Dim RawValue As Byte() = CType(RawValueReturned(4), Byte())

                     If BlockTypeReturned = ClassParameterCANBusTag.CANBusBlockTypes.Analog Then

                        ' An analog reply needs at least index * 4 + 16 bytes. Index 2 therefore
                        ' needs 24 bytes, even though its highest byte read is at position 17.
                        If RawValue.GetLength(0) < (IndexReturned * 4) + 16 Then
                           Quality = False
                           If m_LogErrors = True Then
                              LogError("ClassParameter: DriverInterfaceValueUpdate: Tag: " & Me.FullTagPath & " Quality was good, but the length of the bytes received was not enough for the Index")
                           End If
                           If m_LogTransactionsCANBus = True Then
                              LogTransaction("CANBus Tag: " & FullTagPath & " Quality was good, but the length of the bytes received was not enough for the Index")
                           End If
                        Else

                           'Take the four bytes of the index, the data starts at byte 10 of the raw value
                           'representation of byte value from left to write decending ordered bytes...  For example Byte 3, Byte 2, .... Byte 0

                           Dim ByteValue(3) As Byte
                           ' Four bytes starting at 10 + (index - 1) * 4 are copied in reverse, so
                           ' the first byte on the wire becomes the most significant. Example:
                           ' index 2 reads positions 14 to 17. If those hold 0x00, 0x00, 0x01,
                           ' 0x02, the result is 258.
                           ByteValue(0) = RawValue(10 + ((IndexReturned - 1) * 4) + 3)
                           ByteValue(1) = RawValue(10 + ((IndexReturned - 1) * 4) + 2)
                           ByteValue(2) = RawValue(10 + ((IndexReturned - 1) * 4) + 1)
                           ByteValue(3) = RawValue(10 + ((IndexReturned - 1) * 4))

                           ' Two fixed byte patterns are rejected as bad quality with the labels
                           ' shown in the log calls, and no value is set for them.
                           If ByteValue(0) = 0 And ByteValue(1) = 0 And ByteValue(2) = 0 And ByteValue(3) = 128 Then
                              'Set the quality to bad and discard the value
                              Quality = False
                              If m_LogErrors = True Then LogError("ClassParameter: DriverInterfaceValueUpdate: Tag: " & Me.FullTagPath & " Sensor Failure")
                              If m_LogTransactionsCANBus = True Then LogTransaction("CANBus Tag: " & FullTagPath & " Sensor Failure")
                           ElseIf ByteValue(0) = 255 And ByteValue(1) = 255 And ByteValue(2) = 255 And ByteValue(3) = 127 Then
                              Quality = False
                              If m_LogErrors = True Then LogError("ClassParameter: DriverInterfaceValueUpdate: Tag: " & Me.FullTagPath & " Missing Data")
                              If m_LogTransactionsCANBus = True Then LogTransaction("CANBus Tag: " & FullTagPath & " Missing Data")

                           Else
                              Dim RawAnalogValue As Integer = BitConverter.ToInt32(ByteValue, 0)

                              ValueToSet = RawAnalogValue
                              If m_LogTransactionsCANBus = True Then LogTransaction("CANBus Tag: " & FullTagPath & " Raw Value: " & (RawAnalogValue).ToString)
                           End If
                        End If
                     Else
                        ' A binary reply needs at least index + 16 bytes. Its single value byte
                        ' sits at 10 + (index - 1), because the index counts from 1.
                        If RawValue.GetLength(0) < (IndexReturned + 16) Then
                           Quality = False
                           If m_LogErrors = True Then
                              LogError("ClassParameter: DriverInterfaceValueUpdate: Tag: " & Me.FullTagPath & " Quality was good, but the length of the bytes received was not enough for the Index")
                           End If
                           If m_LogTransactionsCANBus = True Then
                              LogTransaction("CANBus Tag: " & FullTagPath & " Quality was good, but the length of the bytes received was not enough for the Index")
                           End If
                        Else

                           'Binary Blocks
                           'Get the byte that represents this index, the data starts at byte 10 of the raw value (does not use zero based indexing)

                           Dim CBValue As Byte
                           CBValue = RawValue(10 + (IndexReturned - 1))
                           ' Only byte values 1 and 0 yield a Boolean. Bytes 128 and 127 are
                           ' rejected with the labels in their log calls, and any other byte is
                           ' also bad quality.
                           If CBValue = 1 Then
                              ValueToSet = True
                              If m_LogTransactionsCANBus = True Then LogTransaction("CANBus Tag: " & FullTagPath & " Raw Value: True")
                           ElseIf CBValue = 0 Then
                              ValueToSet = False
                              If m_LogTransactionsCANBus = True Then LogTransaction("CANBus Tag: " & FullTagPath & " Raw Value: False")
                           ElseIf CBValue = 128 Then
                              Quality = False
                              If m_LogErrors = True Then LogError("ClassParameter: DriverInterfaceValueUpdate: Tag: " & Me.FullTagPath & " Sensor Failure")
                              If m_LogTransactionsCANBus = True Then LogTransaction("CANBus Tag: " & FullTagPath & " Sensor Failure")
                           ElseIf CBValue = 127 Then
                              Quality = False
                              If m_LogErrors = True Then LogError("ClassParameter: DriverInterfaceValueUpdate: Tag: " & Me.FullTagPath & " Missing Data")
                              If m_LogTransactionsCANBus = True Then LogTransaction("CANBus Tag: " & FullTagPath & " Missing Data")
                           Else
                              Quality = False
                              If m_LogErrors = True Then LogError("ClassParameter: DriverInterfaceValueUpdate: Tag: " & Me.FullTagPath & " Value of Byte was not valid for a Binary Block Type")
                              If m_LogTransactionsCANBus = True Then LogTransaction("CANBus Tag: " & FullTagPath & " Value of Byte was not valid for a Binary Block Type")
                           End If
                        End If
                     End If


                  Catch ex As Exception
                     Quality = False
                     If m_LogErrors = True Then LogError("ClassParameter: DriverInterfaceValueUpdate: Tag: " & Me.FullTagPath & " Quality was good, but the value could not be converted.  Exception: " & ex.Message)
                     If m_LogTransactionsCANBus = True Then LogTransaction("CANBus Tag: " & FullTagPath & " Quality was good, but the value could not be converted.  Exception: " & ex.Message)
                  End Try
               End If
            End If

            ' Unlike the Modbus branch, the helper is not created here. Readiness is only cleared
            ' if a helper already exists.
            If Quality = False AndAlso localValueForBitWrite IsNot Nothing Then
               'invalidate the write value if it is in necessary
               localValueForBitWrite.Ready = False
            End If

         End If

         ' SNMP needs the driver name and the OID to match. Element 2 is taken as the value
         ' whatever the quality, so a bad reply may still carry a value into SetValue.
         If ParameterSource() = ParameterSourceType.SNMP Then

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim DriverInterfaceSNMPOidReturned As String = CStr(RawValueReturned(1))

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then Exit Sub

            'Now, check to make sure that Driver Interface Object Type Returned matches this tag
            If DriverInterfaceSNMPOidReturned <> SNMPOid() Then Exit Sub

            'Found a match, update the value of the parameter
            ValueToSet = RawValueReturned(2)
         End If

         ' BACnet matches the driver name and the address key from BACnetAddressKey. Element 2 is
         ' taken as the value whatever the quality.
         If ParameterSource() = ParameterSourceType.BACnet Then

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim DriverInterfaceAddressReturned As String = CStr(RawValueReturned(1))

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then Exit Sub

            'Now, check to make sure that Driver Interface Object Type Returned matches this tag
            If DriverInterfaceAddressReturned <> Me.BACnetAddressKey() Then Exit Sub

            'Found a match, update the value of the parameter
            ValueToSet = RawValueReturned(2)
         End If

         ' MTConnect matches the driver name and the data item id. Element 2 is then converted to
         ' m_DataType only on good quality. Every numeric type uses a string pre-check followed by
         ' Convert. A failed check or a conversion that throws makes quality bad and leaves
         ' ValueToSet as Nothing.
         If ParameterSource() = ParameterSourceType.MTConnect Then

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim DataItemIdReturned As String = CStr(RawValueReturned(1))

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then Exit Sub

            'Now, check to make sure that Driver Interface Object Type Returned matches this tag
            If DataItemIdReturned <> MTConnect_Id() Then Exit Sub

            If Quality Then
               Select Case m_DataType
                  ' Text, object and JSON types keep the element as it arrived, without any
                  ' conversion.
                  Case DataTypeTypes.TextString, DataTypeTypes.ObjectType, DataTypeTypes.JSON
                     ValueToSet = RawValueReturned(2)
                  Case DataTypeTypes.DoubleFloat
                     ' The element is cast to String for the CheckIfDouble check, but Convert
                     ' receives the original element. If the element is not a string, the cast
                     ' throws to the outer Catch instead of only setting bad quality.
                     If ModuleCommon_Utils.CheckIfDouble(CType(RawValueReturned(2), String)) = True Then
                        Try
                           ValueToSet = Convert.ToDouble(RawValueReturned(2))
                        Catch
                           Quality = False
                        End Try
                     Else
                        Quality = False
                     End If
                  Case DataTypeTypes.SingleFloat
                     If ModuleCommon_Utils.CheckIfDouble(CType(RawValueReturned(2), String)) = True Then
                        Try
                           ValueToSet = Convert.ToSingle(RawValueReturned(2))
                        Catch
                           Quality = False
                        End Try
                     Else
                        Quality = False
                     End If
                  Case DataTypeTypes.IntegerNumber
                     ' Integer types share the CheckIfLong pre-check, and Convert then applies
                     ' each type's own range. An in-range check result that overflows the target
                     ' type, such as 40000 for ShortInteger, is caught and makes quality bad.
                     If ModuleCommon_Utils.CheckIfLong(CType(RawValueReturned(2), String)) = True Then
                        Try
                           ValueToSet = Convert.ToInt32(RawValueReturned(2))
                        Catch
                           Quality = False
                        End Try
                     Else
                        Quality = False
                     End If
                  Case DataTypeTypes.LogicalDiscrete
                     ' "true" in any letter case or exactly "1" gives True. Anything else gives
                     ' False, including "0", "yes" and " 1". An element that is Nothing throws at
                     ' ToUpper and goes to the outer Catch.
                     Dim tmpStr As String = CType(RawValueReturned(2), String)
                     If tmpStr.ToUpper = "TRUE" Then
                        ValueToSet = True
                     ElseIf tmpStr = "1" Then
                        ValueToSet = True
                     Else
                        ValueToSet = False
                     End If
                  Case DataTypeTypes.LongInteger
                     If ModuleCommon_Utils.CheckIfLong(CType(RawValueReturned(2), String)) = True Then
                        Try
                           ValueToSet = Convert.ToInt64(RawValueReturned(2))
                        Catch
                           Quality = False
                        End Try
                     Else
                        Quality = False
                     End If
                  Case DataTypeTypes.SByteInteger
                     If ModuleCommon_Utils.CheckIfLong(CType(RawValueReturned(2), String)) = True Then
                        Try
                           ValueToSet = Convert.ToSByte(RawValueReturned(2))
                        Catch
                           Quality = False
                        End Try
                     Else
                        Quality = False
                     End If
                  Case DataTypeTypes.ShortInteger
                     If ModuleCommon_Utils.CheckIfLong(CType(RawValueReturned(2), String)) = True Then
                        Try
                           ValueToSet = Convert.ToInt16(RawValueReturned(2))
                        Catch
                           Quality = False
                        End Try
                     Else
                        Quality = False
                     End If
                  Case DataTypeTypes.UIntegerNumber
                     If ModuleCommon_Utils.CheckIfLong(CType(RawValueReturned(2), String)) = True Then
                        Try
                           ValueToSet = Convert.ToUInt32(RawValueReturned(2))
                        Catch
                           Quality = False
                        End Try
                     Else
                        Quality = False
                     End If
                  Case DataTypeTypes.ULongInteger
                     If ModuleCommon_Utils.CheckIfLong(CType(RawValueReturned(2), String)) = True Then
                        Try
                           ValueToSet = Convert.ToUInt64(RawValueReturned(2))
                        Catch
                           Quality = False
                        End Try
                     Else
                        Quality = False
                     End If
                  Case DataTypeTypes.UShortInteger
                     If ModuleCommon_Utils.CheckIfLong(CType(RawValueReturned(2), String)) = True Then
                        Try
                           ValueToSet = Convert.ToUInt16(RawValueReturned(2))
                        Catch
                           Quality = False
                        End Try
                     Else
                        Quality = False
                     End If

                  Case Else
                     ' Data types with no case here pass the element through unchanged.
                     ValueToSet = RawValueReturned(2)
               End Select
            End If
         End If

         ' The three AB source types need a matching driver name and an address equal to
         ' m_ABLogixAddress. Element 2 is read but not compared. Without a tag configuration every
         ' reply is rejected. The value itself is taken in the shared block after the next branch.
         If ParameterSource() = ParameterSourceType.ABLogix Or ParameterSource() = ParameterSourceType.ABSmart Or ParameterSource() = ParameterSourceType.ABClassic Then
            'This code determines if the value returned is the correct value

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim DriverInterfaceAddressReturned As String = CStr(RawValueReturned(1))
            Dim DriverInterfaceDataTypeNumericValueReturned As Integer = CInt(RawValueReturned(2))


            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               Exit Sub
            End If

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If m_ParameterABLogixTag Is Nothing = True Then
               Exit Sub
            Else
               If DriverInterfaceAddressReturned <> m_ParameterABLogixTag.m_ABLogixAddress Then
                  Exit Sub
               End If
            End If
         End If

         ' This source needs the driver name, the address and the data type from element 2 all to
         ' match the m_ParameterSiemensTag configuration, and without that configuration every
         ' reply is rejected.
         If ParameterSource() = ParameterSourceType.Siemens Then
            'This code determines if the value returned is the correct value

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim DriverInterfaceAddressReturned As String = CStr(RawValueReturned(1))
            Dim DriverInterfaceDataTypeReturned As ClassParameterSiemensTag.SiemensDataTypes = CType(RawValueReturned(2), ClassParameterSiemensTag.SiemensDataTypes)

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               Exit Sub
            End If

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If m_ParameterSiemensTag Is Nothing = True Then
               Exit Sub
            Else
               If DriverInterfaceAddressReturned <> m_ParameterSiemensTag.m_Address Then
                  Exit Sub
               End If
               If DriverInterfaceDataTypeReturned <> m_ParameterSiemensTag.m_SiemensDataType Then
                  Exit Sub
               End If
            End If
         End If

         ' Both families of branches above store their value in element 3. It is taken only on
         ' good quality, so a bad reply arrives at SetValue with ValueToSet still Nothing.
         If ParameterSource() = ParameterSourceType.ABLogix Or ParameterSource() = ParameterSourceType.ABSmart Or ParameterSource() = ParameterSourceType.ABClassic Or ParameterSource() = ParameterSourceType.Siemens Then

            'Now that the value matches, update the tag
            If Quality Then
               ValueToSet = RawValueReturned(3)
            End If
         End If

         ' Database replies are matched on driver name, field name, and the table, where and
         ' order-by strings produced by TableNameToUse, WhereStringToUse and OrderByStringToUse
         ' with False. The value in element 3 is taken only on good quality. Element 4 is not
         ' read.
         If ParameterSource() = ParameterSourceType.Database Then
            'This code determines if the value returned is the correct value

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim TableNameReturned As String = CStr(RawValueReturned(1))
            Dim FieldNameReturned As String = CStr(RawValueReturned(2))
            Dim WhereStringToUseReturned As String = CStr(RawValueReturned(5))
            Dim OrderByStringToUseReturned As String = CStr(RawValueReturned(6))

            'Now, check to make sure that Driver Interface Name Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               Exit Sub
            End If

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If m_ParameterDatabaseTag Is Nothing = True Then
               Exit Sub
            Else
               If TableNameReturned <> TableNameToUse(False) Then Exit Sub
               If FieldNameReturned <> m_ParameterDatabaseTag.m_FieldName Then Exit Sub
               If WhereStringToUseReturned <> WhereStringToUse(False) Then
                  Exit Sub
               End If
               If OrderByStringToUseReturned <> OrderByStringToUse(False) Then
                  Exit Sub
               End If
            End If

            'Now that the value match, update the tag
            If Quality Then
               ValueToSet = RawValueReturned(3)
            End If
         End If

         ' MQTT matches on driver name, topic and QoS. Element 3 is taken as the value whatever
         ' the quality.
         If ParameterSource() = ParameterSourceType.MQTT Then
            'This code determines if the value returned is the correct value

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim TopicReturned As String = CStr(RawValueReturned(1))
            Dim QoSreturned As ClassParameterMQTTTag.QoSTypes = CType(RawValueReturned(2), ClassParameterMQTTTag.QoSTypes)

            'Now, check to make sure that Driver Interface Name Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               Exit Sub
            End If

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If m_ParameterMQTTTag Is Nothing = True Then
               Exit Sub
            Else
               If TopicReturned <> m_ParameterMQTTTag.m_Topic Then
                  Exit Sub
               End If
               If QoSreturned <> m_ParameterMQTTTag.m_QoS Then
                  Exit Sub
               End If
            End If

            'Now that the value match, update the tag
            ValueToSet = RawValueReturned(3)
         End If

         ' The expected Sparkplug B address is built from the configuration. Example: group G,
         ' edge node N, device D and metric M give "spBv1.0/G/DDATA/N/D/M". Without a device id
         ' the segment is NDATA and no device part is added. The device id is only appended when
         ' an edge node id is present.
         If ParameterSource() = ParameterSourceType.SparkplugB Then
            'This code determines if the value returned is the correct value

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim AddressReturned As String = CStr(RawValueReturned(1))

            'Generate the address
            Dim DriverInterfaceAddress As String
            ' Without an MQTT tag configuration the address cannot be built, so the reply is
            ' dropped before any comparison.
            If m_ParameterMQTTTag Is Nothing Then Exit Sub
            DriverInterfaceAddress = "spBv1.0"
            If m_ParameterMQTTTag.m_SpBClientGroupID <> "" Then
               DriverInterfaceAddress = DriverInterfaceAddress & "/" & m_ParameterMQTTTag.m_SpBClientGroupID
            End If
            If m_ParameterMQTTTag.m_SpBClientDeviceID = "" Then
               DriverInterfaceAddress = DriverInterfaceAddress & "/NDATA/"
            Else
               DriverInterfaceAddress = DriverInterfaceAddress & "/DDATA/"
            End If

            If m_ParameterMQTTTag.m_SpBClientEdgeNodeID <> "" Then
               DriverInterfaceAddress = DriverInterfaceAddress & m_ParameterMQTTTag.m_SpBClientEdgeNodeID
               If m_ParameterMQTTTag.m_SpBClientDeviceID <> "" Then
                  DriverInterfaceAddress = DriverInterfaceAddress & "/" & m_ParameterMQTTTag.m_SpBClientDeviceID
               End If
            End If


            If m_ParameterMQTTTag.m_SpBClientMetricName <> "" Then
               DriverInterfaceAddress = DriverInterfaceAddress & "/" & m_ParameterMQTTTag.m_SpBClientMetricName
            End If

            'Now, check to make sure that Driver Interface Name Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               Exit Sub
            End If

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If m_ParameterMQTTTag Is Nothing = True Then
               Exit Sub
            Else
               If AddressReturned <> DriverInterfaceAddress Then
                  Exit Sub
               End If
            End If

            'Now that the value match, update the tag
            ValueToSet = RawValueReturned(3)
         End If

         ' Kafka matches on driver name and m_KafkaTopic. Element 2 is taken as the value whatever
         ' the quality.
         If ParameterSource() = ParameterSourceType.Kafka Then
            'This code determines if the value returned is the correct value

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim AddressReturned As String = CStr(RawValueReturned(1))

            'Now, check to make sure that Driver Interface Name Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               Exit Sub
            End If

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If AddressReturned <> m_KafkaTopic Then
               Exit Sub
            End If

            'Now that the value match, update the tag
            ValueToSet = RawValueReturned(2)
         End If

         ' AWSIoTGateway matches on driver name and the configured topic, and rejects every reply
         ' without a configuration. Element 3 is taken as the value whatever the quality.
         If ParameterSource() = ParameterSourceType.AWSIoTGateway Then
            'This code determines if the value returned is the correct value

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim TopicReturned As String = CStr(RawValueReturned(1))

            'Now, check to make sure that Driver Interface Name Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               Exit Sub
            End If

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If m_ParameterAWSIoTGatewayTag Is Nothing = True Then
               Exit Sub
            Else
               If TopicReturned <> m_ParameterAWSIoTGatewayTag.m_Topic Then
                  Exit Sub
               End If
            End If

            'Now that the value match, update the tag
            ValueToSet = RawValueReturned(3)
         End If

         ' AzureIoT matches on driver name only. Element 1 is taken as the value whatever the
         ' quality.
         If ParameterSource() = ParameterSourceType.AzureIoT Then
            'This code determines if the value returned is the correct value

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))

            'Now, check to make sure that Driver Interface Name Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               Exit Sub
            End If

            'Now that the value match, update the tag
            ValueToSet = RawValueReturned(1)
         End If

         ' OPCUA matches node id, namespace and id type exactly as strings and enum values.
         If ParameterSource() = ParameterSourceType.OPCUA Then
            'This code determines if the value returned is the correct value

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            Dim NodeIDReturned As String = CStr(RawValueReturned(1))
            Dim NameSpaceReturned As String = CStr(RawValueReturned(2))
            Dim IDTypeReturned As ClassParameterOPCUATag.IdTypes = CType(RawValueReturned(3), ClassParameterOPCUATag.IdTypes)

            'Now, check to make sure that Driver Interface Name Returned matches this tag
            If DriverInterfaceNameReturned <> DriverInterface() Then
               Exit Sub
            End If

            'Now, check to make sure that Driver Interface Address Returned matches this tag
            If m_ParameterOPCUATag Is Nothing = True Then
               Exit Sub
            Else
               If NodeIDReturned <> m_ParameterOPCUATag.m_NodeID Then
                  Exit Sub
               End If
               If NameSpaceReturned <> m_ParameterOPCUATag.m_Namespace Then
                  Exit Sub
               End If
               If IDTypeReturned <> m_ParameterOPCUATag.m_IdType Then
                  Exit Sub
               End If
            End If

            'Now that the value match, update the tag
            If m_ParameterOPCUATag.m_StructureConversion = ClassParameterOPCUATag.StructureConversionTypes.None Then
               ' With no structure conversion, element 5 is the value and element 6 replaces the
               ' quality passed in, so a call made with bad quality can still end good, and the
               ' reverse. With a conversion, element 4 is used and the passed quality is kept.
               ValueToSet = RawValueReturned(5)
               'handle Good or Bad quality
               Quality = CBool(RawValueReturned(6))
            Else
               'reading the raw value, should always be good otherwise it won't be polled
               ValueToSet = RawValueReturned(4)
            End If

         End If

         If ParameterSource() = ParameterSourceType.GPIO Then

            Dim DriverInterfaceNameReturned As String = CStr(RawValueReturned(0))
            ' The pin is converted through CStr, so either a number or a numeric string is
            ' accepted. The driver name in element 0 is read but not compared.
            Dim BCMPinReturned As Integer = CInt(CStr(RawValueReturned(1)))

            'Now, check to make sure that Driver Interface Object Type Returned matches this tag
            If BCMPinReturned <> CInt(m_BCMPin) Then
               Exit Sub
            End If

            ' Output pins ignore read-backs, so only input pins take their value from the driver.
            If m_PinMode = PinModes.Output Then
               Exit Sub
            End If

            'Found a match, update the value of the parameter
            ValueToSet = RawValueReturned(2)
         End If

' m_ActualQuality and the read quality always get the quality reported for this reply, before the
' bad-quality policy below substitutes a value or forces the tag quality to good.
SetValue:
         'Now set the value
         m_ActualQuality = Quality
         UpdateReadQuality(Quality)

         If Quality = False Then
            ' SetToDefaults forces good quality with m_DefaultValue. SetToTagValue uses the stored
            ' tag value and its timestamp if one has been set, and otherwise stays bad. The If
            ' blocks are not exclusive, but m_SourceValuesOnBadQuality holds only one policy at a
            ' time.
            If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
               Quality = True
               ValueToSet = m_DefaultValue
            End If
            If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
               If m_LastTagForSourceOnBadQualityValueSet Then
                  Quality = True
                  ValueToSet = m_LastTagForSourceOnBadQualityValue
                  TimeStamp = m_LastTagForSourceOnBadQualityValueTimeStamp
               Else
                  Quality = False
               End If
            End If
            ' HoldToLastGoodValue resubmits the current m_Value and m_Quality with the new
            ' timestamp, so value and tag quality stay unchanged. The local Quality stays False,
            ' so the alarm logic below still treats the source as failed.
            If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
               'Overide the values just sent and return the last result, 
               'Note if the Quality is set true, it means the value has never been good before
               'so value of the tag will be the default value until the value coming into a good state for the first time.

               'Now set the value to the tag
               UpdateValue(m_Value, TimeStamp, False, m_Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)

               'Since the value did not make it through, go to the end
               GoTo NextLine
            Else
               'now load the values in this tag and then exit, since all the values were updated
               Try
                  ' Every policy other than hold writes here and jumps past the bitmask and
                  ' gain/offset steps, so substituted defaults or tag values are stored unscaled.
                  ' Because SetToDefaults and SetToTagValue may have set Quality to True, the
                  ' alarm logic below can then treat the source as good. If UpdateValue throws, it
                  ' is retried with Nothing and the same quality.
                  UpdateValue(ValueToSet, TimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
               Catch
                  'Since the value did not make it through, update the quality to false otherwise the client application will hang in error due to invalid quality
                  UpdateValue(Nothing, TimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
               End Try

               'Since the value did not make it through, go to the end
               GoTo NextLine
            End If
         End If

         'Now if pass through the bitmask and then the gain and offset are set, then update the value, qty is already set to true
         If m_UseBitmask = True Then
            'Before using the bitmask check to see if the value is valid
            If m_BitmaskAsUInt64IsValid = True Then
               ' The unmasked value is stored before masking. Reaching here means quality is good,
               ' because every bad-quality case already jumped to NextLine.
               m_PreviousBitmaskRawValue = ValueToSet
               ' Compression keeps only the value bits at positions where the mask string has a 1
               ' and packs them together, with both binary strings right-aligned by trimming the
               ' longer one's leading characters. Example: value 13 ("1101") with mask "1010"
               ' keeps the first and third characters, "10", which gives 2.
               If m_BitmaskCompress = True Then
                  If m_BitmaskAsBinaryString.Length > 0 Then
                     Dim binaryMaskValue As String
                     Dim binaryValue As String
                     binaryMaskValue = m_BitmaskAsBinaryString
                     ' Convert.ToInt64 is outside any local Try, so a value that is not numeric
                     ' throws to the outer Catch and the update is abandoned.
                     binaryValue = System.Convert.ToString(Convert.ToInt64(ValueToSet), 2)
                     'get the length and make sure they are equal
                     If binaryValue.Length > binaryMaskValue.Length Then
                        binaryValue = binaryValue.Remove(0, binaryValue.Length - binaryMaskValue.Length)
                     ElseIf binaryValue.Length < binaryMaskValue.Length Then
                        binaryMaskValue = binaryMaskValue.Remove(0, binaryMaskValue.Length - binaryValue.Length)
                     End If
                     Dim ccBinaryMaskValue() As Char
                     Dim ccBinaryValue() As Char
                     ' ccBinaryMaskValue receives the value's digits and ccBinaryValue receives
                     ' the mask's digits. The loop below selects from the former wherever the
                     ' latter holds "1".
                     ccBinaryMaskValue = binaryValue.ToCharArray
                     ccBinaryValue = binaryMaskValue.ToCharArray
                     Dim compressedValue As New StringBuilder

                     For I As Integer = 0 To ccBinaryValue.Length - 1
                        If CStr(ccBinaryValue(I)) = "1" Then
                           compressedValue.Append(ccBinaryMaskValue(I))
                        End If
                     Next
                     ' A mask that selects no positions gives 0, and so does an empty mask string.
                     If compressedValue.Length > 0 Then
                        ValueToSet = Convert.ToInt64(compressedValue.ToString, 2)
                     Else
                        ValueToSet = 0
                     End If
                  Else
                     ValueToSet = 0
                  End If
                  m_PreviousBitmaskUpdate = True
               Else
                  Try
                     ' Without compression the value is ANDed with the mask, so 0x1F with mask
                     ' 0x0C gives 0x0C as a UInt64. A negative or non-numeric value throws in
                     ' ToUInt64 and makes quality bad.
                     ValueToSet = (System.Convert.ToUInt64(ValueToSet) And m_BitmaskAsUInt64)
                     m_PreviousBitmaskUpdate = True
                  Catch ex As Exception
                     Quality = False
                  End Try

               End If
            Else
               ' An invalid mask makes quality bad, so the value is discarded and Nothing is
               ' written in the Else branch below.
               Quality = False
            End If
         End If

         If Quality = True Then
            If m_UseGainOffset = True Then
               'First verify that the value is a double, if it is then apply the unit conversion
               'This allows string values to pass through
               Dim tmpValue As Double
               Try
                  ' The value is computed as value * gain + offset in Double: 100 with gain 0.1
                  ' and offset -5 gives 5.0. Strings that CDbl cannot parse pass through unscaled.
                  ' CDbl accepts Booleans, with True as -1, so a Boolean value is scaled as well.
                  tmpValue = (CDbl(ValueToSet) * m_Gain) + m_Offset
                  m_PreviousGainOffsetUpdate = True
                  ValueToSet = tmpValue
               Catch ex As Exception
                  'do nothing because the value does not need the unit conversion
               End Try
            End If
            Try
               'Since the new value may be scaled above or below the high limit or low limit, have the 
               'system just force the value in (instead of checking the limits) and just flag the value out of specification, allowing
               'the value converted to be logged
               'this is acceptable when the two variables only differ by scaling
               UpdateValue(ValueToSet, TimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            Catch
               'Unscalable value, mark it wrong quality, for scaling results in either an error due to wrong value conversion or
               'text strings from the same device.
               Quality = False
               ' A value that UpdateValue rejects is written again as Nothing with bad quality, so
               ' the stored quality never stays good with an unusable value.
               UpdateValue(Nothing, TimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            End Try
         Else
            ' Bad quality at this point comes from the bitmask step or the driver, and the value
            ' is always cleared to Nothing.
            UpdateValue(Nothing, TimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
         End If
' Every path that reaches this label refreshes the client quality, including the hold path and the
' substituted-value path. Replies rejected by a branch exit before here and leave client quality
' and alarms untouched.
NextLine:
         'Now update the client quality
         localQualityClientUpdate()

         ' An alarm is only queued on a change of state. The first good update after a failure
         ' queues an inactive "Comm is Good" alarm when IncludeOPCErrorsInAlarms is set, then
         ' clears m_DriverInterfaceFailure. Later good updates do nothing here.
         If Quality = True Then
            If m_DriverInterfaceFailure = True Then
               'The alarm is generated before resetting the flag
               If IncludeOPCErrorsInAlarms Then
                  ' The alarm carries m_ValueToUse as a Double, or 0 when it cannot be converted.
                  ' Its id is the tag path joined to the source name with an underscore, so the
                  ' good and bad alarms for a tag share one id.
                  Dim qDoubleResult As Double = 0
                  Try
                     qDoubleResult = Convert.ToDouble(m_ValueToUse)
                  Catch
                  End Try
                  Dim AlarmToProcess As New ClassAlarmToProcess(m_FullTagPath & "_" & m_ParameterSource.ToString, "System", m_ParameterSource.ToString, 0, m_FullTagPath & " " & m_ParameterSource.ToString & " Comm is Good", False, qDoubleResult, TimeStamp, 0, False, False)
                  ' The alarm queue is locked for the enqueue because it is shared by other code
                  ' that also reads and writes it.
                  SyncLock AlarmsToProcessQueue
                     AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                  End SyncLock
               End If
               m_DriverInterfaceFailure = False
            End If
         Else
            ' The first bad update after a good state queues an active "is Bad" alarm and sets
            ' m_DriverInterfaceFailure. Repeated bad updates do not queue again, so a single
            ' failure produces exactly one active alarm.
            If m_DriverInterfaceFailure = False Then
               'The alarm is generated before resetting the flag
               If IncludeOPCErrorsInAlarms Then
                  Dim qDoubleResult As Double = 0
                  Try
                     qDoubleResult = Convert.ToDouble(m_ValueToUse)
                  Catch
                  End Try
                  Dim AlarmToProcess As New ClassAlarmToProcess(m_FullTagPath & "_" & m_ParameterSource.ToString, "System", m_ParameterSource.ToString, 0, m_FullTagPath & " " & m_ParameterSource.ToString & " is Bad", True, qDoubleResult, TimeStamp, 0, False, False)
                  SyncLock AlarmsToProcessQueue
                     AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                  End SyncLock
               End If
               m_DriverInterfaceFailure = True
            End If
            ' Unlike the alarm, the error log entry is written on every bad update that reaches
            ' here, and only when both IncludeOPCErrorsInErrorLog and m_LogOPCErrors are set.
            If IncludeOPCErrorsInErrorLog Then
               If m_LogOPCErrors Then LogOPCError("ClassParameter: DriverInterfaceValueUpdate : Tag " & m_FullTagPath & " Source quality is bad, check Driver Interface.")
            End If
         End If

      Catch ex As Exception
         ' The exception message is logged without the tag path.
         If m_LogErrors Then LogError("ClassParameter: DriverInterfaceValueUpdate: Main Exception: " & ex.Message)
      End Try

   End Sub


End Class
