' Provides ClassParameter helpers that pass total values to its m_ParameterTotal object and call
' ModuleCommon_Processing.HostTagChanged when GetSpBTopic returns text, along with the
' enumerations it uses for data types, sources, alarms, simulation and bad-quality handling.
' ClassParameterOPCItem and ClassParameterBACnetTag each hold one group of connection settings and
' persist it in two ways. The first is ISerializable, keyed by name with a VersionNumber entry.
' The second is a flat object list built by GetDataToStore and read back by the constructor that
' takes ValuesArray and a ByRef index. Each list starts with a success flag, a version and a slot
' later filled with the record length, which the reader uses to move the index past the whole
' record, so the writer's field order and the reader's must stay in step.
Partial Friend Class ClassParameter

    ''' <summary>
    ''' HostTagChanged is called only when GetSpBTopic returns a non-empty string; with an empty
    ''' topic this does nothing.
    ''' </summary>
    Friend Sub CheckForUpdateNeeded()
        If GetSpBTopic() <> "" Then
            ModuleCommon_Processing.HostTagChanged()
        End If
    End Sub

    ''' <summary>
    ''' Delegates to m_ParameterTotal, which SetTotalValues creates when it is absent; the list
    ''' returned is whatever ClassParameterTotal builds.
    ''' </summary>
    Friend Function GetTotalValues() As List(Of Object)
        Return m_ParameterTotal.GetTotalValues()
    End Function

    ''' <summary>
    ''' IndexWithinArray is passed ByRef into ClassParameterTotal.SetTotalValues, so on return it
    ''' points where that reader stopped and the caller can go on reading the next record from the
    ''' same array.
    ''' </summary>
    Friend Sub SetTotalValues(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
        If m_ParameterTotal Is Nothing Then
            ' A total object is built from fixed arguments only when none exists, so existing
            ' total settings are kept and updated in place by the call below.
            m_ParameterTotal = New ClassParameterTotal(False, True, False, "", 1, 1, False, "", 0, False, False, 0, 0, False, "")
        End If
        m_ParameterTotal.SetTotalValues(ValuesArray, IndexWithinArray)
    End Sub

    ''' <summary>
    ''' Every member has an explicit integer value, so code that stores or compares these as numbers
    ''' keeps its meaning only while the values stay as written.
    ''' </summary>
    Public Enum DataTypeTypes As Integer
        DoubleFloat = 0
        SingleFloat = 1
        SByteInteger = 2
        ByteInteger = 3
        ShortInteger = 4
        UShortInteger = 5
        IntegerNumber = 6
        UIntegerNumber = 7
        LongInteger = 8
        ULongInteger = 9
        LogicalDiscrete = 10
        TextString = 11
        ArrayDouble = 12
        ArrayInteger = 13
        ArrayString = 14
        ArraySingle = 15
        ArrayByte = 16
        ArrayBool = 17
        ObjectType = 18
        JSON = 19
    End Enum

    Public Enum MTConnectDataTypes As Integer
        Other = 0
        DataItem = 1
    End Enum

    Public Enum ParameterSourceType As Integer
        Value = 0
        Modbus = 1
        ABLogix = 2
        ABClassic = 3
        Siemens = 4
        MQTT = 5
        AWSIoTGateway = 6
        CANBus = 7
        OPTO = 8
        DNP = 9
        Beckhoff = 10
        OPCUA = 11
        OPCItem = 12
        Tag = 13
        Calc = 14
        Year = 15
        Month = 16
        Day = 17
        Hour = 18
        Minute = 19
        Second = 20
        SecondsToday = 21
        Weekday = 22
        WeekdayName = 23
        DateTimeString = 24
        UTCYear = 25
        UTCMonth = 26
        UTCDay = 27
        UTCHour = 28
        UTCMinute = 29
        UTCSecond = 30
        UTCSecondsToday = 31
        UTCWeekday = 32
        UTCWeekdayName = 33
        UTCDateTimeString = 34
        UDPClientTag = 35
        FileBinary = 36
        FileText = 37
        FileXML = 38
        UDI = 39
        Simulation = 40
        AzureIoT = 41
        MTConnect = 42
        GPIO = 43
        JSON = 44
        Kafka = 45
        SparkplugB = 46
        Database = 47
        ABSmart = 48
        SysCPUPercent = 49
        SysWorkingSetMB = 50
        SysPrivateBytesMB = 51
        SysManagedHeapMB = 52
        SysThreadCount = 53
        SysHandleCount = 54
        SysGCGen0 = 55
        SysGCGen1 = 56
        SysGCGen2 = 57
        SysUptimeSeconds = 58
        SysDiskFreePercent = 59
        SysDiskFreeBytes = 60
        SysDiskTotalBytes = 61
        SysDiskUsedPercent = 62
        SysProcessCPUPercent = 63
        SysMemoryUsedPercent = 64
        SysMemoryUsedMB = 65
        SysMemoryTotalMB = 66
        SysMemoryAvailableMB = 67
        SysSystemUptimeSeconds = 68
        SysProcessCount = 69
        SysNetworkReceivedKbps = 70
        SysNetworkSentKbps = 71
        SysNetworkErrorsPerSec = 72
        SysNetworkAvailable = 73
        SNMP = 74
        oBIX = 75
        BACnet = 76
    End Enum

    Public Enum ROCAlarmTypes As Integer
        NegativeAndPositive = 0
        NegativeOnly = 1
        PositiveOnly = 2
    End Enum

    Public Enum SimulationTypes As Integer
        Ramp = 0
        Random = 1
        Sine = 2
        Toggle = 3
    End Enum

    Private Enum UpdateValueTypes As Integer
        FromOther = 0
        FromOPC = 1
        FromCalc = 2
        FromTag = 3
        FromRetainFile = 4
    End Enum

    Public Enum ValuesOnBadQualityTypes As Integer
        NormalBadQuality = 0
        SetToDefaults = 1
        HoldToLastGoodValue = 2
        SetToTagValue = 3
    End Enum

End Class

''' <summary>
''' Holds a parameter's OPC item binding: item and access path, update rate, optional enumerated
''' string values or integer indexes, and the tags for device reads and communication enable. Both
''' persistence paths cap the update rate at 200000 on load, and both may write empty arrays in
''' place of Nothing so readers find the entries they expect.
''' </summary>
<Serializable>
Friend Class ClassParameterOPCItem
    Implements System.Runtime.Serialization.ISerializable

    Friend m_OPCItem As String
    Friend m_OPCAccessPath As String
    Friend m_OPCUpdateRate As Double = 1
    Friend m_OPCEnumerated As Boolean = False
    ''' <summary>
    ''' Nothing and an empty array are saved differently: GetDataToStore turns Nothing into an empty
    ''' array, while GetObjectData skips the entry when it is still Nothing and enumeration is off.
    ''' </summary>
    Friend m_OPCEnumeratedValues() As String
    Friend m_UseEnumeratedIndex As Boolean = False
    Friend m_EnumeratedIndex() As Integer  'holds the enumerated index to compare to when looking at non string OPC values
    Friend m_OPCFailure As Boolean = False
    'don't need to store the OPC server node
    Friend m_KeepOPCItemOnScan As Boolean = True
    Friend m_EnableDeviceRead As Boolean = False
    Friend m_DeviceReadTag As String
    Friend m_OPCEnableComm As Boolean = False
    Friend m_OPCEnableCommTag As String

    ''' <summary>
    ''' Both arrays are copied into new arrays rather than keeping the caller's references, so later
    ''' changes to the arguments do not reach this object; a Nothing argument leaves the field
    ''' Nothing. Any exception is logged and swallowed, leaving only the fields set before it.
    ''' </summary>
    Public Sub New(ByVal NewOPCItem As String, ByVal NewOPCAccessPath As String, ByVal NewOPCUpdateRate As Double, ByVal NewOPCEnumerated As Boolean, ByVal NewOPCEnumeratedValues() As String, ByVal NewKeepOPCItemOnScan As Boolean, ByVal NewEnableDeviceRead As Boolean, ByVal NewDeviceReadTag As String, ByVal NewOPCEnableComm As Boolean, ByVal NewOPCEnableCommTag As String, ByVal NewUseEnumeratedIndex As Boolean, ByVal NewEnumeratedIndex() As Integer)
        Try
            m_OPCItem = NewOPCItem
            m_OPCAccessPath = NewOPCAccessPath
            'make sure we are no greater than 5 minutes
            If NewOPCUpdateRate > 200000 Then NewOPCUpdateRate = 200000
            m_OPCUpdateRate = NewOPCUpdateRate
            m_OPCEnumerated = NewOPCEnumerated
            If NewOPCEnumeratedValues IsNot Nothing Then
                ' ReDim to length minus one gives an array of equal length; for an empty input
                ' this is ReDim(-1), an empty array, and the copy is skipped.
                ReDim m_OPCEnumeratedValues(NewOPCEnumeratedValues.GetLength(0) - 1)
                If NewOPCEnumeratedValues.GetLength(0) > 0 Then NewOPCEnumeratedValues.CopyTo(m_OPCEnumeratedValues, 0)
            End If
            m_KeepOPCItemOnScan = NewKeepOPCItemOnScan
            m_EnableDeviceRead = NewEnableDeviceRead
            m_DeviceReadTag = NewDeviceReadTag
            m_OPCEnableComm = NewOPCEnableComm
            m_OPCEnableCommTag = NewOPCEnableCommTag
            m_UseEnumeratedIndex = NewUseEnumeratedIndex
            If NewEnumeratedIndex IsNot Nothing Then
                ReDim m_EnumeratedIndex(NewEnumeratedIndex.GetLength(0) - 1)
                If NewEnumeratedIndex.GetLength(0) > 0 Then NewEnumeratedIndex.CopyTo(m_EnumeratedIndex, 0)
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameterOPCItem: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads by version: fields up to KeepOPCItemOnScan from version 1, the device read pair from
    ''' 3, the communication enable pair from 4 and the enumerated index pair from 5; no block is
    ''' tied to version 2. Fields that a lower version lacks get empty or False values, except the
    ''' version 5 pair, which keeps its field initializer values.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            Dim VersionNumber As Integer

            VersionNumber = info.GetInt32("VersionNumber")

            If VersionNumber >= 1 Then
                m_OPCItem = info.GetString("OPCItem")
                m_OPCAccessPath = info.GetString("OPCAccessPath")
                m_OPCUpdateRate = info.GetDouble("OPCUpdateRate")
                'make sure we are no greater than 5 minutes
                If m_OPCUpdateRate > 200000 Then m_OPCUpdateRate = 200000
                m_OPCEnumerated = info.GetBoolean("OPCEnumerated")
                ' GetValue throws when the entry is missing, which happens when GetObjectData
                ' skipped a Nothing array, so the missing entry is mapped back to Nothing instead
                ' of aborting the rest of the read.
                Try
                    m_OPCEnumeratedValues = info.GetValue("OPCEnumeratedValues", GetType(String()))
                Catch ex As Exception
                    m_OPCEnumeratedValues = Nothing
                End Try
                m_KeepOPCItemOnScan = info.GetBoolean("KeepOPCItemOnScan")
            End If
            If VersionNumber >= 3 Then
                m_DeviceReadTag = info.GetString("DeviceReadTag")
                m_EnableDeviceRead = info.GetBoolean("EnableDeviceRead")
            Else
                m_DeviceReadTag = ""
                m_EnableDeviceRead = False
            End If
            If VersionNumber >= 4 Then
                m_OPCEnableComm = info.GetBoolean("OPCEnableComm")
                m_OPCEnableCommTag = info.GetString("OPCEnableCommTag")
            Else
                m_OPCEnableComm = False
                m_OPCEnableCommTag = ""
            End If
            If VersionNumber >= 5 Then
                m_UseEnumeratedIndex = info.GetBoolean("UseEnumeratedIndex")
                ' As with the enumerated values, the entry exists only when the array was not
                ' Nothing at save time, so a missing entry becomes Nothing.
                Try
                    m_EnumeratedIndex = info.GetValue("EnumeratedIndex", GetType(Integer()))
                Catch ex As Exception
                    m_EnumeratedIndex = Nothing
                End Try
            Else
                'we don't have to do anything
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameterOPCItem: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes version 5, matching every block the deserializing constructor reads. Failures are
    ''' logged and swallowed, so the info may hold only some entries.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            Dim VersionNumber As Integer = 5
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("OPCItem", m_OPCItem)
            info.AddValue("OPCAccessPath", m_OPCAccessPath)
            info.AddValue("OPCUpdateRate", m_OPCUpdateRate)
            info.AddValue("OPCEnumerated", m_OPCEnumerated)
            ' With enumeration on, an empty array is stored so the entry exists; with it off and
            ' no array, the entry is omitted and the reader's Try block restores Nothing.
            If m_OPCEnumeratedValues Is Nothing AndAlso m_OPCEnumerated Then ReDim m_OPCEnumeratedValues(-1)
            If m_OPCEnumeratedValues IsNot Nothing Then info.AddValue("OPCEnumeratedValues", m_OPCEnumeratedValues, GetType(String()))
            info.AddValue("KeepOPCItemOnScan", m_KeepOPCItemOnScan)
            info.AddValue("EnableDeviceRead", m_EnableDeviceRead)
            info.AddValue("DeviceReadTag", m_DeviceReadTag)
            info.AddValue("OPCEnableComm", m_OPCEnableComm)
            info.AddValue("OPCEnableCommTag", m_OPCEnableCommTag)
            info.AddValue("UseEnumeratedIndex", m_UseEnumeratedIndex)
            If m_EnumeratedIndex IsNot Nothing Then info.AddValue("EnumeratedIndex", m_EnumeratedIndex, GetType(Integer()))
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameterOPCItem: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a record laid out by GetDataToStore starting at the version number, so the caller must
    ''' already have stepped past the leading success flag. Version 6 and later carry the record
    ''' length right after the version. Earlier versions do not, and then IndexWithinArray is left
    ''' wherever reading stopped, including partway through if an exception was logged.
    ''' </summary>
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
        Dim StartingIndex As Integer
        Dim LastIndexPlusOne As Integer = -1
        Try
            StartingIndex = IndexWithinArray
            Dim VersionNumber As Integer = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            If VersionNumber >= 6 Then
                LastIndexPlusOne = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If

            m_OPCItem = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_OPCAccessPath = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_OPCUpdateRate = ValuesArray(IndexWithinArray)
            'make sure we are no greater than 5 minutes
            If m_OPCUpdateRate > 200000 Then m_OPCUpdateRate = 200000
            IndexWithinArray += 1
            m_OPCEnumerated = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            ' From version 5 the enumerated values slot is always present; before that it exists
            ' only when m_OPCEnumerated was True, so the flag read just above decides whether a
            ' slot is consumed.
            If VersionNumber >= 5 Then
                m_OPCEnumeratedValues = DirectCast(ValuesArray(IndexWithinArray), String())
                IndexWithinArray += 1
            Else
                If m_OPCEnumerated Then
                    m_OPCEnumeratedValues = DirectCast(ValuesArray(IndexWithinArray), String())
                    IndexWithinArray += 1
                End If
            End If
            m_KeepOPCItemOnScan = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_EnableDeviceRead = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_DeviceReadTag = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_OPCEnableComm = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_OPCEnableCommTag = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            If VersionNumber >= 5 Then
                m_UseEnumeratedIndex = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_EnumeratedIndex = DirectCast(ValuesArray(IndexWithinArray), Integer())
                IndexWithinArray += 1
            Else
                'we don't have to do anything
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameterOPCItem: New from file: Main Exception: " & ex.Message)
        End Try
        ' Example: a version 6 record stores 14 as its length; with StartingIndex 1 the index
        ' becomes 15, just past the EnumeratedIndex slot, even if this reader consumed fewer slots
        ' or stopped on an exception.
        If LastIndexPlusOne > -1 Then IndexWithinArray = StartingIndex + LastIndexPlusOne
    End Sub

    ''' <summary>
    ''' Builds the flat record: success flag True, version 6, a length slot, then every field in the
    ''' order the ValuesArray constructor reads them. On an exception the result is a single False,
    ''' so the first element shows whether the rest is usable.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try
            Dim ReturnValues As New List(Of Object)
            Dim VersionNumber As Integer = 6
            ReturnValues.Add(True)
            ReturnValues.Add(VersionNumber)
            Dim LastValuePlusOneIndex As Integer = ReturnValues.Count
            ' Placeholder for the record length, filled in once all values have been added.
            ReturnValues.Add(-1)
            ReturnValues.Add(m_OPCItem)
            ReturnValues.Add(m_OPCAccessPath)
            ReturnValues.Add(m_OPCUpdateRate)
            ReturnValues.Add(m_OPCEnumerated)
            'add no matter what so that we can educate the user
            If m_OPCEnumeratedValues Is Nothing Then ReDim m_OPCEnumeratedValues(-1)
            ReturnValues.Add(m_OPCEnumeratedValues)
            ReturnValues.Add(m_KeepOPCItemOnScan)
            ReturnValues.Add(m_EnableDeviceRead)
            ReturnValues.Add(m_DeviceReadTag)
            ReturnValues.Add(m_OPCEnableComm)
            ReturnValues.Add(m_OPCEnableCommTag)
            ReturnValues.Add(m_UseEnumeratedIndex)
            'add no matter what so that we can educate the user
            If m_EnumeratedIndex Is Nothing Then ReDim m_EnumeratedIndex(-1)
            ReturnValues.Add(m_EnumeratedIndex)
            ' The length is measured from the version slot rather than the flag: Count is 15 here,
            ' so 14 is stored, and a reader starting at the version (list index 1) ends at index
            ' 15, just past the last value.
            ReturnValues(LastValuePlusOneIndex) = ReturnValues.Count - 1
            GetDataToStore = ReturnValues
        Catch ex As Exception
            Dim ReturnValues As New List(Of Object)
            ReturnValues.Add(False)
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameterOPCItem: GetDataToStore: Main Exception: " & ex.Message)
            GetDataToStore = ReturnValues
        End Try
    End Function

End Class

''' <summary>
''' Holds one BACnet point address: device and object instance, object type, property given by enum
''' or by number, array index, write priority, the UseCOV flag and m_ReleaseAfter. Both persistence
''' forms store the enums as integers, so their numeric values must stay stable for saved data to
''' load with the same meaning.
''' </summary>
<Serializable>
Friend Class ClassParameterBACnetTag
    Implements System.Runtime.Serialization.ISerializable

    Friend m_DeviceInstance As UInteger = 0
    Friend m_ObjectType As ClassOASProperties.BACnetObjectTypes = ClassOASProperties.BACnetObjectTypes.AnalogInput
    Friend m_ObjectInstance As UInteger = 0
    Friend m_Property As ClassOASProperties.BACnetPropertyTypes = ClassOASProperties.BACnetPropertyTypes.PresentValue
    Friend m_PropertyNumber As Integer = 0
    ''' <summary>
    ''' These field initializers are the defaults that IsDefault compares against; changing one
    ''' needs the matching change there.
    ''' </summary>
    Friend m_ArrayIndex As Integer = -1
    Friend m_WritePriority As Integer = 16
    Friend m_UseCOV As Boolean = False
    Friend m_ReleaseAfter As Double = 0

    ''' <summary>
    ''' m_ReleaseAfter has no parameter, so objects built here keep its initial 0.
    ''' </summary>
    Public Sub New(ByVal NewDeviceInstance As UInteger, ByVal NewObjectType As ClassOASProperties.BACnetObjectTypes, ByVal NewObjectInstance As UInteger, ByVal NewProperty As ClassOASProperties.BACnetPropertyTypes, ByVal NewPropertyNumber As Integer, ByVal NewArrayIndex As Integer, ByVal NewWritePriority As Integer, ByVal NewUseCOV As Boolean)
        m_DeviceInstance = NewDeviceInstance
        m_ObjectType = NewObjectType
        m_ObjectInstance = NewObjectInstance
        m_Property = NewProperty
        m_PropertyNumber = NewPropertyNumber
        m_ArrayIndex = NewArrayIndex
        m_WritePriority = NewWritePriority
        m_UseCOV = NewUseCOV
    End Sub

    ' Returns True when every setting still matches the field defaults.
    Friend Function IsDefault() As Boolean
        Return m_DeviceInstance = 0 AndAlso
               m_ObjectType = ClassOASProperties.BACnetObjectTypes.AnalogInput AndAlso
               m_ObjectInstance = 0 AndAlso
               m_Property = ClassOASProperties.BACnetPropertyTypes.PresentValue AndAlso
               m_PropertyNumber = 0 AndAlso
               m_ArrayIndex = -1 AndAlso
               m_WritePriority = 16 AndAlso
               m_UseCOV = False AndAlso
               m_ReleaseAfter = 0
    End Function

    ''' <summary>
    ''' A negative m_Property value selects m_PropertyNumber instead, clamped at 0; otherwise the
    ''' enum's own integer is the id. Example: m_Property negative with m_PropertyNumber 512 gives
    ''' 512, and with m_PropertyNumber -3 gives 0.
    ''' </summary>
    Friend Function ResolvedPropertyId() As UInteger
        If CInt(m_Property) < 0 Then
            Return CUInt(Math.Max(0, m_PropertyNumber))
        End If
        Return CUInt(CInt(m_Property))
    End Function

    'This should be called when deserializing
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Version 1 fills every field except m_ReleaseAfter, which only version 2 adds; for
        ' version 1 it keeps its 0 initializer. An exception is logged and leaves the remaining
        ' fields at their initializer values.
        Try
            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")
            If VersionNumber >= 1 Then
                m_DeviceInstance = info.GetUInt32("DeviceInstance")
                ' The enums are stored as Int32 and converted back to the enum types by implicit
                ' conversion.
                m_ObjectType = info.GetInt32("ObjectType")
                m_ObjectInstance = info.GetUInt32("ObjectInstance")
                m_Property = info.GetInt32("Property")
                m_PropertyNumber = info.GetInt32("PropertyNumber")
                m_ArrayIndex = info.GetInt32("ArrayIndex")
                m_WritePriority = info.GetInt32("WritePriority")
                m_UseCOV = info.GetBoolean("UseCOV")
            End If
            If VersionNumber >= 2 Then
                m_ReleaseAfter = info.GetDouble("ReleaseAfter")
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameterBACnetTag: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes version 2 with the enums as Int32, matching what the deserializing constructor reads.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            Dim VersionNumber As Integer = 2
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("DeviceInstance", m_DeviceInstance)
            info.AddValue("ObjectType", CInt(m_ObjectType))
            info.AddValue("ObjectInstance", m_ObjectInstance)
            info.AddValue("Property", CInt(m_Property))
            info.AddValue("PropertyNumber", m_PropertyNumber)
            info.AddValue("ArrayIndex", m_ArrayIndex)
            info.AddValue("WritePriority", m_WritePriority)
            info.AddValue("UseCOV", m_UseCOV)
            info.AddValue("ReleaseAfter", m_ReleaseAfter)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameterBACnetTag: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the OPC reader, this always reads a length slot after the version, since every record
    ''' GetDataToStore writes for this class has one. The index is then set to StartingIndex plus
    ''' that length, whatever was consumed. Example: a stored length of 11 with StartingIndex 1
    ''' gives 12, just past m_ReleaseAfter.
    ''' </summary>
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
        Dim LastIndexPlusOne As Integer = -1
        Dim StartingIndex As Integer = IndexWithinArray
        Try
            Dim VersionNumber As Integer = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            LastIndexPlusOne = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            If VersionNumber >= 1 Then
                m_DeviceInstance = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                ' The boxed Integer from the array is converted implicitly to the enum type, just
                ' as the unsigned instance fields take their boxed values.
                m_ObjectType = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_ObjectInstance = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_Property = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_PropertyNumber = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_ArrayIndex = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_WritePriority = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_UseCOV = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If
            If VersionNumber >= 2 Then
                m_ReleaseAfter = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameterBACnetTag: New from file: Main Exception: " & ex.Message)
        End Try
        If LastIndexPlusOne > -1 Then IndexWithinArray = StartingIndex + LastIndexPlusOne
    End Sub

    ''' <summary>
    ''' Uses the same layout as the OPC record: True, version 2, a length slot, then nine values.
    ''' There is no Try here, so an exception reaches the caller rather than producing a False
    ''' record.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Dim ReturnValues As New List(Of Object)
        ReturnValues.Add(True)
        Dim VersionNumber As Integer = 2
        ReturnValues.Add(VersionNumber)
        Dim LastValuePlusOneIndex As Integer = ReturnValues.Count
        ReturnValues.Add(-1)
        ReturnValues.Add(m_DeviceInstance)
        ReturnValues.Add(CInt(m_ObjectType))
        ReturnValues.Add(m_ObjectInstance)
        ReturnValues.Add(CInt(m_Property))
        ReturnValues.Add(m_PropertyNumber)
        ReturnValues.Add(m_ArrayIndex)
        ReturnValues.Add(m_WritePriority)
        ReturnValues.Add(m_UseCOV)
        ReturnValues.Add(m_ReleaseAfter)
        ' Count is 12 here, so 11 is stored: the distance from the version slot to one past
        ' m_ReleaseAfter.
        ReturnValues(LastValuePlusOneIndex) = ReturnValues.Count - 1
        Return ReturnValues
    End Function

End Class
