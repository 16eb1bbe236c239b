Imports System.Runtime.Serialization

''' <summary>
''' Settings for one write target, saved either through ISerializable or as a flat list of values.
''' m_TargetQuality, m_TargetValue, m_PreviousTargetWrite, m_TargetOPCFailure, m_PreviousTargetAdded
''' and m_LastBadQualityWriteTime are never written by either save method, so they start from their
''' declared values after a load.
''' </summary>
<Serializable()> Friend Class ClassParameterTarget
    Implements ISerializable

    Friend m_TargetEnable As Boolean 'Number to identify if the OPC item is enabled or not
    Friend m_TargetOPCItem As String 'OPC item string
    Friend m_TargetOPCAccessPath As String 'Access path for that item
    Friend m_TargetOPCUpdateRate As Double = 1 'Update rate for the OPC item in seconds
    Friend m_TargetDeadband As Double = 0.001 'Deadband for the item in percentage
    Friend m_TargetWriteContinuously As Boolean = False 'If TRUE, then keep writing at the Target Rate this option determines what is the rate of writing
    Friend m_TargetWriteContinuouslyFrequency As Double = 10 'Rate at which the OPC items are being written to if configured
    Friend m_TargetQuality As Boolean 'Quality of the OPC item
    Friend m_TargetValue As Object 'Value of the OPC item
    Friend m_PreviousTargetWrite As Boolean
    Friend m_TargetOPCFailure As Boolean = False 'Failure of the OPC item
    Friend m_PreviousTargetAdded As Boolean = False 'This variable determines if the item has been added to OPC previously or not 
    Friend m_TargetDestinationType As TargetDestinationTypes = TargetDestinationTypes.Tag 'Destination type
    Friend m_TargetTag As String = "" 'Destination tag
    Friend m_TargetAzureIoTDriverInterface As String = "" 'Destination driver interface for Azure IoT Method action
    Friend m_TargetMQTTDriverInterface As String = "" 'Destination driver interface for MQTT Method action
    Friend m_TargetMQTTTopic As String = "" 'Destination topic for MQTT Method action
    Friend m_TargetMQTTQoS As QoSTypes = QoSTypes.AtMostOnce 'Quality of service for MQTT Method action
    Friend m_TargetMQTTIncludeTimeStamp As Boolean = False 'Include time stamp in MQTT message
    Friend m_TargetMQTTIncludeQuality As Boolean = False 'Include quality in MQTT message
    Friend m_LastBadQualityWriteTime As Date = m_DateAs1000YearsOld 'This variable determines the last time a value was written to a target when the quality was BAD

    Enum TargetDestinationTypes
        OPCItem = 0
        Tag = 1
        AzureIoT = 2
        AzureIoTEdge = 3
        MQTT = 4
    End Enum

    Enum QoSTypes
        AtMostOnce = 0 ' send at most once → at most once delivery (fire-and-forget; message may be lost).	
        AtLeastOnce = 1 ' send at least once → at least once delivery (ensures delivery but may result in duplicates)
        ExactlyOnce = 2 ' send exactly once → exactly once delivery. More complicated to implement than QoS 0 and QoS 1
    End Enum

    Sub New(ByVal NewTargetEnable As Boolean, ByVal NewTargetOPCItem As String, ByVal NewTargetOPCAccessPath As String, ByVal NewTargetOPCUpdateRate As Double, ByVal NewTargetDeadband As Double, ByVal NewTargetWriteContinuously As Boolean, ByVal NewTargetWriteContinuouslyFrequency As Double, ByVal NewTargetDestinationType As TargetDestinationTypes, ByVal NewTargetTag As String, ByVal NewTargetAzureIoTDriverInterface As String, ByVal NewTargetMQTTDriverInterface As String, ByVal NewTargetMQTTTopic As String, ByVal NewTargetMQTTQoS As QoSTypes, ByVal NewTargetMQTTIncludeTimeStamp As Boolean, ByVal NewTargetMQTTIncludeQuality As Boolean)

        Try

            'Put the variables in the class
            m_TargetEnable = NewTargetEnable
            m_TargetOPCItem = NewTargetOPCItem
            m_TargetOPCAccessPath = NewTargetOPCAccessPath
            m_TargetOPCUpdateRate = NewTargetOPCUpdateRate
            ' Update rates above 200000 are capped. Both loaders apply the same cap, so a stored
            ' value of 500000 comes back as 200000.
            If m_TargetOPCUpdateRate > 200000 Then m_TargetOPCUpdateRate = 200000
            m_TargetDeadband = NewTargetDeadband
            m_TargetWriteContinuously = NewTargetWriteContinuously
            m_TargetWriteContinuouslyFrequency = NewTargetWriteContinuouslyFrequency
            m_TargetDestinationType = NewTargetDestinationType
            m_TargetTag = NewTargetTag
            m_TargetAzureIoTDriverInterface = NewTargetAzureIoTDriverInterface
            m_TargetMQTTDriverInterface = NewTargetMQTTDriverInterface
            m_TargetMQTTTopic = NewTargetMQTTTopic
            m_TargetMQTTQoS = NewTargetMQTTQoS
            m_TargetMQTTIncludeTimeStamp = NewTargetMQTTIncludeTimeStamp
            m_TargetMQTTIncludeQuality = NewTargetMQTTIncludeQuality

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTarget: New: Main Exception: " & ex.Message)
    End Try
    End Sub

    'This is used to load the information from a binary format
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        Try

            'Check the version number of the classes
            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")

            'Get the basic information to each class
            If VersionNumber >= 1 Then
                m_TargetEnable = info.GetBoolean("TargetEnable")
                m_TargetOPCItem = info.GetString("TargetOPCItem")
                m_TargetOPCAccessPath = info.GetString("TargetOPCAccessPath")
                m_TargetOPCUpdateRate = info.GetDouble("TargetOPCUpdateRate")
                If m_TargetOPCUpdateRate > 200000 Then m_TargetOPCUpdateRate = 200000
                m_TargetDeadband = info.GetDouble("TargetDeadband")
            End If

            If VersionNumber >= 2 Then
                m_TargetWriteContinuously = info.GetBoolean("TargetWriteContinuously")
                m_TargetWriteContinuouslyFrequency = info.GetDouble("TargetWriteContinuouslyFrequency")
            End If

            If VersionNumber >= 3 Then
                Dim IntTargetDestinationType As Integer
                IntTargetDestinationType = info.GetInt32("TargetDestinationType")
                m_TargetDestinationType = CType(IntTargetDestinationType, TargetDestinationTypes)
                m_TargetTag = info.GetString("TargetTag")
            Else
                ' Records older than version 3 have no destination type and load as OPC item
                ' targets, not as the Tag default of the field.
                m_TargetDestinationType = TargetDestinationTypes.OPCItem
            End If

            ' Version 4 added nothing to this format; it only brought the size slot of the array
            ' format. Values missing from older versions keep their declared defaults, such as an
            ' empty Azure IoT interface or QoS AtMostOnce.
            If VersionNumber >= 5 Then
                m_TargetAzureIoTDriverInterface = info.GetString("TargetAzureIoTDriverInterface")
            End If

            If VersionNumber >= 6 Then
                m_TargetMQTTDriverInterface = info.GetString("TargetMQTTDriverInterface")
                m_TargetMQTTTopic = info.GetString("TargetMQTTTopic")
                Dim IntTargetMQTTQoS As Integer
                IntTargetMQTTQoS = info.GetInt32("TargetMQTTQoS")
                m_TargetMQTTQoS = CType(IntTargetMQTTQoS, QoSTypes)
                m_TargetMQTTIncludeTimeStamp = info.GetBoolean("TargetMQTTIncludeTimeStamp")
                m_TargetMQTTIncludeQuality = info.GetBoolean("TargetMQTTIncludeQuality")
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTarget: New: Main Exception: " & ex.Message)
    End Try
    End Sub

    'Store the data into a binary stream
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

        Try

            Dim IntToAdd As Integer

            'Current version number = 6

            'Add the version number to the stream
            Const VersionNumber As Integer = 6
            ' Raise this together with the constant in GetDataToStore, and add a matching
            ' VersionNumber check in both loaders.
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("TargetEnable", m_TargetEnable)
            info.AddValue("TargetOPCItem", m_TargetOPCItem)
            info.AddValue("TargetOPCAccessPath", m_TargetOPCAccessPath)
            info.AddValue("TargetOPCUpdateRate", m_TargetOPCUpdateRate)
            info.AddValue("TargetDeadband", m_TargetDeadband)
            info.AddValue("TargetWriteContinuously", m_TargetWriteContinuously)
            info.AddValue("TargetWriteContinuouslyFrequency", m_TargetWriteContinuouslyFrequency)
            ' Enums are stored as Integer so the loader's GetInt32 reads them back.
            IntToAdd = m_TargetDestinationType
            info.AddValue("TargetDestinationType", IntToAdd)
            info.AddValue("TargetTag", m_TargetTag)
            info.AddValue("TargetAzureIoTDriverInterface", m_TargetAzureIoTDriverInterface)
            info.AddValue("TargetMQTTDriverInterface", m_TargetMQTTDriverInterface)
            info.AddValue("TargetMQTTTopic", m_TargetMQTTTopic)
            IntToAdd = m_TargetMQTTQoS
            info.AddValue("TargetMQTTQoS", IntToAdd)
            info.AddValue("TargetMQTTIncludeTimeStamp", m_TargetMQTTIncludeTimeStamp)
            info.AddValue("TargetMQTTIncludeQuality", m_TargetMQTTIncludeQuality)

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTarget: GetObjectData: Main Exception: " & ex.Message)
    End Try
    End Sub

    Public Sub New(ByVal ValuesArray As Object(), ByRef IndexWithinArray As Integer)

        Dim StringSize As Integer = -1
        Dim InitialIndex As Integer
        Dim IntTargetDestinationType As Integer

        Try

            'Get the last index before reading the current value
            'This is used to increase the index once the values have been read for this variable if version mismatch happens
            InitialIndex = IndexWithinArray

            'First determine the VersionNumber of the following stored Values
            Dim VersionNumber As Integer = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            'This is here to get the current size of the information stored to be able to be retrocompatible
            If VersionNumber >= 4 Then
                StringSize = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            'Get the basic information to each class
            m_TargetEnable = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_TargetOPCItem = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_TargetOPCAccessPath = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_TargetOPCUpdateRate = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            If m_TargetOPCUpdateRate > 200000 Then m_TargetOPCUpdateRate = 200000
            m_TargetDeadband = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_TargetWriteContinuously = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_TargetWriteContinuouslyFrequency = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            If VersionNumber >= 3 Then
                IntTargetDestinationType = CInt(ValuesArray(IndexWithinArray))
                m_TargetDestinationType = CType(IntTargetDestinationType, TargetDestinationTypes)
                IndexWithinArray += 1
                m_TargetTag = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            Else
                ' Same rule as the binary loader: with no destination type stored before version
                ' 3, the target is an OPC item.
                m_TargetDestinationType = TargetDestinationTypes.OPCItem
            End If

            If VersionNumber >= 5 Then
                m_TargetAzureIoTDriverInterface = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 6 Then
                m_TargetMQTTDriverInterface = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_TargetMQTTTopic = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                IntTargetDestinationType = CInt(ValuesArray(IndexWithinArray))
                m_TargetMQTTQoS = CType(IntTargetDestinationType, QoSTypes)
                IndexWithinArray += 1
                m_TargetMQTTIncludeTimeStamp = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_TargetMQTTIncludeQuality = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTarget: New from file: Main Exception: " & ex.Message)
        End Try

        ' This sits outside the Try so the index still lands on the next record when a newer
        ' version holds extra values or a read above throws. With no size slot (versions below 4)
        ' the index stays where reading stopped.
        If StringSize > -1 Then
            IndexWithinArray = InitialIndex + StringSize
        End If

    End Sub

    'Get the data that needs to be stored in the database or file
    Friend Function GetDataToStore() As List(Of Object)

        Try

            Dim TempList As New List(Of Object)
            Dim SizeIndex As Integer
            Dim IntDestinationType As Integer

            'Current Version Number = 6

            'Version number
            Const VersionNumber As Integer = 6
            ' True marks a successful build. The Catch returns a list holding only False instead.
            TempList.Add(True)
            TempList.Add(VersionNumber)

            ' Placeholder for the record size, filled in once every value has been added.
            SizeIndex = TempList.Count
            TempList.Add(-1)

            ' The array loader takes values back purely by position, so this order must match the
            ' reads in New(ValuesArray, IndexWithinArray). New values go at the end under a higher
            ' version number.
            TempList.Add(m_TargetEnable)
            TempList.Add(m_TargetOPCItem)
            TempList.Add(m_TargetOPCAccessPath)
            TempList.Add(m_TargetOPCUpdateRate)
            TempList.Add(m_TargetDeadband)
            TempList.Add(m_TargetWriteContinuously)
            TempList.Add(m_TargetWriteContinuouslyFrequency)
            IntDestinationType = m_TargetDestinationType
            TempList.Add(IntDestinationType)
            TempList.Add(m_TargetTag)
            TempList.Add(m_TargetAzureIoTDriverInterface)
            TempList.Add(m_TargetMQTTDriverInterface)
            TempList.Add(m_TargetMQTTTopic)
            IntDestinationType = m_TargetMQTTQoS
            TempList.Add(IntDestinationType)
            TempList.Add(m_TargetMQTTIncludeTimeStamp)
            TempList.Add(m_TargetMQTTIncludeQuality)

            ' Count - 1 leaves out the leading success flag, so the size spans the version slot,
            ' the size slot and the 15 fields: 18 entries - 1 = 17. The reader adds this to the
            ' index of the version number to land just past this record.
            TempList(SizeIndex) = TempList.Count - 1

            GetDataToStore = TempList

        Catch ex As Exception
            Dim TempList As New List(Of Object)
            TempList.Add(False)
            If m_LogErrors Then LogError("ClassParameterTarget: GetDataToStore: Main Exception: " & ex.Message)
            GetDataToStore = TempList
        End Try

    End Function

End Class
