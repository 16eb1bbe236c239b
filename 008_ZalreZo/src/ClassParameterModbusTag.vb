''' <summary>
''' Holds the settings of one Modbus tag (device address, memory and data type, register address,
''' bit position, packet limits and byte-order options) and persists them in two formats.
''' GetObjectData and the SerializationInfo constructor are a pair for .NET serialization, writing
''' version 7 and reading any version, with each field gated by the version that added it.
''' GetDataToStore and the array constructor are a second pair for a flat object array shared with
''' other record types, writing version 11 plus a length entry so a reader can jump past the whole
''' record. Every reader keeps the field defaults for anything an older version lacks, and
''' exceptions are logged, not thrown.
''' </summary>
<Serializable>
Friend Class ClassParameterModbusTag
    Implements System.Runtime.Serialization.ISerializable               'new in V4.0

    ''' <summary>
    ''' Clamped to 0..255 by both loading constructors, but not by the User Interface constructor.
    ''' </summary>
    Friend m_DeviceAddress As Int32 = 1
    Friend m_ModbusMemoryType As ModbusMemoryTypes = ModbusMemoryTypes.HoldingRegister
    Friend m_ModbusDataType As ModbusDataTypes = ModbusDataTypes.SignedInteger16Bit
    Friend m_ModbusNumberOfWordsForString As Int32 = 2
    ''' <summary>
    ''' Used by the loaders for records older than the one that added the bit limit, as words times
    ''' 16.
    ''' </summary>
    Friend m_ModbusMaxWordsPerPacket As Int32 = 125
    ''' <summary>
    ''' The default 2000 equals the default 125 words times 16, matching what the loaders derive for
    ''' old records.
    ''' </summary>
    Friend m_ModbusMaxBitsPerPacket As Int32 = 2000
    Friend m_ModbusAddress As Int32 = 0
    Friend m_ModbusBitPostion As Int32 = 0
    Friend m_WordSwap As Boolean = False
    Friend m_ByteSwap As Boolean = False
    Friend m_ZeroBasedAddressing As Boolean = True
    ''' <summary>
    ''' Only the flat-array format carries this value; after .NET deserialization it stays False.
    ''' </summary>
    Friend m_LittleEndian As Boolean = False            'added in version 9

    ''' <summary>
    ''' Stored in both formats as its integer value, so the numbers must not be reassigned without
    ''' breaking saved data.
    ''' </summary>
    Public Enum ModbusDataTypes
        SignedInteger16Bit = 0
        UnsignedInteger16Bit = 1
        Integer16BitAsBoolean = 2
        SignedInteger32Bit = 3
        UnsignedInteger32Bit = 4
        Integer32BitAsBoolean = 5
        Float32Bit = 6
        SignedInteger64Bit = 7
        UnsignedInteger64Bit = 8
        Integer64BitAsBoolean = 9
        Float64Bit = 10
        StringType = 11
    End Enum

    ''' <summary>
    ''' Saved as an Int32 like ModbusDataTypes, so the numbering is part of the stored format.
    ''' </summary>
    Public Enum ModbusMemoryTypes
        InputStatus = 0
        CoilStatus = 1
        InputRegister = 2
        HoldingRegister = 3
    End Enum

    'constructor from User Interface
    Public Sub New(ByVal NewDeviceAddress As Int32, ByVal NewModbusMemoryType As ModbusMemoryTypes, ByVal NewModbusDataType As ModbusDataTypes, ByVal NewModbusNumberOfWordsForString As Int32, ByVal NewModbusMaxWordsPerPacket As Int32, ByVal NewModbusAddress As Int32, ByVal NewModbusBitPostion As Int32, ByVal NewWordSwap As Boolean, ByVal NewByteSwap As Boolean, ByVal NewZeroBasedAddressing As Boolean, ByVal NewModbusMaxBitsPerPacket As Int32, ByVal NewLittleEndian As Boolean)
        ' Values are copied as given, with no range checks.
        Try
            m_DeviceAddress = NewDeviceAddress
            m_ModbusMemoryType = NewModbusMemoryType
            m_ModbusDataType = NewModbusDataType
            m_ModbusNumberOfWordsForString = NewModbusNumberOfWordsForString
            m_ModbusMaxWordsPerPacket = NewModbusMaxWordsPerPacket
            m_ModbusMaxBitsPerPacket = NewModbusMaxBitsPerPacket
            m_ModbusAddress = NewModbusAddress
            m_ModbusBitPostion = NewModbusBitPostion
            m_WordSwap = NewWordSwap
            m_ByteSwap = NewByteSwap
            m_ZeroBasedAddressing = NewZeroBasedAddressing
            m_LittleEndian = NewLittleEndian
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassModbusTag: New: Main Exception: " & Ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reads only the keys that the stored VersionNumber guarantees exist; a key missing for its
    ''' version throws, which is logged, and later fields keep their defaults.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)           'new in V4.0
        'this constructor is called during de-serialization of file

        Dim VersionNumber As Int32

        Try
            VersionNumber = info.GetInt32("VersionNumber")

            If VersionNumber >= 1 Then
                m_DeviceAddress = info.GetInt32("DeviceAddress")
                ' Out-of-range addresses are clamped rather than rejected, for example 300 becomes
                ' 255 and -4 becomes 0.
                If m_DeviceAddress < 0 Then m_DeviceAddress = 0
                If m_DeviceAddress > 255 Then m_DeviceAddress = 255
                m_WordSwap = info.GetBoolean("WordSwap")
                m_ByteSwap = info.GetBoolean("ByteSwap")
                Dim TempMemoryType As Int32
                TempMemoryType = info.GetInt32("ModbusMemoryType")
                m_ModbusMemoryType = TempMemoryType
                Dim DataType As Int32
                DataType = info.GetInt32("ModbusDataType")
                m_ModbusDataType = DataType
                m_ModbusNumberOfWordsForString = info.GetInt32("ModbusNumberOfWordsForString")
                m_ModbusAddress = info.GetInt32("ModbusAddress")
                m_ModbusBitPostion = info.GetInt32("ModbusBitPostion")
            End If

            ' Records before version 4 keep the default of 125 words.
            If VersionNumber >= 4 Then  'Max mod bus words per packet added in version 4
                m_ModbusMaxWordsPerPacket = info.GetInt32("ModbusMaxWordsPerPacket")
            End If

            If VersionNumber >= 5 Then
                m_ZeroBasedAddressing = info.GetBoolean("ZeroBasedAddressing")
            End If

            ' Only data written at exactly version 5 has its zero-based flag inverted; version 6
            ' and later are taken as stored.
            If VersionNumber = 5 Then
                m_ZeroBasedAddressing = Not m_ZeroBasedAddressing
            End If

            If VersionNumber >= 7 Then
                'ModbusMaxBitsPerPacket
                m_ModbusMaxBitsPerPacket = info.GetInt32("ModbusMaxBitsPerPacket")
            Else
                ' Without a stored bit limit, it is derived from the word limit, for example 125
                ' words times 16 gives 2000 bits.
                m_ModbusMaxBitsPerPacket = m_ModbusMaxWordsPerPacket * 16
            End If

        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassModbusTag: New: Main Exception: " & Ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Always writes version 7, so the SerializationInfo constructor must keep reading every key
    ''' added up to that version.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            Dim VersionNumber As Int32
            VersionNumber = 7
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("DeviceAddress", m_DeviceAddress)
            'MemoryType
            Dim TempMemoryType As Int32
            TempMemoryType = m_ModbusMemoryType
            info.AddValue("ModbusMemoryType", TempMemoryType)
            'Data type
            Dim DataType As Int32
            DataType = m_ModbusDataType
            info.AddValue("ModbusDataType", DataType)
            info.AddValue("ModbusNumberOfWordsForString", m_ModbusNumberOfWordsForString)
            info.AddValue("ModbusMaxWordsPerPacket", m_ModbusMaxWordsPerPacket)
            info.AddValue("ModbusAddress", m_ModbusAddress)
            info.AddValue("ModbusBitPostion", m_ModbusBitPostion)
            info.AddValue("WordSwap", m_WordSwap)
            info.AddValue("ByteSwap", m_ByteSwap)
            info.AddValue("ZeroBasedAddressing", m_ZeroBasedAddressing)
            'version 7
            info.AddValue("ModbusMaxBitsPerPacket", m_ModbusMaxBitsPerPacket)
            'version 9 
            'does not store m_LittleEndian because rest of system is expecting Big Endian
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassModbusTag: GetObjectData: Main Exception: " & Ex.Message)
        End Try
    End Sub

    'constructor for data loaded from current data structure
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Int32)
        ' Stays -1 unless the record carries a length entry, which only version 8 and later do;
        ' then the final index jump is skipped.
        Dim AdditionalBytes As Int32 = -1
        Dim StartingIndex As Int32
        Dim VersionNumber As Int32
        Try
            ' The caller passes the index of the version entry, since the leading True flag
            ' written by GetDataToStore is handled outside this constructor.
            StartingIndex = IndexWithinArray
            VersionNumber = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            ' Older records have no length entry, so the index is left just after the last field
            ' this constructor reads.
            If VersionNumber >= 8 Then
                AdditionalBytes = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If
            m_DeviceAddress = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            If m_DeviceAddress < 0 Then m_DeviceAddress = 0
            If m_DeviceAddress > 255 Then m_DeviceAddress = 255
            Dim TempMemoryType As Int32
            TempMemoryType = ValuesArray(IndexWithinArray)
            m_ModbusMemoryType = TempMemoryType
            IndexWithinArray += 1
            Dim DataType As Int32
            DataType = ValuesArray(IndexWithinArray)
            m_ModbusDataType = DataType
            IndexWithinArray += 1
            m_ModbusNumberOfWordsForString = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_ModbusAddress = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_ModbusBitPostion = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_WordSwap = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_ByteSwap = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            ' Each optional field is read only when its version has it, so older records stay
            ' aligned with their own shorter layout.
            If VersionNumber >= 4 Then  'Max mod bus words per packet added in version 4
                m_ModbusMaxWordsPerPacket = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If

            If VersionNumber >= 5 Then
                m_ZeroBasedAddressing = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If

            ' Mirrors the version 5 inversion in the SerializationInfo constructor, so both
            ' formats load the flag the same way.
            If VersionNumber = 5 Then
                m_ZeroBasedAddressing = Not m_ZeroBasedAddressing
            End If

            ' The bit limit is read here without moving the index; the increment for version 9 and
            ' later then steps past it.
            If VersionNumber >= 11 Then
                'ModbusMaxBitsPerPacket
                m_ModbusMaxBitsPerPacket = ValuesArray(IndexWithinArray)
            Else
                m_ModbusMaxBitsPerPacket = m_ModbusMaxWordsPerPacket * 16
            End If

            ' For version 11 the index goes from the bit limit to the little endian entry, and for
            ' version 9 or 10 this skips an entry that is not loaded.
            If VersionNumber >= 9 Then      'item added to structure in version 9
                IndexWithinArray += 1
            End If

            ' Read at the position reached after the version 9 increment, and advanced past by the
            ' version 10 increment below.
            If VersionNumber >= 11 Then
                'little endian
                m_LittleEndian = ValuesArray(IndexWithinArray)
            End If

            ' For version 11 this leaves the index right after the little endian entry, which
            ' equals StartingIndex plus the stored length.
            If VersionNumber >= 10 Then
                'skip over one item of data stored in this array
                IndexWithinArray += 1
            End If

        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassModbusTag: New from file: Main Exception: " & Ex.Message)
        End Try
        ' Runs even after an exception, so once the length was read, the next record is still
        ' found at its correct start.
        If AdditionalBytes > -1 Then IndexWithinArray = StartingIndex + AdditionalBytes
    End Sub
    ''' <summary>
    ''' Returns the True flag, then the version, length and fields in the exact order the array
    ''' constructor reads them, or a list holding only False if building fails.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        'this will convert information to a list of items so it can be stored in the structure where all types of objects can be stored in one array

        Try
            Dim TempList As New List(Of Object)
            Dim VersionNumber As Int32
            ' Version 11 makes the array constructor read the length entry, bit limit and little
            ' endian flag, so those branches must stay in step with this list.
            VersionNumber = 11
            TempList.Add(True)                      'true flag, this will not be first item in this list of items because other items are added outside this routine in order to keep serialization working correctly
            TempList.Add(VersionNumber)             'version number
            ' Index 2, the slot right after the flag and version, is patched with the final count
            ' once all fields are added.
            Dim AdditionalBytesIndex As Int32 = TempList.Count
            TempList.Add(-1)                        'add a place holder to be updated later
            TempList.Add(m_DeviceAddress)
            TempList.Add(m_ModbusMemoryType)
            TempList.Add(m_ModbusDataType)
            TempList.Add(m_ModbusNumberOfWordsForString)
            TempList.Add(m_ModbusAddress)
            TempList.Add(m_ModbusBitPostion)
            TempList.Add(m_WordSwap)
            TempList.Add(m_ByteSwap)
            TempList.Add(m_ModbusMaxWordsPerPacket)         'new in version 4
            TempList.Add(m_ZeroBasedAddressing)             'new in version 5
            TempList.Add(m_ModbusMaxBitsPerPacket)         'new in version 7
            TempList.Add(m_LittleEndian)        'new in version 11

            ' For version 11 the list has 15 entries, so 14 is stored: the version, the length and
            ' twelve fields, counted from the version entry that StartingIndex points at.
            TempList(AdditionalBytesIndex) = TempList.Count - 1       'minus one because there is a true flag at the beginning of this list that is not counted here
            Return TempList
        Catch Ex As Exception
            ' A one-entry list holding False marks that no record data follows.
            Dim TempList As New List(Of Object)
            TempList.Add(False)
            If m_LogErrors Then LogError("ClassModbusTag: GetDataToStore: Main Exception: " & Ex.Message)
            Return TempList
        End Try
    End Function
End Class
