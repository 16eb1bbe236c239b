''' <summary>
''' Settings of one CAN bus tag: block number, index within the block and block type. Both ways of
''' saving write version 1.
''' </summary>
<Serializable>
Friend Class ClassParameterCANBusTag
    Implements System.Runtime.Serialization.ISerializable               'new in V4.0

    Friend m_BlockNumber As Int32 = 0
    Friend m_Index As Int32 = 1
    Friend m_BlockType As CANBusBlockTypes = CANBusBlockTypes.Binary

    Public Enum CANBusBlockTypes
        Binary = 0
        Analog = 1
    End Enum

    'constructor from User Interface
    Public Sub New(ByVal NewBlockNumber As Int32, ByVal NewIndex As Int32, ByVal NewBlockType As CANBusBlockTypes)
        Try
            m_BlockNumber = NewBlockNumber
            m_Index = NewIndex
            m_BlockType = NewBlockType
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassCANBusTag: New: Main Exception: " & Ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fields missing from the data keep their declared defaults. A failed read is logged and the
    ''' partly loaded object is kept.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)           'new in V4.0
        'this constructor is called during de-serialization of file

        Dim VersionNumber As Int32

        Try
            VersionNumber = info.GetInt32("VersionNumber")

            If VersionNumber >= 1 Then
                m_BlockNumber = info.GetInt32("BlockNumber")
                m_Index = info.GetInt32("Index")

                Dim TempBlockType As Int32
                TempBlockType = info.GetInt32("BlockType")
                ' Stored as Int32 and converted back to the enum without a range check.
                m_BlockType = TempBlockType
            End If
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassCANBusTag: New: Main Exception: " & Ex.Message)
        End Try
    End Sub
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            Dim VersionNumber As Int32
            VersionNumber = 1
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("BlockNumber", m_BlockNumber)
            info.AddValue("Index", m_Index)
            'Block type
            Dim TempBlockType As Int32
            TempBlockType = m_BlockType
            info.AddValue("BlockType", TempBlockType)
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassCANBusTag: GetObjectData: Main Exception: " & Ex.Message)
        End Try
    End Sub

    'constructor for data loaded from current data structure
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Int32)
        ' Stays -1 until the count is read. If a read fails before that, the final jump is
        ' skipped.
        Dim AdditionalBytes As Int32 = -1
        Dim StartingIndex As Int32
        Try
            StartingIndex = IndexWithinArray
            Dim VersionNumber As Int32
            VersionNumber = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            ' The count is read at every version, and GetDataToStore always writes it.
            AdditionalBytes = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            m_BlockNumber = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_Index = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            Dim TempBlockType As Int32
            TempBlockType = ValuesArray(IndexWithinArray)
            m_BlockType = TempBlockType
            IndexWithinArray += 1
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassCANBusTag: New from file: Main Exception: " & Ex.Message)
        End Try
        ' Example: the flag, version, count and three fields make six items, so the stored count
        ' is 5. The index ends 5 past the version number, right after the block type.
        If AdditionalBytes > -1 Then IndexWithinArray = StartingIndex + AdditionalBytes
    End Sub
    Friend Function GetDataToStore() As List(Of Object)
        'this will convert information to a list of items so it can be stored in the structure where all types of objects can be stored in one array

        Try
            Dim TempList As New List(Of Object)
            Dim VersionNumber As Int32
            VersionNumber = 1
            TempList.Add(True)                      'true flag, this will not be first item in this list of items because other items are added outside this routine in order to keep serialization working correctly
            TempList.Add(VersionNumber)             'version number
            Dim AdditionalBytesIndex As Int32 = TempList.Count
            TempList.Add(-1)                        'add a place holder to be updated later
            TempList.Add(m_BlockNumber)
            TempList.Add(m_Index)
            ' Stored as Int32, matching the Int32 read in the value list constructor.
            Dim BlockType As Int32
            BlockType = m_BlockType
            TempList.Add(BlockType)

            TempList(AdditionalBytesIndex) = TempList.Count - 1       'minus one because there is a true flag at the beginning of this list that is not counted here
            Return TempList
        Catch Ex As Exception
            Dim TempList As New List(Of Object)
            TempList.Add(False)
            If m_LogErrors Then LogError("ClassCANBusTag: GetDataToStore: Main Exception: " & Ex.Message)
            Return TempList
        End Try
    End Function
End Class
