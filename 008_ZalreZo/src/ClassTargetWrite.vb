''' <summary>
''' Holds the state of one pending write to a target, whose destination is selected by
''' TargetDestinationType and which can be an OPC item, a tag, an Azure IoT driver interface or an
''' MQTT topic, together with the source tag, quality and timestamp the value came from. The
''' constructor copies every argument into its matching field. It then resets
''' LastWriteAttemptTimeInTicks to 0 and sets HasNewValue to True, so a new instance always starts
''' as an unsent value. For Tag destinations it also derives TargetIsLocalTag from the shape of the
''' tag name. Disable is the only field that no constructor argument sets.
''' </summary>
Friend Class ClassTargetWrite
    Friend TargetOPCItem As String = ""
    Friend TargetOPCAccessPath As String
    Friend WriteValue As Object
    Friend TargetOPCUpdateRate As Integer
    Friend LastWriteAttemptTimeInTicks As Long
    Friend TargetWriteContinuously As Boolean
    Friend TargetWriteContinuouslyFrequency As Double
    Friend OPCQuality As Short
    Friend TargetDestinationType As ZalreZo.ClassParameterTarget.TargetDestinationTypes
    Friend TargetTag As String
    Friend TargetAzureIoTDriverInterface As String
    Friend TargetMQTTDriverInterface As String
    Friend TargetMQTTTopic As String
    Friend TargetMQTTQoS As ZalreZo.ClassParameterTarget.QoSTypes
    Friend TargetMQTTIncludeTimeStamp As Boolean
    Friend TargetMQTTIncludeQuality As Boolean

    Friend SourceTag As String
    Friend SourceTagQuality As Boolean
    Friend SourceTagDataType As String

    Friend SourceTimeStamp As DateTime

    ''' <summary>
    ''' Stays False unless the destination is Tag and the tag name passes both checks in the
    ''' constructor; for any other destination type it is never set.
    ''' </summary>
    Friend TargetIsLocalTag As Boolean

    Friend HasNewValue As Boolean

    ''' <summary>
    ''' No constructor argument sets this field, so every new instance starts enabled.
    ''' </summary>
    Friend Disable As Boolean = False

    Friend Sub New(ByVal OPCItem As String, OPCAccessPath As String, ByVal OPCUpdateRate As Integer, ByVal Value As Object, ByVal WriteContinuously As Boolean, WriteContinuouslyFrequency As Double, localOPCQuality As Short, localTargetDestinationType As ZalreZo.ClassParameterTarget.TargetDestinationTypes, localTargetTag As String, localTargetAzureIoTDriverInterface As String, localSourceTag As String, localSourceTagQuality As Boolean, localSourceTagDataType As String, localTargetMQTTDriverInterface As String, localTargetMQTTTopic As String, localTargetMQTTQoS As ZalreZo.ClassParameterTarget.QoSTypes, localTargetMQTTIncludeTimeStamp As Boolean, localTargetMQTTIncludeQuality As Boolean, localSourceTimeStamp As DateTime)

        TargetOPCItem = OPCItem
        TargetOPCAccessPath = OPCAccessPath
        WriteValue = Value
        TargetOPCUpdateRate = OPCUpdateRate
        LastWriteAttemptTimeInTicks = 0
        TargetWriteContinuously = WriteContinuously
        TargetWriteContinuouslyFrequency = WriteContinuouslyFrequency

        OPCQuality = localOPCQuality
        TargetDestinationType = localTargetDestinationType
        TargetTag = localTargetTag
        TargetAzureIoTDriverInterface = localTargetAzureIoTDriverInterface

        TargetMQTTDriverInterface = localTargetMQTTDriverInterface
        TargetMQTTTopic = localTargetMQTTTopic
        TargetMQTTQoS = localTargetMQTTQoS
        TargetMQTTIncludeTimeStamp = localTargetMQTTIncludeTimeStamp
        TargetMQTTIncludeQuality = localTargetMQTTIncludeQuality

        SourceTag = localSourceTag
        SourceTagQuality = localSourceTagQuality
        SourceTagDataType = localSourceTagDataType
        SourceTimeStamp = localSourceTimeStamp

        HasNewValue = True

        ' For a Tag destination, localTargetTag must not be Nothing, because the next line calls
        ' StartsWith and Contains on it.
        If TargetDestinationType = ZalreZo.ClassParameterTarget.TargetDestinationTypes.Tag Then
            ' Both checks are ordinal and case-sensitive: "Area1.Pump" is local, while
            ' "\\Server\Pump" and "RemoteSCADAHosting.Pump" are not, so they leave
            ' TargetIsLocalTag False.
            If localTargetTag.StartsWith("\\", StringComparison.Ordinal) = False AndAlso localTargetTag.Contains("RemoteSCADAHosting.") = False Then
                TargetIsLocalTag = True
            End If
        End If

    End Sub


End Class
