' Exposes a parameter's Modbus byte-order and addressing flags, its driver-interface polling and
' communication settings, its quality-statistics reset settings and its client item tag as
' properties. The Modbus and driver-interface values live in two shared sub-objects,
' m_ParameterModbusTag and m_ParameterDriverInterfaceTag. While a sub-object is Nothing, its
' getters return fixed defaults, and a setter builds it only when a non-default value arrives;
' after that, setters write straight into it. After storing, each setter may post the value
' through OASClientTags.UpdateClientTagData under m_FullTagPath, choosing a suffix from the first
' set flag among isValueParam and the six alarm kinds, and only when CheckForNeedsPosting approves
' that name. DriverInterfaceEnableComm also updates EnableDriverInterfaceComm when its flag
' actually changes.
Imports System.Runtime.Serialization
Imports System.Security.Cryptography
Imports AutomatedSolutions.ASCommStd
Imports Confluent.Kafka
Imports ToolboxVB
Imports NormeTra.UaClient

Partial Friend Class ClassParameter
    Implements ISerializable

    'Modbus Driver Tag Parameters

    Public Property ModbusLittleEndian As Boolean
        Get
            ' The Nothing defaults here and in the other Modbus getters must equal the literals
            ' the setters pass to the constructor. Otherwise, creating the object through one
            ' property would change what the others read.
            If m_ParameterModbusTag Is Nothing Then Return False
            ' No value is cached on the class itself, so every read goes through
            ' m_ParameterModbusTag. Replacing that object changes all four Modbus reads at once.
            Return m_ParameterModbusTag.m_LittleEndian
        End Get
        Set(value As Boolean)
            ' Once the object exists, every value is stored, including a return to the default.
            ' The object is never released back to Nothing.
            If m_ParameterModbusTag IsNot Nothing Then
                ' This store has no equality check. Assigning the current value still writes here
                ' and still reaches the posting chain below.
                m_ParameterModbusTag.m_LittleEndian = value
            ElseIf value Then
                ' Only True needs storage, because False already matches the Nothing default. The
                ' False, False, True before 2000 are what the WordSwap, ByteSwap and
                ' ZeroBasedAddressing getters return while the object is Nothing. The other
                ' arguments are identical in all four Modbus setters, so change them together.
                m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 1, 0, False, False, True, 2000, value)
            End If
            ' Publishing runs whether or not an object was created, so assigning the default still
            ' posts it, subject to CheckForNeedsPosting.
            If isValueParam Then
                ' The branch order decides the suffix. When isValueParam is True, no alarm branch
                ' runs, even if one of the alarm flags is also set.
                If CheckForNeedsPosting("ModbusLittleEndian") Then
                    ' The tag path is m_FullTagPath, a dot, then the property name. For example, a
                    ' full path of Tank1.Level gives Tank1.Level.ModbusLittleEndian. Every post in
                    ' this file passes True and OPCAreaID.Configuration alongside the value and
                    ' m_CommonTime.
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ModbusLittleEndian", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                ' Alarm parameters post the same property under the same full tag path, with the
                ' alarm kind as a prefix. The name passed to CheckForNeedsPosting always equals
                ' the posted suffix.
                If CheckForNeedsPosting("HighHighAlarmModbusLittleEndian") Then
                    ' For a high-high alarm parameter with full path Tank1.Level, the tag becomes
                    ' Tank1.Level.HighHighAlarmModbusLittleEndian. Alarm settings therefore sit
                    ' beside the value settings under one path.
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmModbusLittleEndian", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmModbusLittleEndian") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmModbusLittleEndian", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmModbusLittleEndian") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmModbusLittleEndian", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmModbusLittleEndian") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmModbusLittleEndian", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmModbusLittleEndian") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmModbusLittleEndian", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                ' The chain has no Else branch. When none of the seven kind flags is True, the
                ' value is still stored, but no tag is posted.
                If CheckForNeedsPosting("ROCAlarmModbusLittleEndian") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmModbusLittleEndian", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Follows the same lazy pattern as ModbusLittleEndian. Only the field written and the
    ''' constructor slot that carries value differ.
    ''' </summary>
    Public Property ModbusWordSwap As Boolean
        Get
            ' Default False, the same literal the other three Modbus setters pass in the word-swap
            ' slot when they are the ones creating the object.
            If m_ParameterModbusTag Is Nothing Then Return False
            Return m_ParameterModbusTag.m_WordSwap
        End Get
        Set(value As Boolean)
            If m_ParameterModbusTag IsNot Nothing Then
                m_ParameterModbusTag.m_WordSwap = value
            ElseIf value Then
                ' Value sits in the slot the other setters fill with False. The trailing False
                ' keeps ModbusLittleEndian at its Nothing default.
                m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 1, 0, value, False, True, 2000, False)
            End If
            ' Publishing uses the same kind-flag order and suffix naming as ModbusLittleEndian,
            ' with WordSwap in place of LittleEndian.
            If isValueParam Then
                If CheckForNeedsPosting("ModbusWordSwap") Then
                    ' The value is posted even when it equals the flag already stored. Repeated
                    ' assignments therefore publish again whenever CheckForNeedsPosting allows.
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ModbusWordSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmModbusWordSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmModbusWordSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmModbusWordSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmModbusWordSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmModbusWordSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmModbusWordSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmModbusWordSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmModbusWordSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmModbusWordSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmModbusWordSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmModbusWordSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmModbusWordSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Lazy storage and posting mirror ModbusWordSwap, using the byte-swap field and the ByteSwap
    ''' suffix.
    ''' </summary>
    Public Property ModbusByteSwap As Boolean
        Get
            ' Default False, matching the second False that the other Modbus setters pass when
            ' they create the object.
            If m_ParameterModbusTag Is Nothing Then Return False
            Return m_ParameterModbusTag.m_ByteSwap
        End Get
        Set(value As Boolean)
            If m_ParameterModbusTag IsNot Nothing Then
                m_ParameterModbusTag.m_ByteSwap = value
            ElseIf value Then
                ' Value sits in the slot the other setters fill with the second False. The rest
                ' match the getters' Nothing defaults.
                m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 1, 0, False, value, True, 2000, False)
            End If
            ' Example: for a low alarm parameter, assigning True posts True to the full path plus
            ' .LowAlarmModbusByteSwap, provided CheckForNeedsPosting("LowAlarmModbusByteSwap")
            ' returns True.
            If isValueParam Then
                If CheckForNeedsPosting("ModbusByteSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ModbusByteSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmModbusByteSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmModbusByteSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmModbusByteSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmModbusByteSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmModbusByteSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmModbusByteSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmModbusByteSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmModbusByteSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmModbusByteSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmModbusByteSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmModbusByteSwap") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmModbusByteSwap", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same structure as the other Modbus flags, but the default is inverted. Each of the three
    ''' other Modbus setters passes True in this slot when it creates the object.
    ''' </summary>
    Public Property ModbusZeroBasedAddressing As Boolean
        Get
            ' Unlike the other Modbus flags, the default is True, so only turning zero-based
            ' addressing off creates the object.
            If m_ParameterModbusTag Is Nothing Then Return True
            Return m_ParameterModbusTag.m_ZeroBasedAddressing
        End Get
        Set(value As Boolean)
            ' With the object present, True is stored as well. A flag turned off and then on again
            ' ends as True inside the object rather than reverting to Nothing.
            If m_ParameterModbusTag IsNot Nothing Then
                m_ParameterModbusTag.m_ZeroBasedAddressing = value
            ElseIf value = False Then
                ' The two leading False flags and the trailing False keep WordSwap, ByteSwap and
                ' LittleEndian at the values their getters give for Nothing.
                m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 1, 0, False, False, value, 2000, False)
            End If
            If isValueParam Then
                If CheckForNeedsPosting("ModbusZeroBasedAddressing") Then
                    ' Posting False here records that zero-based addressing was turned off.
                    ' Posting True with no object publishes the default without creating anything.
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ModbusZeroBasedAddressing", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmModbusZeroBasedAddressing") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmModbusZeroBasedAddressing", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmModbusZeroBasedAddressing") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmModbusZeroBasedAddressing", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmModbusZeroBasedAddressing") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmModbusZeroBasedAddressing", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmModbusZeroBasedAddressing") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmModbusZeroBasedAddressing", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmModbusZeroBasedAddressing") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmModbusZeroBasedAddressing", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmModbusZeroBasedAddressing") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmModbusZeroBasedAddressing", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property

    'Driver Interface Tag Parameters

    Public Property DriverInterfacePollingRate As Double
        Get
            ' A Double compared exactly. 1.0 counts as the default, while any other value, even
            ' 1.0000001, creates the object.
            If m_ParameterDriverInterfaceTag Is Nothing Then Return 1
            Return m_ParameterDriverInterfaceTag.m_PollingRate
        End Get
        Set(value As Double)
            ' The six-argument constructor takes polling rate, keep-item-on-scan, enable device
            ' read, device read tag, enable comm and enable comm tag, in that order. Each setter
            ' below passes value in its own slot.
            If m_ParameterDriverInterfaceTag IsNot Nothing Then
                ' The rate is stored as given, with no range check in this setter. Zero, negative
                ' and NaN values are kept. A NaN also passes the Not value = 1 test, since NaN
                ' compares unequal to everything.
                m_ParameterDriverInterfaceTag.m_PollingRate = value
            ElseIf Not value = 1 Then
                ' The True, False, "", False, "" after value are the other getters' Nothing
                ' defaults, so creating the object here changes no other read.
                m_ParameterDriverInterfaceTag = New ClassParameterDriverInterfaceTag(value, True, False, "", False, "")
            End If
            ' The Double is posted unchanged, so the tag receives 1 even when assigning 1 created
            ' no object.
            If isValueParam Then
                If CheckForNeedsPosting("DriverInterfacePollingRate") Then
                    ' Example: assigning 0.5 to a value parameter with no object first creates the
                    ' object holding 0.5, then posts 0.5 to the full path plus
                    ' .DriverInterfacePollingRate.
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DriverInterfacePollingRate", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmDriverInterfacePollingRate") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmDriverInterfacePollingRate", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmDriverInterfacePollingRate") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmDriverInterfacePollingRate", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmDriverInterfacePollingRate") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmDriverInterfacePollingRate", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmDriverInterfacePollingRate") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmDriverInterfacePollingRate", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmDriverInterfacePollingRate") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmDriverInterfacePollingRate", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmDriverInterfacePollingRate") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmDriverInterfacePollingRate", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' An inverse-default flag like ModbusZeroBasedAddressing, with the same store-then-post
    ''' sequence as the other driver-interface setters.
    ''' </summary>
    Public Property DriverInterfaceKeepItemOnScan As Boolean
        Get
            ' Defaults to True, so the object is created only when the value is False.
            If m_ParameterDriverInterfaceTag Is Nothing Then Return True
            Return m_ParameterDriverInterfaceTag.m_KeepItemOnScan
        End Get
        Set(value As Boolean)
            If m_ParameterDriverInterfaceTag IsNot Nothing Then
                m_ParameterDriverInterfaceTag.m_KeepItemOnScan = value
            ElseIf value = False Then
                ' Rate 1 and the remaining literals match the Nothing defaults of the other
                ' driver-interface getters.
                m_ParameterDriverInterfaceTag = New ClassParameterDriverInterfaceTag(1, value, False, "", False, "")
            End If
            ' With an existing object, both True and False are stored and posted. Without one,
            ' True stores nothing but is still posted.
            If isValueParam Then
                If CheckForNeedsPosting("DriverInterfaceKeepItemOnScan") Then
                    ' Example: assigning False with no object creates one holding rate 1 and
                    ' keep-item-on-scan False, then posts False to the full path plus
                    ' .DriverInterfaceKeepItemOnScan.
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DriverInterfaceKeepItemOnScan", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmDriverInterfaceKeepItemOnScan") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmDriverInterfaceKeepItemOnScan", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmDriverInterfaceKeepItemOnScan") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmDriverInterfaceKeepItemOnScan", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmDriverInterfaceKeepItemOnScan") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmDriverInterfaceKeepItemOnScan", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmDriverInterfaceKeepItemOnScan") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmDriverInterfaceKeepItemOnScan", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmDriverInterfaceKeepItemOnScan") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmDriverInterfaceKeepItemOnScan", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmDriverInterfaceKeepItemOnScan") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmDriverInterfaceKeepItemOnScan", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Shares m_ParameterDriverInterfaceTag with the five other driver-interface properties.
    ''' Enabling device read therefore also makes DeviceReadTag, EnableComm and the rest read from
    ''' that object, all still at their defaults.
    ''' </summary>
    Public Property DriverInterfaceEnableDeviceRead As Boolean
        Get
            ' Default False. Every other driver-interface constructor call in this file passes
            ' False in the enable-device-read slot to match.
            If m_ParameterDriverInterfaceTag Is Nothing Then Return False
            Return m_ParameterDriverInterfaceTag.m_EnableDeviceRead
        End Get
        Set(value As Boolean)
            If m_ParameterDriverInterfaceTag IsNot Nothing Then
                m_ParameterDriverInterfaceTag.m_EnableDeviceRead = value
            ElseIf value Then
                ' Created only for True. Assigning False while no object exists stores nothing but
                ' still posts.
                m_ParameterDriverInterfaceTag = New ClassParameterDriverInterfaceTag(1, True, value, "", False, "")
            End If
            ' Posting follows the same kind-flag order and naming as the Modbus setters, with the
            ' DriverInterfaceEnableDeviceRead suffix.
            If isValueParam Then
                If CheckForNeedsPosting("DriverInterfaceEnableDeviceRead") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DriverInterfaceEnableDeviceRead", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmDriverInterfaceEnableDeviceRead") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmDriverInterfaceEnableDeviceRead", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmDriverInterfaceEnableDeviceRead") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmDriverInterfaceEnableDeviceRead", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmDriverInterfaceEnableDeviceRead") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmDriverInterfaceEnableDeviceRead", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmDriverInterfaceEnableDeviceRead") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmDriverInterfaceEnableDeviceRead", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmDriverInterfaceEnableDeviceRead") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmDriverInterfaceEnableDeviceRead", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmDriverInterfaceEnableDeviceRead") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmDriverInterfaceEnableDeviceRead", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' String version of the lazy pattern: the empty string is the default value that creates
    ''' nothing.
    ''' </summary>
    Public Property DriverInterfaceDeviceReadTag As String
        Get
            ' Returns "" rather than Nothing while no object exists.
            If m_ParameterDriverInterfaceTag Is Nothing Then Return ""
            ' After creation, this returns whatever was stored. That can be Nothing if Nothing was
            ' assigned to an existing object, unlike the "" returned while no object exists.
            Return m_ParameterDriverInterfaceTag.m_DeviceReadTag
        End Get
        Set(value As String)
            If m_ParameterDriverInterfaceTag IsNot Nothing Then
                m_ParameterDriverInterfaceTag.m_DeviceReadTag = value
            ElseIf value <> "" Then
                ' Reached only for a non-empty string. VB string comparison treats Nothing as
                ' equal to "", so assigning Nothing while no object exists creates nothing, just
                ' like "".
                m_ParameterDriverInterfaceTag = New ClassParameterDriverInterfaceTag(1, True, False, value, False, "")
            End If
            ' The raw argument is what gets posted, Nothing included. No conversion to "" happens
            ' before publishing.
            If isValueParam Then
                If CheckForNeedsPosting("DriverInterfaceDeviceReadTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DriverInterfaceDeviceReadTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmDriverInterfaceDeviceReadTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmDriverInterfaceDeviceReadTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmDriverInterfaceDeviceReadTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmDriverInterfaceDeviceReadTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmDriverInterfaceDeviceReadTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmDriverInterfaceDeviceReadTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmDriverInterfaceDeviceReadTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmDriverInterfaceDeviceReadTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmDriverInterfaceDeviceReadTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmDriverInterfaceDeviceReadTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmDriverInterfaceDeviceReadTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmDriverInterfaceDeviceReadTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Besides storing and posting, this is the only setter in this group that reacts to a change,
    ''' by assigning EnableDriverInterfaceComm.
    ''' </summary>
    Public Property DriverInterfaceEnableComm As Boolean
        Get
            If m_ParameterDriverInterfaceTag Is Nothing Then Return False
            Return m_ParameterDriverInterfaceTag.m_EnableComm
        End Get
        Set(value As Boolean)
            ' Captured before the store so the change test at the end compares the old flag with
            ' the new one.
            Dim existingValue As Boolean
            If m_ParameterDriverInterfaceTag IsNot Nothing Then
                ' Capturing after the store would make existingValue always equal value, and
                ' EnableDriverInterfaceComm would then never be updated.
                existingValue = m_ParameterDriverInterfaceTag.m_EnableComm
                m_ParameterDriverInterfaceTag.m_EnableComm = value
            Else
                ' A missing object counts as "comm off", matching the getter default. Setting
                ' False here is therefore not a change, and setting True is.
                existingValue = False
                If value Then
                    ' Created only for True, with the other arguments at their Nothing defaults.
                    m_ParameterDriverInterfaceTag = New ClassParameterDriverInterfaceTag(1, True, False, "", value, "")
                End If
            End If
            ' Unlike the change test at the end, posting happens on every assignment, including
            ' one that repeats the current flag.
            If isValueParam Then
                If CheckForNeedsPosting("DriverInterfaceEnableComm") Then
                    ' Posts the new flag itself, not the inverted value later given to
                    ' EnableDriverInterfaceComm.
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DriverInterfaceEnableComm", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmDriverInterfaceEnableComm") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmDriverInterfaceEnableComm", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmDriverInterfaceEnableComm") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmDriverInterfaceEnableComm", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmDriverInterfaceEnableComm") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmDriverInterfaceEnableComm", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmDriverInterfaceEnableComm") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmDriverInterfaceEnableComm", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmDriverInterfaceEnableComm") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmDriverInterfaceEnableComm", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmDriverInterfaceEnableComm") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmDriverInterfaceEnableComm", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
            ' Runs after the configuration post. For example, a stored False set to True gives
            ' EnableDriverInterfaceComm = False, and setting True again leaves the field
            ' untouched. Assigning the same value never touches the field.
            If Not existingValue = value Then
                EnableDriverInterfaceComm = Not value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern as DriverInterfaceDeviceReadTag, filling the last constructor slot instead
    ''' of the fourth.
    ''' </summary>
    Public Property DriverInterfaceEnableCommTag As String
        Get
            If m_ParameterDriverInterfaceTag Is Nothing Then Return ""
            Return m_ParameterDriverInterfaceTag.m_EnableCommTag
        End Get
        Set(value As String)
            If m_ParameterDriverInterfaceTag IsNot Nothing Then
                m_ParameterDriverInterfaceTag.m_EnableCommTag = value
            ElseIf value <> "" Then
                ' Creates the object for a non-empty tag name with enable comm left False. Naming
                ' the tag does not switch communication on and does not touch
                ' EnableDriverInterfaceComm, since that happens only in the
                ' DriverInterfaceEnableComm setter.
                m_ParameterDriverInterfaceTag = New ClassParameterDriverInterfaceTag(1, True, False, "", False, value)
            End If
            If isValueParam Then
                If CheckForNeedsPosting("DriverInterfaceEnableCommTag") Then
                    ' Example: a digital alarm parameter posts the tag name to the full path plus
                    ' .DigitalAlarmDriverInterfaceEnableCommTag when CheckForNeedsPosting agrees.
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DriverInterfaceEnableCommTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmDriverInterfaceEnableCommTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmDriverInterfaceEnableCommTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmDriverInterfaceEnableCommTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmDriverInterfaceEnableCommTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmDriverInterfaceEnableCommTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmDriverInterfaceEnableCommTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmDriverInterfaceEnableCommTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmDriverInterfaceEnableCommTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmDriverInterfaceEnableCommTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmDriverInterfaceEnableCommTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmDriverInterfaceEnableCommTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmDriverInterfaceEnableCommTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' (Optional, default = false) If set to true, the device statistic counters for the parameter will reset when the device tag which is specified in th QualityStatsResetTag goes to a value of true.
    ''' </summary>
    Public Property QualityStatsResetByTag As Boolean
        Get
            ' Unlike the driver-interface settings, this reads a plain field, so there is no
            ' Nothing-object default to keep in step with sibling setters.
            Return m_QualityStatsResetByTag
        End Get
        Set(value As Boolean)
            ' Stored on every assignment before any posting, with no change test.
            m_QualityStatsResetByTag = value
            ' Only the value parameter posts this setting. On alarm parameters the value is stored
            ' but never published.
            If isValueParam Then
                ' Posted under the name QualityStatsResetByTag with no alarm-kind prefix, because
                ' only the value-parameter branch exists here.
                If CheckForNeedsPosting("QualityStatsResetByTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".QualityStatsResetByTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' (Optional) If QualityStatsResetByTag has been set to true, this tag is the driver tag that will cause the parameter to reset when that tag transitions to a value of true.
    ''' </summary>
    Public Property QualityStatsResetTag As String
        Get
            ' Plain field. It returns Nothing after Nothing is assigned, since the setter stores
            ' any string unchanged.
            Return m_QualityStatsResetTag
        End Get
        Set(value As String)
            m_QualityStatsResetTag = value
            ' Like QualityStatsResetByTag, this is published only for the value parameter.
            If isValueParam Then
                ' Example: with full path Tank1.Level, a value parameter posts the reset tag name
                ' to Tank1.Level.QualityStatsResetTag when CheckForNeedsPosting agrees.
                If CheckForNeedsPosting("QualityStatsResetTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".QualityStatsResetTag", value, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored in a plain field for every kind of parameter. The posted suffix is Tag, prefixed by
    ''' the alarm kind for alarm parameters.
    ''' </summary>
    Public Property TagClientItem As String
        Get
            Return m_TagClientItem
        End Get
        Set(value As String)
            ' Moving this assignment below the posting chain would publish the previous item,
            ' because every post in this setter sends m_TagClientItem.
            m_TagClientItem = value
            If isValueParam Then
                ' Posted under the suffix "Tag" (or "<Alarm>Tag"), not "TagClientItem".
                ' CheckForNeedsPosting receives that same shorter name.
                If CheckForNeedsPosting("Tag") Then
                    ' Posts the field, not value. It was assigned just above, so both are the same
                    ' here.
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".Tag", m_TagClientItem, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighHighParam Then
                ' Example: a high-high alarm parameter with full path Tank1.Level posts its client
                ' item to Tank1.Level.HighHighAlarmTag.
                If CheckForNeedsPosting("HighHighAlarmTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmTag", m_TagClientItem, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmTag", m_TagClientItem, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmTag", m_TagClientItem, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmTag", m_TagClientItem, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmTag", m_TagClientItem, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            ElseIf isROCParam Then
                ' As in the other setters, when none of the kind flags is set, no branch runs. The
                ' field is still updated but nothing is published.
                If CheckForNeedsPosting("ROCAlarmTag") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmTag", m_TagClientItem, m_CommonTime, True, OPCAreaID.Configuration)
                End If
            End If
        End Set
    End Property

End Class
