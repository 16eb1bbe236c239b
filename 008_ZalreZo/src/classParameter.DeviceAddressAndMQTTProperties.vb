' Exposes a parameter's device-address settings (Modbus, CAN bus, AB Logix, Siemens) and its MQTT
' and Sparkplug B settings as flat properties backed by optional per-protocol tag objects. Every
' property except KafkaTopic returns a fixed default while its backing object is Nothing, writes
' into that object when it exists, and creates it only when the new value differs from that
' default, so parameters that keep defaults never allocate one. The Modbus, AB Logix and
' Siemens-address setters then post the new value to a client tag under m_FullTagPath, with a
' suffix chosen by the first true parameter-kind flag and gated by CheckForNeedsPosting. The
' Sparkplug B host setters and Deleting call ModuleCommon_Processing.HostTagChanged when the host
' address changes, comparing the GetSpBTopic result before and after the write where they take
' one.
Imports OASIS.DS
Imports System
Imports System.Runtime.Serialization
Imports ToolboxVB

Partial Class ClassParameter
    Implements ISerializable


    ''' <summary>
    ''' Word count for string values, falling back to 2 while there is no Modbus tag; the setter
    ''' leaves m_ParameterModbusTag Nothing when given 2, so a parameter without Modbus settings
    ''' stays without a tag object.
    ''' </summary>
    Public Property ModbusNumberOfWordsForString As Integer
        Get
            If m_ParameterModbusTag Is Nothing Then
                Return 2
            Else
                Return m_ParameterModbusTag.m_ModbusNumberOfWordsForString
            End If
        End Get
        Set(value As Integer)
            If m_ParameterModbusTag IsNot Nothing Then
                m_ParameterModbusTag.m_ModbusNumberOfWordsForString = value
            ElseIf value <> 2 Then
                ' The constructor's other arguments match the fallbacks the sibling getters return
                ' (words for string in the 4th position, max words 125 in the 5th, address 1 in
                ' the 6th, max bits 2000 in the 11th), so creating the tag here leaves every other
                ' Modbus property reporting the same value as before.
                m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, value, 125, 1, 0, False, False, True, 2000, False)
            End If
            ' Posting runs whether or not the tag was created; for example, setting 2 on a
            ' parameter with no Modbus tag keeps the tag Nothing but can still post 2. The ElseIf
            ' chain posts under the first true kind flag only, and nothing is posted when none of
            ' the seven flags is set.
            If isValueParam Then
                ' The name given to CheckForNeedsPosting is the same text as the suffix appended
                ' to m_FullTagPath, with the alarm kind as prefix for the alarm variants; a rename
                ' has to change both strings together.
                If CheckForNeedsPosting("ModbusNumberOfWordsForString") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ModbusNumberOfWordsForString"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmModbusNumberOfWordsForString") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighHighAlarmModbusNumberOfWordsForString"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmModbusNumberOfWordsForString") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighAlarmModbusNumberOfWordsForString"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmModbusNumberOfWordsForString") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowAlarmModbusNumberOfWordsForString"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmModbusNumberOfWordsForString") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowLowAlarmModbusNumberOfWordsForString"), value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmModbusNumberOfWordsForString") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".DigitalAlarmModbusNumberOfWordsForString"), value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmModbusNumberOfWordsForString") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ROCAlarmModbusNumberOfWordsForString"), value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maximum words per Modbus request, 125 while there is no Modbus tag; same
    ''' create-only-when-not-default and posting pattern as ModbusNumberOfWordsForString.
    ''' </summary>
    Public Property ModbusMaxWordsPerPacket As Integer
        Get
            If m_ParameterModbusTag Is Nothing Then
                Return 125
            Else
                Return m_ParameterModbusTag.m_ModbusMaxWordsPerPacket
            End If
        End Get
        Set(value As Integer)
            If m_ParameterModbusTag IsNot Nothing Then
                m_ParameterModbusTag.m_ModbusMaxWordsPerPacket = value
            ElseIf value <> 125 Then
                ' The new value lands in the 5th constructor argument; the 4th stays 2 so
                ' ModbusNumberOfWordsForString still reads its default afterwards.
                m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, value, 1, 0, False, False, True, 2000, False)
            End If
            ' Same kind-flag chain as above, with MaxWordsPerPacket suffixes.
            If isValueParam Then
                If CheckForNeedsPosting("ModbusMaxWordsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ModbusMaxWordsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmModbusMaxWordsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighHighAlarmModbusMaxWordsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmModbusMaxWordsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighAlarmModbusMaxWordsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmModbusMaxWordsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowAlarmModbusMaxWordsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmModbusMaxWordsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowLowAlarmModbusMaxWordsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmModbusMaxWordsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".DigitalAlarmModbusMaxWordsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmModbusMaxWordsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ROCAlarmModbusMaxWordsPerPacket"), value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maximum bits per Modbus request, 2000 while there is no Modbus tag; setting 2000 on a
    ''' tagless parameter only posts and creates nothing.
    ''' </summary>
    Public Property ModbusMaxBitsPerPacket As Integer
        Get
            If m_ParameterModbusTag Is Nothing Then
                Return 2000
            Else
                Return m_ParameterModbusTag.m_ModbusMaxBitsPerPacket
            End If
        End Get
        Set(value As Integer)
            If m_ParameterModbusTag IsNot Nothing Then
                m_ParameterModbusTag.m_ModbusMaxBitsPerPacket = value
            ElseIf value <> 2000 Then
                ' The value goes in the 11th constructor argument, the same position that carries
                ' 2000 in the other Modbus setters.
                m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 1, 0, False, False, True, value, False)
            End If
            ' Posting chain identical in shape to the two properties above, keyed on
            ' MaxBitsPerPacket names.
            If isValueParam Then
                If CheckForNeedsPosting("ModbusMaxBitsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ModbusMaxBitsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmModbusMaxBitsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighHighAlarmModbusMaxBitsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmModbusMaxBitsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighAlarmModbusMaxBitsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmModbusMaxBitsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowAlarmModbusMaxBitsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmModbusMaxBitsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowLowAlarmModbusMaxBitsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmModbusMaxBitsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".DigitalAlarmModbusMaxBitsPerPacket"), value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmModbusMaxBitsPerPacket") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ROCAlarmModbusMaxBitsPerPacket"), value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Modbus address, 1 while there is no Modbus tag, so a tagless parameter reports address 1
    ''' rather than 0.
    ''' </summary>
    Public Property ModbusAddress As Integer
        Get
            If m_ParameterModbusTag Is Nothing Then
                Return 1
            Else
                Return m_ParameterModbusTag.m_ModbusAddress
            End If
        End Get
        Set(value As Integer)
            If m_ParameterModbusTag IsNot Nothing Then
                m_ParameterModbusTag.m_ModbusAddress = value
            ElseIf value <> 1 Then
                ' The address is the 6th constructor argument; the leading 1 is a separate
                ' argument that every Modbus setter here passes unchanged.
                m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, value, 0, False, False, True, 2000, False)
            End If
            ' Posted under the ModbusAddress suffix for value parameters and alarm-prefixed names
            ' otherwise, as in the other Modbus setters.
            If isValueParam Then
                If CheckForNeedsPosting("ModbusAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ModbusAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmModbusAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighHighAlarmModbusAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmModbusAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighAlarmModbusAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmModbusAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowAlarmModbusAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmModbusAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowLowAlarmModbusAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmModbusAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".DigitalAlarmModbusAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmModbusAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ROCAlarmModbusAddress"), value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' CAN bus block number, 0 without a CAN tag; unlike the Modbus properties, none of the CAN
    ''' setters posts a client tag.
    ''' </summary>
    Public Property CANBusBlockNumber As Integer
        Get
            If m_ParameterCANBusTag Is Nothing Then
                Return 0
            Else
                Return m_ParameterCANBusTag.m_BlockNumber
            End If
        End Get
        Set(value As Integer)
            If m_ParameterCANBusTag IsNot Nothing Then
                m_ParameterCANBusTag.m_BlockNumber = value
            ElseIf value <> 0 Then
                ' Constructor order is block number, index, block type; index 1 and Binary match
                ' the CANBusIndex and CANBusBlockType getters' fallbacks.
                m_ParameterCANBusTag = New ClassParameterCANBusTag(value, 1, ClassParameterCANBusTag.CANBusBlockTypes.Binary)
            End If
        End Set
    End Property

    ''' <summary>
    ''' CAN bus index with fallback 1; setting 1 on a tagless parameter does nothing.
    ''' </summary>
    Public Property CANBusIndex As Integer
        Get
            If m_ParameterCANBusTag Is Nothing Then
                Return 1
            Else
                Return m_ParameterCANBusTag.m_Index
            End If
        End Get
        Set(value As Integer)
            If m_ParameterCANBusTag IsNot Nothing Then
                m_ParameterCANBusTag.m_Index = value
            ElseIf value <> 1 Then
                ' Block number 0 and Binary keep the sibling getters reporting their defaults.
                m_ParameterCANBusTag = New ClassParameterCANBusTag(0, value, ClassParameterCANBusTag.CANBusBlockTypes.Binary)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Block type, Binary without a CAN tag.
    ''' </summary>
    Public Property CANBusBlockType As ClassParameterCANBusTag.CANBusBlockTypes
        Get
            If m_ParameterCANBusTag Is Nothing Then
                Return ClassParameterCANBusTag.CANBusBlockTypes.Binary
            Else
                Return m_ParameterCANBusTag.m_BlockType
            End If
        End Get
        Set(value As ClassParameterCANBusTag.CANBusBlockTypes)
            If m_ParameterCANBusTag IsNot Nothing Then
                m_ParameterCANBusTag.m_BlockType = value
            ElseIf value <> 0 Then
                m_ParameterCANBusTag = New ClassParameterCANBusTag(0, 1, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Logix tag address, empty without an AB Logix tag; because Visual Basic string comparison
    ''' treats Nothing as equal to "", assigning Nothing to a tagless parameter creates no tag.
    ''' </summary>
    Public Property ABLogixAddress As String
        Get
            If m_ParameterABLogixTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterABLogixTag.m_ABLogixAddress
            End If
        End Get
        Set(value As String)
            If m_ParameterABLogixTag IsNot Nothing Then
                m_ParameterABLogixTag.m_ABLogixAddress = value
            ElseIf value <> "" Then
                ' New AB Logix tags start with the AUTO data type and the given address.
                m_ParameterABLogixTag = New ClassParameterABLogixTag(ClassOASProperties.ABLogixDataTypes.AUTO, value)
            End If
            ' The client-tag suffix here is ABAddress, not the property name, and the
            ' CheckForNeedsPosting names follow the same spelling.
            If isValueParam Then
                If CheckForNeedsPosting("ABAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ABAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmABAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighHighAlarmABAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmABAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighAlarmABAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmABAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowAlarmABAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmABAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowLowAlarmABAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmABAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".DigitalAlarmABAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmABAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ROCAlarmABAddress"), value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Siemens address, empty without a Siemens tag; Nothing is treated like "" and creates no tag.
    ''' </summary>
    Public Property SiemensAddress As String
        Get
            If m_ParameterSiemensTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterSiemensTag.m_Address
            End If
        End Get
        Set(value As String)
            If m_ParameterSiemensTag IsNot Nothing Then
                m_ParameterSiemensTag.m_Address = value
            ElseIf value <> "" Then
                ' Int16 and length 254 match the SiemensDataType and SiemensStringLength
                ' fallbacks, so those properties read unchanged after the tag is created.
                m_ParameterSiemensTag = New ClassParameterSiemensTag(ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int16, value, 254)
            End If
            ' Of the three Siemens properties only the address is posted to client tags.
            If isValueParam Then
                If CheckForNeedsPosting("SiemensAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".SiemensAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmSiemensAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighHighAlarmSiemensAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmSiemensAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".HighAlarmSiemensAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmSiemensAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowAlarmSiemensAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmSiemensAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".LowLowAlarmSiemensAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmSiemensAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".DigitalAlarmSiemensAddress"), value, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmSiemensAddress") Then
                    OASClientTags.UpdateClientTagData((m_FullTagPath & ".ROCAlarmSiemensAddress"), value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Siemens string length, 254 without a Siemens tag; no posting.
    ''' </summary>
    Public Property SiemensStringLength As Integer
        Get
            If m_ParameterSiemensTag Is Nothing Then
                Return 254
            Else
                Return m_ParameterSiemensTag.m_SiemensStringLength
            End If
        End Get
        Set(value As Integer)
            If m_ParameterSiemensTag IsNot Nothing Then
                m_ParameterSiemensTag.m_SiemensStringLength = value
            ElseIf value <> 254 Then
                ' Created with an empty address and Int16, so SiemensAddress still reads "" and
                ' SiemensDataType still reads Int16.
                m_ParameterSiemensTag = New ClassParameterSiemensTag(ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int16, "", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Siemens data type, Int16 without a Siemens tag; the setter compares against Int16 itself, so
    ''' assigning Int16 to a tagless parameter creates nothing.
    ''' </summary>
    Public Property SiemensDataType As ClassParameterSiemensTag.SiemensDataTypes
        Get
            If m_ParameterSiemensTag Is Nothing Then
                Return ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int16
            Else
                Return m_ParameterSiemensTag.m_SiemensDataType
            End If
        End Get
        Set(value As ClassParameterSiemensTag.SiemensDataTypes)
            If m_ParameterSiemensTag IsNot Nothing Then
                m_ParameterSiemensTag.m_SiemensDataType = value
            ElseIf value <> ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int16 Then
                ' Empty address and length 254 keep the sibling Siemens getters at their
                ' fallbacks.
                m_ParameterSiemensTag = New ClassParameterSiemensTag(value, "", 254)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain field wrapper: no default substitution, no tag object and no posting.
    ''' </summary>
    Public Property KafkaTopic As String
        Get
            Return m_KafkaTopic
        End Get
        Set(value As String)
            m_KafkaTopic = value
        End Set
    End Property

    ''' <summary>
    ''' MQTT topic, empty without an MQTT tag; none of the MQTT or Sparkplug B client setters posts
    ''' a client tag.
    ''' </summary>
    Public Property MQTTTopic As String
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterMQTTTag.m_Topic
            End If
        End Get
        Set(value As String)
            If m_ParameterMQTTTag IsNot Nothing Then
                m_ParameterMQTTTag.m_Topic = value
            ElseIf value <> "" Then
                ' Constructor order is QoS, topic, timeout, include timestamp, include quality,
                ' then client group, edge node, device and metric, then host group, edge node,
                ' device and metric; each MQTT setter below fills only its own slot and leaves the
                ' rest at the fallbacks the getters return.
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, value, 0, False, False, "", "", "", "", "", "", "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' QoS, AtMostOnce without an MQTT tag.
    ''' </summary>
    Public Property MQTTQoS As ClassParameterMQTTTag.QoSTypes
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ClassParameterMQTTTag.QoSTypes.AtMostOnce
            Else
                Return m_ParameterMQTTTag.m_QoS
            End If
        End Get
        Set(value As ClassParameterMQTTTag.QoSTypes)
            If m_ParameterMQTTTag IsNot Nothing Then
                m_ParameterMQTTTag.m_QoS = value
            ElseIf value <> 0 Then
                m_ParameterMQTTTag = New ClassParameterMQTTTag(value, "", 0, False, False, "", "", "", "", "", "", "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Topic timeout, 0 without an MQTT tag; only a nonzero value creates the tag.
    ''' </summary>
    Public Property MQTTTopicTimeout As Double
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return 0
            Else
                Return m_ParameterMQTTTag.m_TopicTimeout
            End If
        End Get
        Set(value As Double)
            If m_ParameterMQTTTag IsNot Nothing Then
                m_ParameterMQTTTag.m_TopicTimeout = value
            ElseIf value <> 0 Then
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", value, False, False, "", "", "", "", "", "", "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Timestamp flag, False without an MQTT tag; assigning False to a tagless parameter creates
    ''' nothing.
    ''' </summary>
    Public Property MQTTIncludeTimeStamp As Boolean
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return False
            Else
                Return m_ParameterMQTTTag.m_IncludeTimeStamp
            End If
        End Get
        Set(value As Boolean)
            If m_ParameterMQTTTag IsNot Nothing Then
                m_ParameterMQTTTag.m_IncludeTimeStamp = value
            ElseIf value Then
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, value, False, "", "", "", "", "", "", "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Quality flag with the same False-default, create-on-True rule.
    ''' </summary>
    Public Property MQTTIncludeQuality As Boolean
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return False
            Else
                Return m_ParameterMQTTTag.m_IncludeQuality
            End If
        End Get
        Set(value As Boolean)
            If m_ParameterMQTTTag IsNot Nothing Then
                m_ParameterMQTTTag.m_IncludeQuality = value
            ElseIf value Then
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, False, value, "", "", "", "", "", "", "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sparkplug B client group ID; this and the next three client IDs only store the value, with
    ''' none of the change notification done by the host properties.
    ''' </summary>
    Public Property SpBClientGroupID As String
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterMQTTTag.m_SpBClientGroupID
            End If
        End Get
        Set(value As String)
            If m_ParameterMQTTTag IsNot Nothing Then
                m_ParameterMQTTTag.m_SpBClientGroupID = value
            ElseIf value <> "" Then
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, False, False, value, "", "", "", "", "", "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Client edge node ID, empty without an MQTT tag.
    ''' </summary>
    Public Property SpBClientEdgeNodeID As String
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterMQTTTag.m_SpBClientEdgeNodeID
            End If
        End Get
        Set(value As String)
            If m_ParameterMQTTTag IsNot Nothing Then
                m_ParameterMQTTTag.m_SpBClientEdgeNodeID = value
            ElseIf value <> "" Then
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, False, False, "", value, "", "", "", "", "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Client device ID, empty without an MQTT tag.
    ''' </summary>
    Public Property SpBClientDeviceID As String
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterMQTTTag.m_SpBClientDeviceID
            End If
        End Get
        Set(value As String)
            If m_ParameterMQTTTag IsNot Nothing Then
                m_ParameterMQTTTag.m_SpBClientDeviceID = value
            ElseIf value <> "" Then
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, False, False, "", "", value, "", "", "", "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Client metric name, empty without an MQTT tag.
    ''' </summary>
    Public Property SpBClientMetricName As String
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterMQTTTag.m_SpBClientMetricName
            End If
        End Get
        Set(value As String)
            If m_ParameterMQTTTag IsNot Nothing Then
                m_ParameterMQTTTag.m_SpBClientMetricName = value
            ElseIf value <> "" Then
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, False, False, "", "", "", value, "", "", "", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sparkplug B host group ID; a change can move the host topic, so the setter compares topics
    ''' and notifies ModuleCommon_Processing.
    ''' </summary>
    Public Property SpBHostGroupID As String
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterMQTTTag.m_SpBHostGroupID
            End If
        End Get
        Set(value As String)
            Dim Changed As Boolean = False, PreviousHostTopic As String = ""
            If m_ParameterMQTTTag IsNot Nothing Then
                ' The previous topic is taken before the write at the next steps; when the old
                ' group ID is empty it stays "" and the new topic is compared against "".
                If m_ParameterMQTTTag.m_SpBHostGroupID <> "" Then PreviousHostTopic = GetSpBTopic()
                ' Assigning the value already stored leaves Changed False, so no topic is computed
                ' and nothing is notified.
                If m_ParameterMQTTTag.m_SpBHostGroupID <> value Then Changed = True
                m_ParameterMQTTTag.m_SpBHostGroupID = value
            ElseIf value <> "" Then
                ' Group ID goes in the 10th constructor argument; all other host fields start
                ' empty.
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, False, False, "", "", "", "", value, "", "", "")
                Changed = True
            End If
            ' Notification needs both a changed ID and a different topic; for example, changing
            ' the group from "A" to "B" notifies only when GetSpBTopic returns different text for
            ' the two states.
            If Changed Then
                Dim CurrentHostTopic As String = GetSpBTopic()
                If PreviousHostTopic <> CurrentHostTopic Then
                    ModuleCommon_Processing.HostTagChanged()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raises the host-change notice when a parameter with group, edge node and metric name all set
    ''' is removed; the host device ID is not checked, and a parameter with no MQTT tag reads ""
    ''' through the getters and raises nothing.
    ''' </summary>
    Friend Sub Deleting()

        If SpBHostGroupID <> "" AndAlso SpBHostEdgeNodeID <> "" AndAlso SpBHostMetricName <> "" Then
            ModuleCommon_Processing.HostTagChanged()
        End If
    End Sub

    ''' <summary>
    ''' Host edge node ID, with the same before/after topic comparison as SpBHostGroupID.
    ''' </summary>
    Public Property SpBHostEdgeNodeID As String
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterMQTTTag.m_SpBHostEdgeNodeID
            End If
        End Get
        Set(value As String)
            Dim Changed As Boolean = False, PreviousHostTopic As String = ""
            If m_ParameterMQTTTag IsNot Nothing Then
                ' As with the group, an empty old edge node ID leaves the previous topic as "".
                If m_ParameterMQTTTag.m_SpBHostEdgeNodeID <> "" Then PreviousHostTopic = GetSpBTopic()
                If m_ParameterMQTTTag.m_SpBHostEdgeNodeID <> value Then Changed = True
                m_ParameterMQTTTag.m_SpBHostEdgeNodeID = value
            ElseIf value <> "" Then
                ' Edge node ID is the 11th constructor argument.
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, False, False, "", "", "", "", "", value, "", "")
                Changed = True
            End If
            ' HostTagChanged runs only for a changed ID whose topic text also differs.
            If Changed Then
                Dim CurrentHostTopic As String = GetSpBTopic()
                If PreviousHostTopic <> CurrentHostTopic Then
                    ModuleCommon_Processing.HostTagChanged()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Host device ID; unlike the group and edge node setters, the previous topic is taken whenever
    ''' the MQTT tag exists, even when the old device ID is empty.
    ''' </summary>
    Public Property SpBHostDeviceID As String
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterMQTTTag.m_SpBHostDeviceID
            End If
        End Get
        Set(value As String)
            Dim Changed As Boolean = False, PreviousHostTopic As String = ""
            If m_ParameterMQTTTag IsNot Nothing Then
                ' Taken before the write so the comparison at the end sees the old and new topic.
                PreviousHostTopic = GetSpBTopic()
                If m_ParameterMQTTTag.m_SpBHostDeviceID <> value Then Changed = True
                m_ParameterMQTTTag.m_SpBHostDeviceID = value
            ElseIf value <> "" Then
                ' Device ID is the 12th constructor argument; with a new tag the previous topic is
                ' "" and the new topic is compared against that.
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, False, False, "", "", "", "", "", "", value, "")
                Changed = True
            End If
            If Changed Then
                Dim CurrentHostTopic As String = GetSpBTopic()
                If PreviousHostTopic <> CurrentHostTopic Then
                    ModuleCommon_Processing.HostTagChanged()
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Host metric name; any change notifies directly with no topic comparison, including the
    ''' creation of a new MQTT tag.
    ''' </summary>
    Public Property SpBHostMetricName As String
        Get
            If m_ParameterMQTTTag Is Nothing Then
                Return ""
            Else
                Return m_ParameterMQTTTag.m_SpBHostMetricName
            End If
        End Get
        Set(value As String)
            Dim Changed As Boolean = False
            If m_ParameterMQTTTag IsNot Nothing Then
                ' A repeated assignment of the same name leaves Changed False and sends no notice.
                If m_ParameterMQTTTag.m_SpBHostMetricName <> value Then Changed = True
                m_ParameterMQTTTag.m_SpBHostMetricName = value
            ElseIf value <> "" Then
                ' Metric name is the 13th and last constructor argument.
                m_ParameterMQTTTag = New ClassParameterMQTTTag(ClassParameterMQTTTag.QoSTypes.AtMostOnce, "", 0, False, False, "", "", "", "", "", "", "", value)
                Changed = True
            End If
            If Changed Then
                ModuleCommon_Processing.HostTagChanged()
            End If
        End Set
    End Property

End Class
