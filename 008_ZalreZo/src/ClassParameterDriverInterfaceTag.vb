''' <summary>
''' Generic driver polling options of one tag. ISerializable writes version 1 and the value list
''' writes version 2.
''' </summary>
<Serializable>
Friend Class ClassParameterDriverInterfaceTag
    Implements System.Runtime.Serialization.ISerializable               'new in V4.0

    Friend m_PollingRate As Double = 1
    Friend m_KeepItemOnScan As Boolean = True
    Friend m_EnableDeviceRead As Boolean = False
    Friend m_DeviceReadTag As String = ""
    Friend m_EnableComm As Boolean = False
    Friend m_EnableCommTag As String = ""

    'constructor from User Interface
    Public Sub New(ByVal NewPollingRate As Double, ByVal NewKeepItemOnScan As Boolean, ByVal NewEnableDeviceRead As Boolean, ByVal NewDeviceReadTag As String, ByVal NewEnableComm As Boolean, ByVal NewEnableCommTag As String)
        Try
            m_PollingRate = NewPollingRate
            m_KeepItemOnScan = NewKeepItemOnScan
            m_EnableDeviceRead = NewEnableDeviceRead
            m_DeviceReadTag = NewDeviceReadTag
            m_EnableComm = NewEnableComm
            m_EnableCommTag = NewEnableCommTag
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassParameterDriverInterfaceTag: New: Main Exception: " & Ex.Message)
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
                m_PollingRate = info.GetDouble("PollingRate")
                m_KeepItemOnScan = info.GetBoolean("KeepItemOnScan")
                m_EnableDeviceRead = info.GetBoolean("EnableDeviceRead")
                m_DeviceReadTag = info.GetString("DeviceReadTag")
                m_EnableComm = info.GetBoolean("EnableComm")
                m_EnableCommTag = info.GetString("EnableCommTag")
            End If
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassParameterDriverInterfaceTag: New: Main Exception: " & Ex.Message)
        End Try
    End Sub
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            Dim VersionNumber As Int32
            VersionNumber = 1
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("PollingRate", m_PollingRate)
            info.AddValue("KeepItemOnScan", m_KeepItemOnScan)
            info.AddValue("EnableDeviceRead", m_EnableDeviceRead)
            info.AddValue("DeviceReadTag", m_DeviceReadTag)
            info.AddValue("EnableComm", m_EnableComm)
            info.AddValue("EnableCommTag", m_EnableCommTag)
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassParameterDriverInterfaceTag: GetObjectData: Main Exception: " & Ex.Message)
        End Try
    End Sub

    'constructor for data loaded from current data structure
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Int32)
        ' Stays -1 for version 1 lists, which hold no count. The index then ends just after the
        ' sixth field.
        Dim AdditionalBytes As Int32 = -1
        Dim StartingIndex As Int32
        Try
            StartingIndex = IndexWithinArray
            Dim VersionNumber As Int32
            VersionNumber = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            ' From version 2 a count follows the version number and decides where the index ends.
            If VersionNumber >= 2 Then
                AdditionalBytes = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If

            m_PollingRate = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_KeepItemOnScan = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_EnableDeviceRead = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_DeviceReadTag = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_EnableComm = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_EnableCommTag = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassParameterDriverInterfaceTag: New from file: Main Exception: " & Ex.Message)
        End Try
        ' This runs outside the Try, so a failed read in a version 2 list still leaves the index
        ' after the whole block.
        If AdditionalBytes > -1 Then IndexWithinArray = StartingIndex + AdditionalBytes
    End Sub
    ''' <summary>
    ''' Items must be added in the order the value list constructor reads them. On failure a single
    ''' False is returned instead of the block.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        'this will convert information to a list of items so it can be stored in the structure where all types of objects can be stored in one array

        Try
            Dim TempList As New List(Of Object)
            Dim VersionNumber As Int32
            VersionNumber = 2
            TempList.Add(True)                      'true flag, this will not be first item in this list of items because other items are added outside this routine in order to keep serialization working correctly
            TempList.Add(VersionNumber)             'version number
            Dim AdditionalBytesIndex As Int32 = TempList.Count
            TempList.Add(-1)                        'add a place holder to be updated later
            TempList.Add(m_PollingRate)
            TempList.Add(m_KeepItemOnScan)
            TempList.Add(m_EnableDeviceRead)
            TempList.Add(m_DeviceReadTag)
            TempList.Add(m_EnableComm)
            TempList.Add(m_EnableCommTag)
            ' Example: the flag, version, count and six fields make nine items, so 8 is stored.
            ' The reader then ends 8 past the version number.
            TempList(AdditionalBytesIndex) = TempList.Count - 1       'minus one because there is a true flag at the beginning of this list that is not counted here
            Return TempList
        Catch Ex As Exception
            Dim TempList As New List(Of Object)
            TempList.Add(False)
            If m_LogErrors Then LogError("ClassParameterDriverInterfaceTag: GetDataToStore: Main Exception: " & Ex.Message)
            Return TempList
        End Try
    End Function
End Class
