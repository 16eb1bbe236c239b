' Exposes settings kept in three optional helper objects (m_ParameterOPCItem, m_ParameterTarget,
' m_ParameterMTConnectTag) as flat properties of the parameter. Each getter returns a fixed
' default while its helper is Nothing, so callers never see a null helper. Setters create the
' helper only when the incoming value differs from that default, so a parameter whose settings are
' all defaults keeps no helper object. Several setters then publish the effective value through
' FENREVELClientTags.UpdateClientTagData under m_FullTagPath plus a suffix, but only when
' CheckForNeedsPosting accepts that suffix. Most target setters also raise
' m_TargetParameterChanged when a stored value really changes or a target helper is created.
Imports System.Security.Cryptography
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Imports Newtonsoft.Json.Linq
Imports ZalreZo.ClassParameterTarget

Partial Class ClassParameter

    ''' <summary>
    ''' Device-read switch stored on the OPC item helper. Setting False while no helper exists
    ''' creates nothing, and the getter keeps reporting False.
    ''' </summary>
    Public Property EnableDeviceRead() As Boolean
        Set(ByVal value As Boolean)
            If m_ParameterOPCItem IsNot Nothing Then
                m_ParameterOPCItem.m_EnableDeviceRead = value
            Else
                If value Then
                    ' The new value goes into the seventh constructor slot. OPCEnableComm and
                    ' OPCEnableCommTag fill the ninth and tenth slots with the same
                    ' otherwise-identical argument list.
                    m_ParameterOPCItem = New ClassParameterOPCItem("", "", 1.0, False, Nothing, True, value, "", False, "", False, Nothing)
                End If
            End If
            ' Reads the flag back after the assignment rather than using value. With no helper and
            ' value False, it still yields False, so the posted value always matches what the
            ' getter will return.
            Dim blankBool As Boolean = If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_EnableDeviceRead)
            ' Only the first parameter-kind flag that is true, checked in the order Value,
            ' HighHigh, High, Low, LowLow, Digital, ROC, picks the posted tag suffix. Alarm kinds
            ' prefix the suffix with their alarm name. If no flag is set, nothing is posted.
            If isValueParam Then
                If CheckForNeedsPosting("OPCDeviceRead") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".OPCDeviceRead", blankBool, m_CommonTime, True, 192)
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCDeviceRead") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmOPCDeviceRead", blankBool, m_CommonTime, True, 192)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCDeviceRead") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmOPCDeviceRead", blankBool, m_CommonTime, True, 192)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCDeviceRead") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmOPCDeviceRead", blankBool, m_CommonTime, True, 192)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCDeviceRead") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmOPCDeviceRead", blankBool, m_CommonTime, True, 192)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCDeviceRead") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmOPCDeviceRead", blankBool, m_CommonTime, True, 192)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCDeviceRead") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmOPCDeviceRead", blankBool, m_CommonTime, True, 192)
            End If
        End Set
        Get
            ' Defaults to False when no OPC item helper exists.
            Return If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_EnableDeviceRead)
        End Get
    End Property

    ''' <summary>
    ''' Stores the communication switch on the OPC item helper and posts it like EnableDeviceRead.
    ''' It also drives EnableOPCComm whenever the switch actually changes.
    ''' </summary>
    Public Property OPCEnableComm() As Boolean
        Set(ByVal value As Boolean)
            Dim blankBool As Boolean
            If m_ParameterOPCItem IsNot Nothing Then
                ' Captures the previous value before overwriting it, because the change test at
                ' the end of the setter needs the old state.
                blankBool = m_ParameterOPCItem.m_OPCEnableComm
                m_ParameterOPCItem.m_OPCEnableComm = value
            Else
                ' With no helper the previous state counts as False, matching what the getter
                ' returned before this call.
                blankBool = False
                If value Then
                    m_ParameterOPCItem = New ClassParameterOPCItem("", "", 1.0, False, Nothing, True, False, "", value, "", False, Nothing)
                End If
            End If
            If isValueParam Then
                ' Posts the value re-read from the helper, so it is False when value was False and
                ' no helper was created.
                If CheckForNeedsPosting("OPCEnableComm") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".OPCEnableComm", If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_OPCEnableComm), m_CommonTime, True, 192)
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCEnableComm") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmOPCEnableComm", If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_OPCEnableComm), m_CommonTime, True, 192)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCEnableComm") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmOPCEnableComm", If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_OPCEnableComm), m_CommonTime, True, 192)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCEnableComm") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmOPCEnableComm", If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_OPCEnableComm), m_CommonTime, True, 192)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCEnableComm") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmOPCEnableComm", If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_OPCEnableComm), m_CommonTime, True, 192)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCEnableComm") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmOPCEnableComm", If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_OPCEnableComm), m_CommonTime, True, 192)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCEnableComm") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmOPCEnableComm", If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_OPCEnableComm), m_CommonTime, True, 192)
            End If
            ' EnableOPCComm receives the opposite of the new value, and only on a real change.
            ' Example: previous False, set True, then EnableOPCComm = False. Setting True again
            ' leaves EnableOPCComm untouched. With no helper and value False, old and new are both
            ' False, so nothing happens.
            If blankBool <> value Then
                EnableOPCComm = Not value
            End If
        End Set
        Get
            Return If(m_ParameterOPCItem Is Nothing, False, m_ParameterOPCItem.m_OPCEnableComm)
        End Get
    End Property

    ''' <summary>
    ''' Tag name kept on the OPC item helper. An empty string is its default, so assigning "" never
    ''' creates a helper.
    ''' </summary>
    Public Property OPCEnableCommTag() As String
        Set(ByVal value As String)
            Dim blankStr As String
            If m_ParameterOPCItem IsNot Nothing Then
                blankStr = m_ParameterOPCItem.m_OPCEnableCommTag
                m_ParameterOPCItem.m_OPCEnableCommTag = value
            Else
                blankStr = ""
                If value <> "" Then
                    m_ParameterOPCItem = New ClassParameterOPCItem("", "", 1.0, False, Nothing, True, False, "", False, value, False, Nothing)
                End If
            End If
            If isValueParam Then
                ' Posts "" when no helper exists, matching the getter.
                If CheckForNeedsPosting("OPCEnableCommTag") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".OPCEnableCommTag", If(m_ParameterOPCItem Is Nothing, "", m_ParameterOPCItem.m_OPCEnableCommTag), m_CommonTime, True, 192)
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCEnableCommTag") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmOPCEnableCommTag", If(m_ParameterOPCItem Is Nothing, "", m_ParameterOPCItem.m_OPCEnableCommTag), m_CommonTime, True, 192)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCEnableCommTag") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmOPCEnableCommTag", If(m_ParameterOPCItem Is Nothing, "", m_ParameterOPCItem.m_OPCEnableCommTag), m_CommonTime, True, 192)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCEnableCommTag") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmOPCEnableCommTag", If(m_ParameterOPCItem Is Nothing, "", m_ParameterOPCItem.m_OPCEnableCommTag), m_CommonTime, True, 192)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCEnableCommTag") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmOPCEnableCommTag", If(m_ParameterOPCItem Is Nothing, "", m_ParameterOPCItem.m_OPCEnableCommTag), m_CommonTime, True, 192)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCEnableCommTag") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmOPCEnableCommTag", If(m_ParameterOPCItem Is Nothing, "", m_ParameterOPCItem.m_OPCEnableCommTag), m_CommonTime, True, 192)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCEnableCommTag") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmOPCEnableCommTag", If(m_ParameterOPCItem Is Nothing, "", m_ParameterOPCItem.m_OPCEnableCommTag), m_CommonTime, True, 192)
            End If
        End Set
        Get
            Return If(m_ParameterOPCItem Is Nothing, "", m_ParameterOPCItem.m_OPCEnableCommTag)
        End Get
    End Property

    ''' <summary>
    ''' Enable switch for the target helper. A helper is created only for True. Unlike the other
    ''' target setters, this one does not raise m_TargetParameterChanged.
    ''' </summary>
    Public Property TargetEnable() As Boolean
        Set(ByVal value As Boolean)
            If m_ParameterTarget IsNot Nothing Then
                m_ParameterTarget.m_TargetEnable = value
            Else
                If value Then
                    ' The target constructor arguments are positional. In order they are: enable,
                    ' OPC item, access path, update rate, deadband, write-continuously, frequency,
                    ' destination type, tag, Azure IoT interface, MQTT interface, MQTT topic, QoS
                    ' and the include-timestamp and include-quality flags. Each setter below
                    ' substitutes its own value into its own slot and keeps the same defaults that
                    ' the getters return.
                    m_ParameterTarget = New ClassParameterTarget(value, "", "", 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                End If
            End If
            Dim blankBool As Boolean = If(m_ParameterTarget Is Nothing, False, m_ParameterTarget.m_TargetEnable)
            ' Target values are posted only for the value parameter, never for alarm kinds. The
            ' same effective flag is published under two tag names.
            If isValueParam Then
                If CheckForNeedsPosting("TargetEnableOPCItem") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TargetEnableOPCItem", blankBool, m_CommonTime, True, 192)
                If CheckForNeedsPosting("TargetEnable") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TargetEnable", blankBool, m_CommonTime, True, 192)
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, False, m_ParameterTarget.m_TargetEnable)
        End Get
    End Property

    ''' <summary>
    ''' Raises m_TargetParameterChanged only when the text differs from the stored one, or when a
    ''' non-empty value creates the helper. Assigning "" with no helper leaves both the helper and
    ''' the flag untouched.
    ''' </summary>
    Public Property TargetOPCItem() As String
        Set(ByVal value As String)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetOPCItem <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetOPCItem = value
            Else
                If value <> "" Then
                    m_ParameterTarget = New ClassParameterTarget(False, value, "", 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
            If isValueParam Then
                ' Posts "" when no helper exists.
                If CheckForNeedsPosting("TargetOPCItem") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TargetOPCItem", If(m_ParameterTarget Is Nothing, "", m_ParameterTarget.m_TargetOPCItem), m_CommonTime, True, 192)
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, "", m_ParameterTarget.m_TargetOPCItem)
        End Get
    End Property

    ''' <summary>
    ''' Same change tracking as TargetOPCItem, but the access path is never posted to a client tag.
    ''' </summary>
    Public Property TargetOPCAccessPath() As String
        Set(ByVal value As String)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetOPCAccessPath <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetOPCAccessPath = value
            Else
                If value <> "" Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", value, 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, "", m_ParameterTarget.m_TargetOPCAccessPath)
        End Get
    End Property

    ''' <summary>
    ''' Update rate for the target. It has no lower bound, and 1.0 is the value treated as default.
    ''' </summary>
    Public Property TargetOPCUpdateRate() As Double
        Set(ByVal value As Double)
            ' Caps the rate before any comparison or storage. Example: 500000 becomes 200000, and
            ' that capped number is what gets compared, stored and posted.
            If value > 200000 Then value = 200000
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetOPCUpdateRate <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetOPCUpdateRate = value
            Else
                ' Exact floating-point comparison with the 1.0 default, so assigning 1.0 with no
                ' helper creates nothing and posts 1.0.
                If value <> 1.0 Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", value, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
            If isValueParam Then
                If CheckForNeedsPosting("TargetOPCUpdateRate") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TargetOPCUpdateRate", If(m_ParameterTarget Is Nothing, 1.0, m_ParameterTarget.m_TargetOPCUpdateRate), m_CommonTime, True, 192)
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, 1.0, m_ParameterTarget.m_TargetOPCUpdateRate)
        End Get
    End Property

    ''' <summary>
    ''' Deadband for the target, posted under the TargetFloatDeadband suffix. Unlike its neighbours,
    ''' it never raises m_TargetParameterChanged.
    ''' </summary>
    Public Property TargetDeadband() As Double
        Set(ByVal value As Double)
            ' Negative input becomes 0. Example: -5 becomes 0, and because 0 differs from the
            ' 0.001 default, a helper is created when none exists.
            If value < 0 Then value = 0
            If m_ParameterTarget IsNot Nothing Then
                m_ParameterTarget.m_TargetDeadband = value
            Else
                If value <> 0.001 Then m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, value, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
            End If
            If isValueParam Then
                If CheckForNeedsPosting("TargetFloatDeadband") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TargetFloatDeadband", If(m_ParameterTarget Is Nothing, 0.001, m_ParameterTarget.m_TargetDeadband), m_CommonTime, True, 192)
            End If
        End Set
        Get
            ' Defaults to 0.001 when no target helper exists.
            Return If(m_ParameterTarget Is Nothing, 0.001, m_ParameterTarget.m_TargetDeadband)
        End Get
    End Property

    ''' <summary>
    ''' Continuous-write switch. A helper is created only for True, and a real change raises
    ''' m_TargetParameterChanged.
    ''' </summary>
    Public Property TargetWriteContinuously() As Boolean
        Set(ByVal value As Boolean)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetWriteContinuously <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetWriteContinuously = value
            Else
                If value Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, value, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
            If isValueParam Then
                If CheckForNeedsPosting("TargetWriteContinuously") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TargetWriteContinuously", If(m_ParameterTarget Is Nothing, False, m_ParameterTarget.m_TargetWriteContinuously), m_CommonTime, True, 192)
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, False, m_ParameterTarget.m_TargetWriteContinuously)
        End Get
    End Property

    ''' <summary>
    ''' Write frequency for continuous writes. 10 is the default, so assigning 10 with no helper
    ''' creates nothing. No range check is applied.
    ''' </summary>
    Public Property TargetWriteContinuouslyFrequency() As Double
        Set(ByVal value As Double)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetWriteContinuouslyFrequency <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetWriteContinuouslyFrequency = value
            Else
                If value <> 10 Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, False, value, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
            If isValueParam Then
                ' Posts 10.0 when no helper exists, the same default the getter returns.
                If CheckForNeedsPosting("TargetWriteContinuouslyFrequency") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TargetWriteContinuouslyFrequency", If(m_ParameterTarget Is Nothing, 10.0, m_ParameterTarget.m_TargetWriteContinuouslyFrequency), m_CommonTime, True, 192)
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, 10.0, m_ParameterTarget.m_TargetWriteContinuouslyFrequency)
        End Get
    End Property

    ''' <summary>
    ''' Destination kind for the target. Tag is the default, so only another kind creates a helper.
    ''' The value is tracked for change but not posted.
    ''' </summary>
    Public Property TargetDestinationType() As ClassParameterTarget.TargetDestinationTypes
        Set(ByVal value As ClassParameterTarget.TargetDestinationTypes)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetDestinationType <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetDestinationType = value
            Else
                If value <> ClassParameterTarget.TargetDestinationTypes.Tag Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, False, 10, value, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, ClassParameterTarget.TargetDestinationTypes.Tag, m_ParameterTarget.m_TargetDestinationType)
        End Get
    End Property

    ''' <summary>
    ''' Destination tag name. It is stored in the ninth constructor slot and tracked for change but
    ''' never posted.
    ''' </summary>
    Public Property TargetTag() As String
        Set(ByVal value As String)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetTag <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetTag = value
            Else
                If value <> "" Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, value, "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, "", m_ParameterTarget.m_TargetTag)
        End Get
    End Property

    ''' <summary>
    ''' Azure IoT interface name for the target, stored in the tenth slot. Empty means default, and
    ''' it is not posted.
    ''' </summary>
    Public Property TargetAzureIoTDriverInterface() As String
        Set(ByVal value As String)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetAzureIoTDriverInterface <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetAzureIoTDriverInterface = value
            Else
                If value <> "" Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", value, "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, "", m_ParameterTarget.m_TargetAzureIoTDriverInterface)
        End Get
    End Property

    ''' <summary>
    ''' MQTT interface name, stored in the eleventh slot. An empty string is its default.
    ''' </summary>
    Public Property TargetMQTTDriverInterface() As String
        Set(ByVal value As String)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetMQTTDriverInterface <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetMQTTDriverInterface = value
            Else
                If value <> "" Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", value, "", ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, "", m_ParameterTarget.m_TargetMQTTDriverInterface)
        End Get
    End Property

    ''' <summary>
    ''' MQTT topic, stored in the twelfth slot. It follows the same create-on-non-empty and
    ''' change-flag rules as the other target text settings.
    ''' </summary>
    Public Property TargetMQTTTopic() As String
        Set(ByVal value As String)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetMQTTTopic <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetMQTTTopic = value
            Else
                If value <> "" Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", value, ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, "", m_ParameterTarget.m_TargetMQTTTopic)
        End Get
    End Property

    ''' <summary>
    ''' MQTT quality-of-service level. AtMostOnce is the default, so only other levels create a
    ''' helper, and a differing value raises m_TargetParameterChanged.
    ''' </summary>
    Public Property TargetMQTTQoS() As ClassParameterTarget.QoSTypes
        Set(ByVal value As ClassParameterTarget.QoSTypes)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetMQTTQoS <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetMQTTQoS = value
            Else
                If value <> ClassParameterTarget.QoSTypes.AtMostOnce Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", value, False, False)
                    m_TargetParameterChanged = True
                End If
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, ClassParameterTarget.QoSTypes.AtMostOnce, m_ParameterTarget.m_TargetMQTTQoS)
        End Get
    End Property

    ''' <summary>
    ''' Timestamp flag for MQTT payloads, stored in the fourteenth slot. A helper is created only
    ''' for True.
    ''' </summary>
    Public Property TargetMQTTIncludeTimeStamp() As Boolean
        Set(ByVal value As Boolean)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetMQTTIncludeTimeStamp <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetMQTTIncludeTimeStamp = value
            Else
                If value Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, value, False)
                    m_TargetParameterChanged = True
                End If
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, False, m_ParameterTarget.m_TargetMQTTIncludeTimeStamp)
        End Get
    End Property

    ''' <summary>
    ''' Quality flag for MQTT payloads, stored in the last constructor slot. It follows the same
    ''' rules as the timestamp flag.
    ''' </summary>
    Public Property TargetMQTTIncludeQuality() As Boolean
        Set(ByVal value As Boolean)
            If m_ParameterTarget IsNot Nothing Then
                If m_ParameterTarget.m_TargetMQTTIncludeQuality <> value Then m_TargetParameterChanged = True
                m_ParameterTarget.m_TargetMQTTIncludeQuality = value
            Else
                If value Then
                    m_ParameterTarget = New ClassParameterTarget(False, "", "", 1.0, 0.001, False, 10, ClassParameterTarget.TargetDestinationTypes.Tag, "", "", "", "", ClassParameterTarget.QoSTypes.AtMostOnce, False, value)
                    m_TargetParameterChanged = True
                End If
            End If
        End Set
        Get
            Return If(m_ParameterTarget Is Nothing, False, m_ParameterTarget.m_TargetMQTTIncludeQuality)
        End Get
    End Property

    ''' <summary>
    ''' Kept in a plain field rather than a helper, so it is always stored. It is posted with the
    ''' same parameter-kind dispatch as EnableDeviceRead.
    ''' </summary>
    Public Property DriverInterface() As String
        Set(ByVal value As String)
            m_DriverInterface = value
            If isValueParam Then
                If CheckForNeedsPosting("DriverInterface") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DriverInterface", m_DriverInterface, m_CommonTime, True, 192)
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmDriverInterface") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDriverInterface", m_DriverInterface, m_CommonTime, True, 192)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmDriverInterface") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDriverInterface", m_DriverInterface, m_CommonTime, True, 192)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmDriverInterface") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDriverInterface", m_DriverInterface, m_CommonTime, True, 192)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmDriverInterface") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDriverInterface", m_DriverInterface, m_CommonTime, True, 192)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmDriverInterface") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDriverInterface", m_DriverInterface, m_CommonTime, True, 192)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmDriverInterface") Then FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDriverInterface", m_DriverInterface, m_CommonTime, True, 192)
            End If
        End Set
        Get
            Return m_DriverInterface
        End Get
    End Property

    ''' <summary>
    ''' MTConnect settings follow the same lazy-creation pattern on m_ParameterMTConnectTag. None of
    ''' them are posted or raise a change flag. DataItem is the default kind.
    ''' </summary>
    Public Property MTConnectDataType() As ClassParameterMTConnectTag.MTConnectDataTypes
        Set(ByVal value As ClassParameterMTConnectTag.MTConnectDataTypes)
            If m_ParameterMTConnectTag IsNot Nothing Then
                m_ParameterMTConnectTag.m_MTConnectDataType = value
            Else
                If value <> ClassParameterMTConnectTag.MTConnectDataTypes.DataItem Then
                    ' The data kind is the first constructor argument. Id, name, type, subtype and
                    ' category fill the next five slots, and the remaining slots get empty strings
                    ' and two zeros.
                    m_ParameterMTConnectTag = New ClassParameterMTConnectTag(value, "", "", "", "", "", "", "", "", "", "", 0, 0, "")
                End If
            End If
        End Set
        Get
            Return If(m_ParameterMTConnectTag Is Nothing, ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, m_ParameterMTConnectTag.m_MTConnectDataType)
        End Get
    End Property
    ''' <summary>
    ''' Id assigned into the second constructor slot. An empty string is the default and creates no
    ''' helper.
    ''' </summary>
    Public Property MTConnect_Id() As String
        Set(ByVal value As String)
            If m_ParameterMTConnectTag IsNot Nothing Then
                m_ParameterMTConnectTag.m_MTConnect_Id = value
            Else
                If value <> "" Then
                    m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, value, "", "", "", "", "", "", "", "", "", 0, 0, "")
                End If
            End If
        End Set
        Get
            Return If(m_ParameterMTConnectTag Is Nothing, "", m_ParameterMTConnectTag.m_MTConnect_Id)
        End Get
    End Property
    ''' <summary>
    ''' Name assigned into the third slot. An empty string is the default and creates no helper.
    ''' </summary>
    Public Property MTConnect_Name() As String
        Set(ByVal value As String)
            If m_ParameterMTConnectTag IsNot Nothing Then
                m_ParameterMTConnectTag.m_MTConnect_Name = value
            Else
                If value <> "" Then
                    m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", value, "", "", "", "", "", "", "", "", 0, 0, "")
                End If
            End If
        End Set
        Get
            Return If(m_ParameterMTConnectTag Is Nothing, "", m_ParameterMTConnectTag.m_MTConnect_Name)
        End Get
    End Property
    ''' <summary>
    ''' Type assigned into the fourth slot. An empty string is the default and creates no helper.
    ''' </summary>
    Public Property MTConnect_Type() As String
        Set(ByVal value As String)
            If m_ParameterMTConnectTag IsNot Nothing Then
                m_ParameterMTConnectTag.m_MTConnect_Type = value
            Else
                If value <> "" Then
                    m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", value, "", "", "", "", "", "", "", 0, 0, "")
                End If
            End If
        End Set
        Get
            Return If(m_ParameterMTConnectTag Is Nothing, "", m_ParameterMTConnectTag.m_MTConnect_Type)
        End Get
    End Property
    ''' <summary>
    ''' Subtype assigned into the fifth slot. An empty string is the default and creates no helper.
    ''' </summary>
    Public Property MTConnect_SubType() As String
        Set(ByVal value As String)
            If m_ParameterMTConnectTag IsNot Nothing Then
                m_ParameterMTConnectTag.m_MTConnect_SubType = value
            Else
                If value <> "" Then
                    m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", value, "", "", "", "", "", "", 0, 0, "")
                End If
            End If
        End Set
        Get
            Return If(m_ParameterMTConnectTag Is Nothing, "", m_ParameterMTConnectTag.m_MTConnect_SubType)
        End Get
    End Property
    ''' <summary>
    ''' Category assigned into the sixth slot. An empty string is the default and creates no helper.
    ''' </summary>
    Public Property MTConnect_Category() As String
        Set(ByVal value As String)
            If m_ParameterMTConnectTag IsNot Nothing Then
                m_ParameterMTConnectTag.m_MTConnect_Category = value
            Else
                If value <> "" Then
                    m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", "", value, "", "", "", "", "", 0, 0, "")
                End If
            End If
        End Set
        Get
            Return If(m_ParameterMTConnectTag Is Nothing, "", m_ParameterMTConnectTag.m_MTConnect_Category)
        End Get
    End Property


End Class
