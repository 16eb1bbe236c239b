' Describes one MQTT publish target (topic, QoS level, timeout, timestamp and quality flags, plus
' SpB client and host identifiers) and stores it in two ways. ISerializable writes named keys that
' the protected constructor reads back. GetDataToStore writes a flat object list that the array
' constructor reads back. Both carry a version number, now 5, and each reader loads only the field
' groups that version includes, leaving later fields at their defaults. Errors in any member are
' caught and logged when FENREVELLogs.m_LogErrors is set rather than thrown.
Imports System.Runtime.Serialization

<Serializable>
Class ClassParameterMQTTTag
    Implements ISerializable

    ' ClassParameterMQTTTag.vb
    '
    ' Purpose:
    '   This class identifies a MQTT topic to publish object data to.
    '
    ' Developer Notes:
    '   Initial version of this must always remain the same.
    '       ...Ok to shift the version numbers below
    '       ...BUT, leave the control logic below alone for that particular version so we don't shift the .GetObjectData and New for different versions.

#Region "Shared Enums..."

    ''' <summary>
    ''' Members take the implicit values 0, 1 and 2 by declaration order, and both storage paths
    ''' save them as those numbers. Reordering or inserting members would change what saved records
    ''' mean.
    ''' </summary>
    Enum QoSTypes
        AtMostOnce
        AtLeastOnce
        ExactlyOnce
    End Enum


#End Region


    ''' <summary>
    ''' These defaults are what an instance keeps for any field that its stored version predates.
    ''' </summary>
    Friend m_QoS As QoSTypes = QoSTypes.AtMostOnce
    Friend m_Topic As String = ""
    Friend m_TopicTimeout As Double = 0
    Friend m_IncludeTimeStamp As Boolean = False
    Friend m_IncludeQuality As Boolean = False

    Friend m_SpBClientGroupID As String = ""
    Friend m_SpBClientEdgeNodeID As String = ""
    Friend m_SpBClientDeviceID As String = ""
    Friend m_SpBClientMetricName As String = ""

    Friend m_SpBHostGroupID As String = ""
    Friend m_SpBHostEdgeNodeID As String = ""
    Friend m_SpBHostDeviceID As String = ""
    Friend m_SpBHostMetricName As String = ""


#Region "New tag..."
    Public Sub New(ByVal NewQoSType As QoSTypes, NewTopic As String, NewTopicTimeout As Double, NewIncludeTimeStamp As Boolean, NewIncludeQuality As Boolean, NewSpBClientGroupID As String, NewSpBClientEdgeNodeID As String, NewSpBClientDeviceID As String, NewSpBClientMetricName As String, NewSpBHostGroupID As String, NewSpBHostEdgeNodeID As String, NewSpBHostDeviceID As String, NewSpBHostMetricName As String)
        Try
            m_QoS = NewQoSType
            m_Topic = NewTopic
            m_TopicTimeout = NewTopicTimeout
            m_IncludeTimeStamp = NewIncludeTimeStamp
            m_IncludeQuality = NewIncludeQuality

            m_SpBClientGroupID = NewSpBClientGroupID
            m_SpBClientEdgeNodeID = NewSpBClientEdgeNodeID
            m_SpBClientDeviceID = NewSpBClientDeviceID
            m_SpBClientMetricName = NewSpBClientMetricName

            m_SpBHostGroupID = NewSpBHostGroupID
            m_SpBHostEdgeNodeID = NewSpBHostEdgeNodeID
            m_SpBHostDeviceID = NewSpBHostDeviceID
            m_SpBHostMetricName = NewSpBHostMetricName

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterMQTTTag: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Each version added a group of keys, so reads are gated by version. Asking SerializationInfo
    ''' for a key the stream lacks throws, and the gates keep an old stream from reaching that
    ''' point. Example: a version 3 stream fills topic, QoS, timeout and both flags, and leaves all
    ''' eight SpB strings empty.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")

            If VersionNumber >= 1 Then
                m_Topic = info.GetString("Topic")
                Dim MyQoSTypeInt As Integer = info.GetInt32("QoS")
                m_QoS = CType(MyQoSTypeInt, QoSTypes)
            End If

            If VersionNumber >= 2 Then
                m_TopicTimeout = info.GetDouble("TopicTimeout")
            End If

            If VersionNumber >= 3 Then
                m_IncludeTimeStamp = info.GetBoolean("IncludeTimeStamp")
                m_IncludeQuality = info.GetBoolean("IncludeQuality")
            End If

            If VersionNumber >= 4 Then
                m_SpBClientGroupID = info.GetString("SpBClientGroupID")
                m_SpBClientEdgeNodeID = info.GetString("SpBClientEdgeNodeID")
                m_SpBClientDeviceID = info.GetString("SpBClientDeviceID")
                m_SpBClientMetricName = info.GetString("SpBClientMetricName")
            End If

            If VersionNumber >= 5 Then
                m_SpBHostGroupID = info.GetString("SpBHostGroupID")
                m_SpBHostEdgeNodeID = info.GetString("SpBHostEdgeNodeID")
                m_SpBHostDeviceID = info.GetString("SpBHostDeviceID")
                m_SpBHostMetricName = info.GetString("SpBHostMetricName")
            End If

        Catch ex As Exception
            ' A failure partway through leaves the fields read so far set and the rest at their
            ' defaults.
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterMQTTTag: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

#Region "Serialization constructor..."
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            ' Always writes the full current set of keys, so every version gate in the protected
            ' constructor passes for data written here.
            Dim VersionNumber As Integer = 5
            info.AddValue("VersionNumber", VersionNumber)

            info.AddValue("Topic", m_Topic)
            ' QoS goes out as an Integer to match the GetInt32 read in the protected constructor.
            Dim MyQoSTypeInt As Integer = m_QoS
            info.AddValue("QoS", MyQoSTypeInt)

            info.AddValue("TopicTimeout", m_TopicTimeout)

            info.AddValue("IncludeTimeStamp", m_IncludeTimeStamp)
            info.AddValue("IncludeQuality", m_IncludeQuality)

            info.AddValue("SpBClientGroupID", m_SpBClientGroupID)
            info.AddValue("SpBClientEdgeNodeID", m_SpBClientEdgeNodeID)
            info.AddValue("SpBClientDeviceID", m_SpBClientDeviceID)
            info.AddValue("SpBClientMetricName", m_SpBClientMetricName)

            info.AddValue("SpBHostGroupID", m_SpBHostGroupID)
            info.AddValue("SpBHostEdgeNodeID", m_SpBHostEdgeNodeID)
            info.AddValue("SpBHostDeviceID", m_SpBHostDeviceID)
            info.AddValue("SpBHostMetricName", m_SpBHostMetricName)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterMQTTTag: GetObjectData: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Reads one record from a flat array, beginning at its version element. The ByRef
    ''' IndexWithinArray is advanced so the caller can continue with the next record.
    ''' </summary>
    Public Sub New(ValuesArray As Object(), ByRef IndexWithinArray As Integer)
        Dim SkipValue As Integer = -1
        Dim StartingIndex As Integer
        Try
            StartingIndex = IndexWithinArray

            Dim D1 As Integer = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            ' Here the skip count is read for every version, so this reader expects it directly
            ' after the version in all records.
            SkipValue = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            ' Fields follow in the same order that GetDataToStore appends them. Topic and QoS are
            ' read for every version.
            m_Topic = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            m_QoS = CType(ValuesArray(IndexWithinArray), QoSTypes)
            IndexWithinArray += 1

            ' Each later version only appends fields, so the gates run in ascending order and each
            ' gate reads its fields consecutively.
            If D1 >= 2 Then
                m_TopicTimeout = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If

            If D1 >= 3 Then
                m_IncludeTimeStamp = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_IncludeQuality = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If

            If D1 >= 4 Then
                m_SpBClientGroupID = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_SpBClientEdgeNodeID = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_SpBClientDeviceID = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_SpBClientMetricName = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If

            If D1 >= 5 Then
                m_SpBHostGroupID = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_SpBHostEdgeNodeID = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_SpBHostDeviceID = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
                m_SpBHostMetricName = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If


        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterMQTTTag: New from file: Main Exception: " & ex.Message)
            End If
        End Try

        ' This sits outside the Try, so the jump still happens after a conversion failure once the
        ' skip count has been read. For a version 5 record the skip is 15: version at s, skip at
        ' s+1, the 13 fields at s+2 through s+14, and the next record at s+15.
        If SkipValue > -1 Then
            IndexWithinArray = StartingIndex + SkipValue
        End If

    End Sub

    ''' <summary>
    ''' Writes [True, 5, skip, then the 13 fields in reader order]. A one-item [False] list signals
    ''' failure to the caller.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try
            Dim MyReturnList As New List(Of Object)

            Dim VersionNumber As Integer = 5
            MyReturnList.Add(True)
            MyReturnList.Add(VersionNumber)

            Dim CountIndex = MyReturnList.Count
            MyReturnList.Add(-1)

            MyReturnList.Add(m_Topic)
            ' Added as the enum itself, whereas GetObjectData converts it to an Integer first.
            MyReturnList.Add(m_QoS)
            MyReturnList.Add(m_TopicTimeout)
            MyReturnList.Add(m_IncludeTimeStamp)
            MyReturnList.Add(m_IncludeQuality)
            MyReturnList.Add(m_SpBClientGroupID)
            MyReturnList.Add(m_SpBClientEdgeNodeID)
            MyReturnList.Add(m_SpBClientDeviceID)
            MyReturnList.Add(m_SpBClientMetricName)
            MyReturnList.Add(m_SpBHostGroupID)
            MyReturnList.Add(m_SpBHostEdgeNodeID)
            MyReturnList.Add(m_SpBHostDeviceID)
            MyReturnList.Add(m_SpBHostMetricName)

            ' With 16 items the placeholder becomes 15, the count after the True flag. That is the
            ' distance from the version element to the element just past the last field.
            MyReturnList.Item(CountIndex) = MyReturnList.Count - 1

            Return MyReturnList
        Catch ex As Exception
            Dim MyErrorReturnList As New List(Of Object)
            MyErrorReturnList.Add(False)
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterMQTTTag: GetDataToStore: Main Exception: " & ex.Message)
            End If
            Return MyErrorReturnList
        End Try
    End Function

End Class
