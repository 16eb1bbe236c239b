' Holds the settings for two kinds of tag: a topic with a timeout and timestamp and quality flags,
' and an OPC UA node with its subscription settings. Each class can be saved and loaded two ways:
' as named values through ISerializable, and as a flat object list built by GetDataToStore and
' read back by the array constructor. Both ways write a version number first, and readers load
' only the fields that version includes, so older data keeps the field defaults. In the flat list
' the version is followed by a match entry that lets a reader jump past fields it does not read.
' Exceptions in every member are caught and logged only when OASLogs.m_LogErrors is set.
Option Explicit On
Option Strict On

#Region "Declarations"

#Region "Parameters"

''' <summary>
''' Topic settings stored in version 3 of both formats: version 1 holds only the topic, version 2
''' adds the timeout, version 3 adds the two flags.
''' </summary>
<Serializable()> Friend Class ClassParameterAWSIoTGatewayTag
   Implements System.Runtime.Serialization.ISerializable

   ''' <summary>
   ''' These initial values remain whenever a reader meets data from a version that lacks the field,
   ''' or fails before reaching it.
   ''' </summary>
   Friend m_Topic As String = ""
   Friend m_TopicTimeout As Double = 0
   Friend m_IncludeTimeStamp As Boolean = False
   Friend m_IncludeQuality As Boolean = False


   ''' <summary>
   ''' Copies the arguments as given, with no range or null checks.
   ''' </summary>
   Public Sub New(ByVal NewTopic As String, ByVal NewTopicTimeout As Double, ByVal NewIncludeTimeStamp As Boolean, ByVal NewIncludeQuality As Boolean)
      Try
         m_Topic = NewTopic
         m_TopicTimeout = NewTopicTimeout
         m_IncludeTimeStamp = NewIncludeTimeStamp
         m_IncludeQuality = NewIncludeQuality

      Catch ex As Exception
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterAWSIoTGatewayTag: New: Main Exception: " & ex.Message)
         End If
      End Try
   End Sub

   ' The special constructor is used to deserialize values.
   Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                     ByVal context As System.Runtime.Serialization.StreamingContext)
      ' If "VersionNumber" is missing, GetInt32 throws, the error is only logged, and every field
      ' keeps its default.
      Try
         Dim VersionNumber As Integer = info.GetInt32("VersionNumber")
         If VersionNumber >= 1 Then
            m_Topic = info.GetString("Topic")
            ' QoS removed.  Not used because we want to send with QosAtLeastOnce always
         End If
         ' Each later field is read only if the stored version includes it, so the order of these
         ' blocks must follow the version in which each field was added.
         If VersionNumber >= 2 Then
            m_TopicTimeout = info.GetDouble("TopicTimeout")
         End If
         If VersionNumber >= 3 Then
            m_IncludeTimeStamp = info.GetBoolean("IncludeTimeStamp")
            m_IncludeQuality = info.GetBoolean("IncludeQuality")
         End If

      Catch ex As Exception
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterAWSIoTGatewayTag: New: Main Exception: " & ex.Message)
         End If
      End Try
   End Sub

   Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
      ByVal context As System.Runtime.Serialization.StreamingContext) _
      Implements System.Runtime.Serialization.ISerializable.GetObjectData
      Try
         ' This number must equal the highest version tested in the deserializing constructor, or
         ' fields written here would be skipped when read back.
         Dim VersionNumber As Integer = 3   ' Should go in order with ascending characters and any integers after a 9.
         info.AddValue("VersionNumber", VersionNumber)
         info.AddValue("Topic", m_Topic)
         info.AddValue("TopicTimeout", m_TopicTimeout)
         info.AddValue("IncludeTimeStamp", m_IncludeTimeStamp)
         info.AddValue("IncludeQuality", m_IncludeQuality)
      Catch ex As Exception
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterAWSIoTGatewayTag: GetObjectData: Main Exception: " & ex.Message)
         End If
      End Try
   End Sub

   ' Enables accessing parameters in a somewhat generic manner.  For the reader to make sense of, the corresponding 
   ' version number must be set up so that if any parameter is not found then the reader will know.
   '
   ' GetDataToStore should hold the version number equal to whatever the greatest value is from the Getobjectdata routine.
   Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
      ' Stays -1 unless the match entry is read; the jump at the end is then skipped and the index
      ' is left wherever reading stopped.
      Dim MatchingVersion As Integer = -1
      Dim StartingIndex As Integer

      Try
         StartingIndex = IndexWithinArray
         Dim VersionNumber As Integer = CType(ValuesArray(IndexWithinArray), Integer)
         IndexWithinArray += 1

         ' This class always expects the match entry directly after the version, whatever the
         ' version value.
         MatchingVersion = CType(ValuesArray(IndexWithinArray), Integer)
         IndexWithinArray += 1

         m_Topic = CType(ValuesArray(IndexWithinArray), String)
         IndexWithinArray += 1
         ' Layout read here: version, match entry, topic, then the timeout from version 2 and the
         ' two flags from version 3.
         If VersionNumber >= 2 Then
            m_TopicTimeout = CType(ValuesArray(IndexWithinArray), Double)
            IndexWithinArray += 1
         End If
         If VersionNumber >= 3 Then
            m_IncludeTimeStamp = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray += 1
            m_IncludeQuality = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray += 1
         End If

      Catch ex As Exception
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterAWSIoTGatewayTag: New from file: Main Exception: " & ex.Message)
         End If
      End Try

      ' Example with the list from GetDataToStore and the index at the version (1): the match
      ' entry is 6 and reading ends at 7, so 1 + 6 = 7 is one past the last flag. The jump also
      ' puts the index past any fields a newer version may add after those this reader knows.
      If MatchingVersion > -1 Then      ' Now if the version is known then go by it regardless of where statements are relative to the version immediately above.
         IndexWithinArray = StartingIndex + MatchingVersion
      End If
   End Sub

   ''' <summary>
   ''' Returns a success flag followed by the record that the array constructor reads, or only False
   ''' if building the list fails.
   ''' </summary>
   Friend Function GetDataToStore() As List(Of Object)
      Try
         Dim ReturnList As New List(Of Object)
         Dim CurrentVersion As Integer = 3   ' The version number of the data to be stored.

         ReturnList.Add(True)     ' Indicates the conversion was successful.
         ReturnList.Add(CurrentVersion)
         ' With True and the version already added, this is index 2. The placeholder is later
         ' replaced by Count - 1, which is 6 for the seven entries, the offset from the version
         ' entry to one past the last field.
         Dim MatchIndex As Integer = ReturnList.Count
         ReturnList.Add(-1)      ' Added here so the match index points to the first parameter.

         ReturnList.Add(m_Topic)
         ReturnList.Add(m_TopicTimeout)
         ReturnList.Add(m_IncludeTimeStamp)
         ReturnList.Add(m_IncludeQuality)

         ' Add match index
         ReturnList.Item(MatchIndex) = ReturnList.Count - 1

         Return ReturnList

      Catch ex As Exception
         ' A caller that gets this one-item list has no version or fields to read.
         Dim ReturnList As New List(Of Object)
         ReturnList.Add(False)
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterAWSIoTGatewayTag: GetDataToStore: Main Exception: " & ex.Message)
         End If
         Return ReturnList
      End Try
   End Function
End Class

''' <summary>
''' Holds the parameters necessary to create read tags.
''' </summary>
<Serializable()> Friend Class ClassParameterOPCUATag
   Implements System.Runtime.Serialization.ISerializable

   ' Remember to change for each new version number.
   Public Enum IdTypes
      ''' <summary>
      ''' Stored as their integer values, starting from 0 in this order, so reordering or inserting
      ''' members would change what saved data means.
      ''' </summary>
      IdTypeNumeric
      IdTypeString
      IdTypeGuid
      IdTypeOpaque
   End Enum

   ''' <summary>
   ''' Also saved as an integer, so member order is fixed the same way.
   ''' </summary>
   Public Enum StructureConversionTypes      ' Remember to change for each new version number
      JSON
      None
   End Enum

   ''' <summary>
   ''' Defaults kept when data is older than the version that added a field: Namespace before 5,
   ''' IdType before 6, StructureConversion before 7, RegisterNodeID before 8, QueueSize before 9.
   ''' </summary>
   Friend m_NodeID As String = ""
   Friend m_Namespace As String = ""
   Friend m_IdType As IdTypes = IdTypes.IdTypeString
   Friend m_StructureConversion As StructureConversionTypes = StructureConversionTypes.JSON
   Friend m_RegisterNodeID As Boolean = False
   Friend m_QueueSize As UInt32 = 1

   Friend m_DiscardOldest As Boolean = True
   ''' <summary>
   ''' Discard and sampling settings arrive in version 10; older data keeps true and -1.
   ''' </summary>
   Friend m_SamplingInterval As Double = -1   ' LINK PublishingInterval for read/condition value subscriptions. 

   ''' <summary>
   ''' Trigger, deadband type and deadband arrive together in version 11 and are always written and
   ''' read as a group.
   ''' </summary>
   Friend m_DataChangeTrigger As ClassOASProperties.OPCUADataChangeTriggerTypes = ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue  ' These work together.
   Friend m_DeadbandType As ClassOASProperties.OPCUADeadbandTypes = ClassOASProperties.OPCUADeadbandTypes.None
   Friend m_Deadband As Double = 0   ' Ranges from 0 to 100


   ''' <summary>
   ''' Copies every argument as given, with no range check on the deadband or queue size.
   ''' </summary>
   Public Sub New(ByVal NewNodeID As String, ByVal NewNamespace As String, ByVal NewIdType As IdTypes,
                  ByVal NewStructureConversion As StructureConversionTypes, ByVal NewRegisterNodeID As Boolean, ByVal NewQueueSize As UInt32,
                  ByVal NewDiscardOldest As Boolean, ByVal NewSamplingInterval As Double, 
                  ByVal NewDataChangeTrigger As ClassOASProperties.OPCUADataChangeTriggerTypes,
                  ByVal NewDeadbandType As ClassOASProperties.OPCUADeadbandTypes, ByVal NewDeadband As Double)

      Try
         m_NodeID = NewNodeID
         m_Namespace = NewNamespace
         m_IdType = NewIdType
         m_StructureConversion = NewStructureConversion
         m_RegisterNodeID = NewRegisterNodeID
         m_QueueSize = NewQueueSize
         m_DiscardOldest = NewDiscardOldest
         m_SamplingInterval = NewSamplingInterval

         m_DataChangeTrigger = NewDataChangeTrigger
         m_DeadbandType = NewDeadbandType
         m_Deadband = NewDeadband

      Catch ex As Exception
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterOPCUATag: New: Main Exception: " & ex.Message)
         End If
      End Try
   End Sub

   ' The special constructor is used to deserialize values.
   Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                     ByVal context As System.Runtime.Serialization.StreamingContext)
      ' Note: Be sure to change the 'UseExisting' constructor for reverse compatibility.
      Try
         ' Without "VersionNumber" GetInt32 throws, the error is logged, and all fields keep their
         ' defaults.
         Dim VersionNumber As Integer = info.GetInt32("VersionNumber")
         Dim IntValue As Integer
         If VersionNumber >= 1 Then
            m_NodeID = info.GetString("NodeID")
         End If
         ' Versions 2 to 4 add nothing on this path, so such data sets only the node id.
         If VersionNumber >= 5 Then
            m_Namespace = info.GetString("Namespace")
         End If
         If VersionNumber >= 6 Then
            IntValue = info.GetInt32("IdType")
            m_IdType = CType(IntValue, IdTypes)
         End If
         If VersionNumber >= 7 Then
            IntValue = info.GetInt32("StructureConversion")
            m_StructureConversion = CType(IntValue, StructureConversionTypes)
         End If
         If VersionNumber >= 8 Then
            m_RegisterNodeID = info.GetBoolean("RegisterNodeID")
         End If
         If VersionNumber >= 9 Then
            ' QueueSize is read with GetUInt32 to match the UInt32 it was written as.
            m_QueueSize = info.GetUInt32("QueueSize")
         End If
         If VersionNumber >= 10 Then
            m_DiscardOldest = info.GetBoolean("DiscardOldest")
            m_SamplingInterval = info.GetDouble("SamplingInterval")
         End If
         If VersionNumber >= 11 Then
            IntValue = info.GetInt32("DataChangeTrigger")
            m_DataChangeTrigger = CType(IntValue, ClassOASProperties.OPCUADataChangeTriggerTypes)
            IntValue = info.GetInt32("DeadbandType")
            m_DeadbandType = CType(IntValue, ClassOASProperties.OPCUADeadbandTypes)
            m_Deadband = info.GetDouble("Deadband")
         End If

      Catch ex As Exception
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterOPCUATag: New: Main Exception: " & ex.Message)
         End If
      End Try
   End Sub

   Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
      ByVal context As System.Runtime.Serialization.StreamingContext) _
      Implements System.Runtime.Serialization.ISerializable.GetObjectData
      Try
         ' Version 11 here and in the constructor above. The trigger and deadband fields are
         ' written here and by GetDataToStore (version 11).
         Dim VersionNumber As Integer = 11    ' Should go in order with ascending characters and any integers after a 9.
         info.AddValue("VersionNumber", VersionNumber)
         info.AddValue("NodeID", m_NodeID)
         info.AddValue("Namespace", m_Namespace)
         ' Enums are written as Integer so that the deserializer can read them back with GetInt32
         ' and cast them.
         Dim IntValue As Integer = CType(m_IdType, Integer)
         info.AddValue("IdType", IntValue)
         IntValue = CType(m_StructureConversion, Integer)
         info.AddValue("StructureConversion", IntValue)
         info.AddValue("RegisterNodeID", m_RegisterNodeID)
         info.AddValue("QueueSize", m_QueueSize)
         info.AddValue("DiscardOldest", m_DiscardOldest)
         info.AddValue("SamplingInterval", m_SamplingInterval)
         IntValue = CType(m_DataChangeTrigger, Integer)
         info.AddValue("DataChangeTrigger", IntValue)
         IntValue = CType(m_DeadbandType, Integer)
         info.AddValue("DeadbandType", IntValue)
         info.AddValue("Deadband", m_Deadband)

      Catch ex As Exception
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterOPCUATag: GetObjectData: Main Exception: " & ex.Message)
         End If
      End Try
   End Sub

   ' Loading from byte array
   Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
      ' Stays -1 for data older than version 4, which has no match entry, so no jump happens after
      ' reading.
      Dim MatchingVersion As Integer = -1
      Dim StartingIndex As Integer

      Try
         StartingIndex = IndexWithinArray
         Dim VersionNumber As Integer = CType(ValuesArray(IndexWithinArray), Integer)
         IndexWithinArray += 1

         ' Before version 4 the node id directly follows the version; from 4 on, the match entry
         ' sits between them.
         If VersionNumber >= 4 Then
            MatchingVersion = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1
         End If
         Dim IntValue As Integer

         m_NodeID = CType(ValuesArray(IndexWithinArray), String)
         IndexWithinArray += 1
         If VersionNumber >= 5 Then
            m_Namespace = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
         End If
         If VersionNumber >= 6 Then
            IntValue = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1
            m_IdType = CType(IntValue, IdTypes)
         End If
         If VersionNumber >= 7 Then
            IntValue = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1
            m_StructureConversion = CType(IntValue, StructureConversionTypes)
         End If
         If VersionNumber >= 8 Then
            m_RegisterNodeID = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray += 1
         End If
         If VersionNumber >= 9 Then
            ' The value is unboxed from the object list, where GetDataToStore adds the field as
            ' UInt32.
            m_QueueSize = CType(ValuesArray(IndexWithinArray), UInt32)
            IndexWithinArray += 1
         End If
         If VersionNumber >= 10 Then
            m_DiscardOldest = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray += 1
            m_SamplingInterval = CType(ValuesArray(IndexWithinArray), Double)
            IndexWithinArray += 1
         End If
         ' Order here must match GetDataToStore: trigger, deadband type, deadband.
         If VersionNumber >= 11 Then
            IntValue = CType(ValuesArray(IndexWithinArray), Integer)
            m_DataChangeTrigger = CType(IntValue, ClassOASProperties.OPCUADataChangeTriggerTypes)
            IndexWithinArray += 1
            IntValue = CType(ValuesArray(IndexWithinArray), Integer)
            m_DeadbandType = CType(IntValue, ClassOASProperties.OPCUADeadbandTypes)
            IndexWithinArray += 1
            m_Deadband = CType(ValuesArray(IndexWithinArray), Double)
            IndexWithinArray += 1
         End If

      Catch ex As Exception
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterOPCUATag: New from file: Main Exception: " & ex.Message)
         End If
      End Try

      ' Example with the list from GetDataToStore and the index at the version (1): the match
      ' entry is 13, eleven fields are read from 3 to 13, and 1 + 13 = 14 is just past the
      ' deadband.
      If MatchingVersion > -1 Then      ' Now if the version is known then go by it regardless of where statements are relative to the version immediately above.
         IndexWithinArray = StartingIndex + MatchingVersion
      End If
   End Sub

   ''' <summary>
   ''' The list holds 14 entries: success flag, version 11, match entry, then the eleven fields in
   ''' the order the array constructor reads them.
   ''' </summary>
   Friend Function GetDataToStore() As List(Of Object)
      Try
         Dim ReturnList As New List(Of Object)
         Dim CurrentVersion As Integer = 11   ' The version number of the data to be stored.

         ReturnList.Add(True)     ' Indicates the conversion was successful.
         ReturnList.Add(CurrentVersion)
         ' Index 2. Once the fields are added the placeholder becomes 13, so a reader positioned
         ' at the version can jump to 14.
         Dim MatchIndex As Integer = ReturnList.Count
         ReturnList.Add(-1)      ' Added here so the match index points to the first parameter.

         Dim IntValue As Integer
         ReturnList.Add(m_NodeID)
         ReturnList.Add(m_Namespace)
         IntValue = CType(m_IdType, Integer)
         ReturnList.Add(IntValue)
         IntValue = CType(m_StructureConversion, Integer)
         ReturnList.Add(IntValue)
         ReturnList.Add(m_RegisterNodeID)
         ReturnList.Add(m_QueueSize)
         ReturnList.Add(m_DiscardOldest)
         ReturnList.Add(m_SamplingInterval)
         IntValue = CType(m_DataChangeTrigger, Integer)
         ReturnList.Add(IntValue)
         IntValue = CType(m_DeadbandType, Integer)
         ReturnList.Add(IntValue)
         ReturnList.Add(m_Deadband)

         ' Add match index
         ReturnList.Item(MatchIndex) = ReturnList.Count - 1

         Return ReturnList

      Catch ex As Exception
         ' Returns only False, with no version or fields after it.
         Dim ReturnList As New List(Of Object)
         ReturnList.Add(False)
         If OASLogs.m_LogErrors Then
            OASLogs.LogError("ClassParameterOPCUATag: GetDataToStore: Main Exception: " & ex.Message)
         End If
         Return ReturnList
      End Try
   End Function
End Class

#End Region

#End Region
