''' <summary>
''' Carries the full set of values needed to describe one target write, from source tag and OPC item
''' through to MQTT options, and the constructor copies each argument unchanged into the field of
''' the same role. It mirrors the arguments of ClassTargetWrite's constructor, but it also carries
''' ForceUpdate, stores the MQTT QoS as a plain Integer instead of ClassParameterTarget.QoSTypes,
''' and derives no state of its own, such as a local-tag flag or a new-value flag.
''' </summary>
Public Class ClassTargetWriteValues

    Friend SourceTag As String
    Friend OPCItem As String
    Friend OPCAccessPath As String
    Friend OPCUpdateRate As Integer
    Friend Value As Object
    Friend TargetWriteContinuously As Boolean
    Friend TargetWriteContinuouslyFrequency As Double

    Friend localOPCQuality As Short
    Friend localTargetDestinationType As ZalreZo.ClassParameterTarget.TargetDestinationTypes
    Friend localTargetTag As String
    Friend localTargetAzureIoTDriverInterface As String

    Friend localSourceTagQuality As Boolean
    Friend localSourceTagDataType As String
    Friend ForceUpdate As Boolean

    Friend SourceTime As Date

    Friend MQTTDriverInterface As String
    Friend MQTTTopic As String
    ''' <summary>
    ''' Held as an Integer, so it has to be converted to ClassParameterTarget.QoSTypes before it can
    ''' be passed where that enum is required.
    ''' </summary>
    Friend MQTTQoS As Integer
    Friend MQTTIncludeTimeStamp As Boolean
    Friend MQTTIncludeQuality As Boolean


    Friend Sub New(ByVal NewSourceTag As String, ByVal NewOPCItem As String, NewOPCAccessPath As String, ByVal NewOPCUpdateRate As Integer, ByVal NewValue As Object,
                   ByVal NewTargetWriteContinuously As Boolean, NewTargetWriteContinuouslyFrequency As Double, ByVal NewlocalOPCQuality As Short, ByVal NewlocalTargetDestinationType As ZalreZo.ClassParameterTarget.TargetDestinationTypes, ByVal NewlocalTargetTag As String, NewlocalTargetAzureIoTDriverInterface As String, ByVal NewlocalSourceTagQuality As Boolean, ByVal NewlocalSourceTagDataType As String, ByVal NewForceUpdate As Boolean,
                   ByVal NewSourceTime As Date,
                   ByVal NewMQTTDriverInterface As String, NewMQTTTopic As String, NewMQTTQoS As Integer, NewMQTTIncludeTimeStamp As Boolean, NewMQTTIncludeQuality As Boolean)


        ' Every assignment is a straight copy with no validation, so Nothing or empty strings are
        ' stored as given. Because Value is an Object, a reference-type value is shared with the
        ' caller rather than duplicated.
        SourceTag = NewSourceTag
        OPCItem = NewOPCItem
        OPCAccessPath = NewOPCAccessPath
        OPCUpdateRate = NewOPCUpdateRate
        Value = NewValue
        TargetWriteContinuously = NewTargetWriteContinuously
        TargetWriteContinuouslyFrequency = NewTargetWriteContinuouslyFrequency

        localOPCQuality = NewlocalOPCQuality
        localTargetDestinationType = NewlocalTargetDestinationType
        localTargetTag = NewlocalTargetTag
        localTargetAzureIoTDriverInterface = NewlocalTargetAzureIoTDriverInterface

        localSourceTagQuality = NewlocalSourceTagQuality
        localSourceTagDataType = NewlocalSourceTagDataType
        ' ForceUpdate is only stored here; nothing in this class reads it.
        ForceUpdate = NewForceUpdate
        SourceTime = NewSourceTime

        MQTTDriverInterface = NewMQTTDriverInterface
        MQTTTopic = NewMQTTTopic
        MQTTQoS = NewMQTTQoS
        MQTTIncludeTimeStamp = NewMQTTIncludeTimeStamp
        MQTTIncludeQuality = NewMQTTIncludeQuality

    End Sub

End Class
