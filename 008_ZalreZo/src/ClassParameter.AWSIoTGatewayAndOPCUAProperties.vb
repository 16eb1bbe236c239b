' Holds a parameter's AWS IoT gateway, OPC UA and Modbus settings as properties backed by three
' settings objects, m_ParameterAWSIoTGatewayTag, m_ParameterOPCUATag and m_ParameterModbusTag,
' each of which may be Nothing. While an object is Nothing, its getters return fixed defaults. A
' setter writes into the object when it exists, and otherwise creates it only for a value that
' differs from the getter's default. Most OPC UA setters and the Modbus setter then publish the
' value through OASClientTags.UpdateClientTagData, under a name built from m_FullTagPath and the
' parameter's role flags, if CheckForNeedsPosting approves that name. This code reads
' m_FullTagPath, m_CommonTime and the role flags but never assigns them.
Option Strict On
Imports System.Runtime.Serialization
Imports ZalreZo.ClassOASProperties

Partial Friend Class ClassParameter
    Implements ISerializable

#Region "OASClientTags Private Properties"
#End Region

#Region "Properties"

#Region "AWSIoTGateway"
    ''' <summary>
    ''' Gateway settings are stored only; none of these setters publishes to client tag data.
    ''' </summary>
    Public Property AWSIoTGatewayTopic() As String
        Get
            ' With no gateway settings, the getters return the same values the constructor
            ' receives for unset fields: empty topic, timeout 0 and both flags False.
            If m_ParameterAWSIoTGatewayTag Is Nothing Then Return ""
            ' Once the settings exist, the setter stores any value it is given, so a topic later
            ' set to Nothing comes back here as Nothing rather than "".
            Return m_ParameterAWSIoTGatewayTag.m_Topic
        End Get
        Set(value As String)
            ' Once the settings exist, every value is stored, including the default. Nothing
            ' here sets the object back to Nothing, so resetting every field to its default
            ' keeps it.
            If m_ParameterAWSIoTGatewayTag IsNot Nothing Then
                m_ParameterAWSIoTGatewayTag.m_Topic = value
            ElseIf value <> "" Then
                ' VB compares Nothing equal to "", so an empty or Nothing topic does not
                ' create the settings.
                m_ParameterAWSIoTGatewayTag = New ClassParameterAWSIoTGatewayTag(value, 0, False, False)
            End If

        End Set
    End Property

    ''' <summary>
    ''' With no settings, setting 5 creates them with topic "", timeout 5 and both flags False. The
    ''' Topic getter then still reports "" and this getter reports 5.
    ''' </summary>
    Public Property AWSIoTGatewayTopicTimeout() As Double
        Get
            ' Same default the constructor call below passes for the timeout, so reading before
            ' and after an unset field is created gives the same number.
            If m_ParameterAWSIoTGatewayTag Is Nothing Then Return 0
            Return m_ParameterAWSIoTGatewayTag.m_TopicTimeout
        End Get
        Set(value As Double)
            If m_ParameterAWSIoTGatewayTag IsNot Nothing Then
                m_ParameterAWSIoTGatewayTag.m_TopicTimeout = value
            ElseIf value <> 0 Then
                ' Only a nonzero timeout creates the settings, matching the getter's default
                ' of 0.
                m_ParameterAWSIoTGatewayTag = New ClassParameterAWSIoTGatewayTag("", value, False, False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' With no settings, Nothing converts to False for a Boolean, so the comparison below is true
    ''' only for True. Setting False therefore never creates the settings.
    ''' </summary>
    Public Property AWSIoTGatewayIncludeTimeStamp() As Boolean
        Get
            If m_ParameterAWSIoTGatewayTag Is Nothing Then Return False
            Return m_ParameterAWSIoTGatewayTag.m_IncludeTimeStamp
        End Get
        Set(value As Boolean)
            ' An existing settings object takes False as well as True, which is the only way to
            ' turn the flag back off.
            If m_ParameterAWSIoTGatewayTag IsNot Nothing Then
                m_ParameterAWSIoTGatewayTag.m_IncludeTimeStamp = value
            ElseIf value <> Nothing Then
                ' Reached only when value is True. The new settings start with an empty topic,
                ' timeout 0 and IncludeQuality False, matching what the other getters reported
                ' before.
                m_ParameterAWSIoTGatewayTag = New ClassParameterAWSIoTGatewayTag("", 0, value, False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors AWSIoTGatewayIncludeTimeStamp: only True creates settings when none exist, and any
    ''' value is stored once they do.
    ''' </summary>
    Public Property AWSIoTGatewayIncludeQuality() As Boolean
        Get
            If m_ParameterAWSIoTGatewayTag Is Nothing Then Return False
            Return m_ParameterAWSIoTGatewayTag.m_IncludeQuality
        End Get
        Set(value As Boolean)
            If m_ParameterAWSIoTGatewayTag IsNot Nothing Then
                m_ParameterAWSIoTGatewayTag.m_IncludeQuality = value
            ElseIf value <> Nothing Then
                ' The value goes in the fourth argument, the other three fields take the defaults
                ' the getters report without settings.
                m_ParameterAWSIoTGatewayTag = New ClassParameterAWSIoTGatewayTag("", 0, False, value)
            End If
        End Set
    End Property

#End Region

#Region "OPCUA"

    ''' <summary>
    ''' Stores the node id and publishes it under the name that matches the parameter's role.
    ''' </summary>
    Public Property OPCUANodeID() As String
        Get
            ' This default matches the node id the other OPC UA setters pass when they create the
            ' settings.
            If m_ParameterOPCUATag Is Nothing Then Return ""
            Return m_ParameterOPCUATag.m_NodeID
        End Get
        Set(value As String)
            ' An existing object takes every value, including "" and Nothing. Clearing the node id
            ' keeps the other OPC UA fields as they were.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_NodeID = value
            ElseIf value <> "" Then
                ' Every OPC UA settings object is built with the same defaults the getters
                ' report when none exists: empty node id and namespace, IdTypeString, JSON, no
                ' registration, queue size 1, discard oldest True, sampling interval -1,
                ' StatusValue trigger, deadband type None and deadband 0. Keep each creation
                ' call and each getter default in step, or creating the object through one
                ' property would change what the others report.
                m_ParameterOPCUATag = New ClassParameterOPCUATag(value, "", ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameterOPCUATag.StructureConversionTypes.JSON, False, 1, True, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0)
            End If
            ' Publishing runs whether or not anything was stored, so a default value that
            ' created no settings object is still published. The flags are tested in this
            ' order and only the first true one is used. When none is true, nothing is
            ' published.
            If isValueParam Then
                ' CheckForNeedsPosting is given only the property name, while the published tag
                ' adds m_FullTagPath and a dot. For example, with m_FullTagPath "Tank1" and
                ' isValueParam True, the value goes to "Tank1.OPCUANodeID".
                If CheckForNeedsPosting("OPCUANodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.OPCUANodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCUANodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmOPCUANodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCUANodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmOPCUANodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCUANodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmOPCUANodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCUANodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmOPCUANodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCUANodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmOPCUANodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCUANodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmOPCUANodeID", value, m_CommonTime, True, 192)
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Follows the same store, create and publish pattern as OPCUANodeID. Only the field written
    ''' and the published property name differ.
    ''' </summary>
    Public Property OPCUANamespace() As String
        Get
            If m_ParameterOPCUATag Is Nothing Then Return ""
            Return m_ParameterOPCUATag.m_Namespace
        End Get
        Set(value As String)
            ' Stores into the existing object whatever the value, so the namespace can be cleared
            ' without discarding the node id or other settings.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_Namespace = value
            ElseIf value <> "" Then
                ' The value goes in the second argument. The node id starts empty, as the
                ' OPCUANodeID getter reported before the settings existed.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", value, ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameterOPCUATag.StructureConversionTypes.JSON, False, 1, True, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0)
            End If
            ' For each role, the name checked by CheckForNeedsPosting and the suffix of the
            ' published tag are the same text. Changing one without the other would check one tag
            ' but write a different one.
            If isValueParam Then
                If CheckForNeedsPosting("OPCUANamespace") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.OPCUANamespace", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCUANamespace") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmOPCUANamespace", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCUANamespace") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmOPCUANamespace", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCUANamespace") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmOPCUANamespace", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCUANamespace") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmOPCUANamespace", value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCUANamespace") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmOPCUANamespace", value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCUANamespace") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmOPCUANamespace", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Without settings the id type reads as IdTypeString, so assigning IdTypeString then creates
    ''' nothing.
    ''' </summary>
    Public Property OPCUAIdType() As ClassParameterOPCUATag.IdTypes
        Get
            If m_ParameterOPCUATag Is Nothing Then Return ClassParameterOPCUATag.IdTypes.IdTypeString
            Return m_ParameterOPCUATag.m_IdType
        End Get
        Set(value As ClassParameterOPCUATag.IdTypes)
            ' On an existing object any enum value is stored, including IdTypeString, so switching
            ' back to the default is kept.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_IdType = value
            ElseIf value <> ClassParameterOPCUATag.IdTypes.IdTypeString Then
                ' The chosen id type goes in the third argument. Node id and namespace start
                ' empty.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", "", value, ClassParameterOPCUATag.StructureConversionTypes.JSON, False, 1, True, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0)
            End If
            ' The enum value itself is published, not a text form, with the same role selection as
            ' the other OPC UA setters.
            If isValueParam Then
                If CheckForNeedsPosting("OPCUAIdType") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.OPCUAIdType", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCUAIdType") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmOPCUAIdType", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCUAIdType") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmOPCUAIdType", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCUAIdType") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmOPCUAIdType", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCUAIdType") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmOPCUAIdType", value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCUAIdType") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmOPCUAIdType", value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCUAIdType") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmOPCUAIdType", value, m_CommonTime, True, 192)
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' The comparison with Nothing below acts as a comparison with False. Only True creates the
    ''' settings when none exist.
    ''' </summary>
    Public Property OPCUARegisterNodeID() As Boolean
        Get
            If m_ParameterOPCUATag Is Nothing Then Return False
            Return m_ParameterOPCUATag.m_RegisterNodeID
        End Get
        Set(value As Boolean)
            If m_ParameterOPCUATag IsNot Nothing Then
                ' False is stored here too, so registration can be turned off once the settings
                ' exist.
                m_ParameterOPCUATag.m_RegisterNodeID = value
            ElseIf value <> Nothing Then
                ' Reached only for True, which goes in the fifth argument. All other fields keep
                ' the getters' defaults.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", "", ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameterOPCUATag.StructureConversionTypes.JSON, value, 1, True, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0)
            End If
            ' Publishes False as well as True, even when False created nothing, because publishing
            ' does not depend on the branch above.
            If isValueParam Then
                If CheckForNeedsPosting("OPCUARegisterNodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.OPCUARegisterNodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCUARegisterNodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmOPCUARegisterNodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCUARegisterNodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmOPCUARegisterNodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCUARegisterNodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmOPCUARegisterNodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCUARegisterNodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmOPCUARegisterNodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCUARegisterNodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmOPCUARegisterNodeID", value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCUARegisterNodeID") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmOPCUARegisterNodeID", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Without settings the getter reports a queue size of 1.
    ''' </summary>
    Public Property OPCUAQueueSize() As UInteger
        Get
            ' Same default that every creation call in this region passes as the queue size.
            If m_ParameterOPCUATag Is Nothing Then Return 1
            Return m_ParameterOPCUATag.m_QueueSize
        End Get
        Set(value As UInteger)
            ' Any UInteger is stored on an existing object, including 0.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_QueueSize = value
            ElseIf value <> 1UI Then
                ' Any value other than 1 creates settings with that size in the sixth argument.
                ' Setting 0 on a parameter without settings creates an object whose queue size
                ' reads 0.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", "", ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameterOPCUATag.StructureConversionTypes.JSON, False, value, True, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0)
            End If
            ' A value of 1 with no settings creates nothing, yet the getter also reports 1. The
            ' published value therefore matches what the getter returns afterward.
            If isValueParam Then
                If CheckForNeedsPosting("OPCUAQueueSize") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.OPCUAQueueSize", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCUAQueueSize") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmOPCUAQueueSize", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCUAQueueSize") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmOPCUAQueueSize", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCUAQueueSize") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmOPCUAQueueSize", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCUAQueueSize") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmOPCUAQueueSize", value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCUAQueueSize") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmOPCUAQueueSize", value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCUAQueueSize") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmOPCUAQueueSize", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Without settings the getter reports True, so the default case is the opposite of the Boolean
    ''' fields above.
    ''' </summary>
    Public Property OPCUADiscardOldest() As Boolean
        Get
            If m_ParameterOPCUATag Is Nothing Then Return True
            Return m_ParameterOPCUATag.m_DiscardOldest
        End Get
        Set(value As Boolean)
            ' True as well as False is stored once settings exist.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_DiscardOldest = value
            ElseIf value <> True Then
                ' Reached only for False, which goes in the seventh argument. Setting True without
                ' settings creates nothing, since the getter already reports True.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", "", ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameterOPCUATag.StructureConversionTypes.JSON, False, 1, value, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0)
            End If
            ' Publishes under the same role-prefixed names as the other OPC UA setters, for
            ' example "HighAlarmOPCUADiscardOldest" for a high parameter.
            If isValueParam Then
                If CheckForNeedsPosting("OPCUADiscardOldest") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.OPCUADiscardOldest", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCUADiscardOldest") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmOPCUADiscardOldest", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCUADiscardOldest") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmOPCUADiscardOldest", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCUADiscardOldest") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmOPCUADiscardOldest", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCUADiscardOldest") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmOPCUADiscardOldest", value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCUADiscardOldest") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmOPCUADiscardOldest", value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCUADiscardOldest") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmOPCUADiscardOldest", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Without settings the getter reports -1.
    ''' </summary>
    Public Property OPCUASamplingInterval() As Double
        Get
            ' Same -1 that every creation call in this region passes as the sampling interval.
            If m_ParameterOPCUATag Is Nothing Then Return -1
            Return m_ParameterOPCUATag.m_SamplingInterval
        End Get
        Set(value As Double)
            ' Stores any Double, -1 included, so an existing object can be set back to the
            ' default.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_SamplingInterval = value
            ElseIf value <> -1 Then
                ' The value goes in the eighth argument. Setting 1000 without settings creates an
                ' object whose sampling interval reads 1000 and whose other fields read their
                ' defaults.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", "", ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameterOPCUATag.StructureConversionTypes.JSON, False, 1, True, value, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0)
            End If
            ' Publishes the Double as given, even when -1 created no settings.
            If isValueParam Then
                If CheckForNeedsPosting("OPCUASamplingInterval") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.OPCUASamplingInterval", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCUASamplingInterval") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmOPCUASamplingInterval", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCUASamplingInterval") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmOPCUASamplingInterval", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCUASamplingInterval") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmOPCUASamplingInterval", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCUASamplingInterval") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmOPCUASamplingInterval", value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCUASamplingInterval") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmOPCUASamplingInterval", value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCUASamplingInterval") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmOPCUASamplingInterval", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The trigger, deadband type and deadband are stored only; their setters publish nothing
    ''' to client tag data.
    ''' </summary>
    Public Property OPCUADataChangeTrigger() As ClassOASProperties.OPCUADataChangeTriggerTypes
        Get
            ' The enum type is reachable without qualification through the ClassOASProperties
            ' import at the top of the file.
            If m_ParameterOPCUATag Is Nothing Then Return OPCUADataChangeTriggerTypes.StatusValue
            Return m_ParameterOPCUATag.m_DataChangeTrigger
        End Get
        Set(value As ClassOASProperties.OPCUADataChangeTriggerTypes)
            ' Any trigger is stored on an existing object, StatusValue included.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_DataChangeTrigger = value
            ElseIf value <> OPCUADataChangeTriggerTypes.StatusValue Then
                ' The chosen trigger goes in the ninth argument. Setting StatusValue without
                ' settings creates nothing, because the getter already reports it.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", "", ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameterOPCUATag.StructureConversionTypes.JSON, False, 1, True, -1, value, ClassOASProperties.OPCUADeadbandTypes.None, 0)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Without settings the deadband type reads as None, so assigning None creates nothing.
    ''' </summary>
    Public Property OPCUADeadbandType() As ClassOASProperties.OPCUADeadbandTypes
        Get
            If m_ParameterOPCUATag Is Nothing Then Return OPCUADeadbandTypes.None
            Return m_ParameterOPCUATag.m_DeadbandType
        End Get
        Set(value As ClassOASProperties.OPCUADeadbandTypes)
            ' Writes into an existing object without checking the value against the deadband
            ' amount.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_DeadbandType = value
            ElseIf value <> OPCUADeadbandTypes.None Then
                ' The chosen type goes in the tenth argument, and the deadband amount starts at 0.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", "", ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameterOPCUATag.StructureConversionTypes.JSON, False, 1, True, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, value, 0)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Default 0 matches the eleventh argument of every creation call in this region.
    ''' </summary>
    Public Property OPCUADeadband() As Double
        Get
            If m_ParameterOPCUATag Is Nothing Then Return 0
            Return m_ParameterOPCUATag.m_Deadband
        End Get
        Set(value As Double)
            ' Every Double is stored on an existing object, including 0 and negative amounts.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_Deadband = value
            ElseIf value <> 0 Then
                ' The amount goes in the last argument. The deadband type still starts as None, so
                ' a nonzero amount alone leaves the type at its default.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", "", ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameterOPCUATag.StructureConversionTypes.JSON, False, 1, True, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Without settings the conversion reads as JSON, the same value every other creation call
    ''' passes in the fourth argument.
    ''' </summary>
    Public Property OPCUAStructureConversion() As ClassParameterOPCUATag.StructureConversionTypes
        Get
            If m_ParameterOPCUATag Is Nothing Then Return ClassParameterOPCUATag.StructureConversionTypes.JSON
            Return m_ParameterOPCUATag.m_StructureConversion
        End Get
        Set(value As ClassParameterOPCUATag.StructureConversionTypes)
            ' Stores any conversion type on an existing object, JSON included.
            If m_ParameterOPCUATag IsNot Nothing Then
                m_ParameterOPCUATag.m_StructureConversion = value
            ElseIf value <> ClassParameterOPCUATag.StructureConversionTypes.JSON Then
                ' The chosen conversion goes in the fourth argument. Assigning JSON without
                ' settings creates nothing.
                m_ParameterOPCUATag = New ClassParameterOPCUATag("", "", ClassParameterOPCUATag.IdTypes.IdTypeString, value, False, 1, True, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0)
            End If
            ' Only the value parameter publishes this setting. For alarm parameters it is
            ' stored but not published.
            If isValueParam Then
                ' Uses the unprefixed name "OPCUAStructureConversion", the same as the
                ' value-parameter branch of the other setters.
                If CheckForNeedsPosting("OPCUAStructureConversion") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.OPCUAStructureConversion", value, m_CommonTime, True, 192)
                End If
            End If

        End Set
    End Property

#End Region

#Region "Modbus"
    ''' <summary>
    ''' Without Modbus settings the getter reports bit position 0.
    ''' </summary>
    Public Property ModbusBitPosition() As Integer
        Get
            ' Returning 0 here keeps the getter in the same 0 to 63 range the setter enforces.
            If m_ParameterModbusTag Is Nothing Then Return 0
            ' The field name is spelled as declared in ClassParameterModbusTag.
            Return m_ParameterModbusTag.m_ModbusBitPostion
        End Get
        Set(value As Integer)
            ' Clamping happens before storing and publishing, so the stored and published
            ' value always lies in 0 to 63. For example, -5 becomes 0 and 100 becomes 63.
            If value < 0 Then value = 0
            ' Upper bound of 63 means 64 positions, counted from 0.
            If value > 63 Then value = 63
            ' On an existing Modbus object the clamped value is stored even when it is 0.
            If m_ParameterModbusTag IsNot Nothing Then
                m_ParameterModbusTag.m_ModbusBitPostion = value
            ElseIf value <> 0 Then
                ' Only a nonzero position creates Modbus settings, since 0 is what the getter
                ' reports without them. The clamped position goes in the seventh argument; the
                ' others are the fixed values every new Modbus settings object starts with.
                m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 1, value, False, False, True, 2000, False)

            End If
            ' The value published is the clamped one. Setting 100 publishes 63, and a negative
            ' input publishes 0, even if 0 created no Modbus settings.
            If isValueParam Then
                If CheckForNeedsPosting("ModbusBitPosition") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.ModbusBitPosition", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmModbusBitPosition") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmModbusBitPosition", value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmModbusBitPosition") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmModbusBitPosition", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmModbusBitPosition") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmModbusBitPosition", value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmModbusBitPosition") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmModbusBitPosition", value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmModbusBitPosition") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmModbusBitPosition", value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmModbusBitPosition") Then
                    Call OASClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmModbusBitPosition", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

#End Region


#End Region

End Class
