' Holds one parameter's source-specific settings for MTConnect, BACnet, Raspberry Pi pins and
' database sources. Most properties delegate to a tag object that stays Nothing until a setter
' first needs it; getters return fixed defaults while it is absent. The database setters also post
' the new value to a client tag whose name depends on which role flag is set. UpdateTableName and
' UpdateWhereString store values arriving from another tag and, on a change, queue this parameter
' for driver re-registration. TableNameToUse and WhereStringToUse later pick the effective value
' and can record it as the last one used, which is what the change check compares against.
#If CONFIG = "Debug" Then
#Const OASDEBUG = 1
#Else
#Const OASDEBUG = 0
#End If

Imports AutomatedSolutions
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Text.Json

Partial Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable

#Region " Class Specific Variables"
    ''' <summary>
    ''' Prefix for the client tag names posted by the database setters, e.g. m_FullTagPath &amp;
    ''' ".TableName" or m_FullTagPath &amp; ".HighAlarmFieldName".
    ''' </summary>
    Private m_FullTagPath As String

    ''' <summary>
    ''' The role flags below are tested in this order by every database setter: isValueParam,
    ''' HighHigh, High, Low, LowLow, Digital, ROC. Only the first one that is True picks the posted
    ''' suffix. If none is True, nothing is posted.
    ''' </summary>
    Private isValueParam As Boolean

    Private isHighHighParam As Boolean

    Private isHighParam As Boolean

    Private isLowParam As Boolean

    Private isLowLowParam As Boolean

    Private isDigitalParam As Boolean

    Private isROCParam As Boolean

    ''' <summary>
    ''' Key this parameter is stored under in the shared add and remove lists when a dynamic table
    ''' name or where string changes.
    ''' </summary>
    Private m_FullTagPathWithParameter As String

    ''' <summary>
    ''' UpdateTableName and UpdateWhereString queue driver changes only when this equals
    ''' ParameterSourceType.Database.
    ''' </summary>
    Private m_ParameterSource As ClassParameter.ParameterSourceType

    ''' <summary>
    ''' Nothing until an MTConnect setter receives a non-empty or non-zero value. Until then the
    ''' MTConnect getters return "" or 0.
    ''' </summary>
    Private m_ParameterMTConnectTag As ClassParameterMTConnectTag

    ''' <summary>
    ''' Nothing until a database setter receives a non-default value. Every database getter and the
    ''' Update/ToUse members check it for Nothing first.
    ''' </summary>
    Private m_ParameterDatabaseTag As ClassParameterDatabaseTag

    ''' <summary>
    ''' Created only through EnsureBACnetTag. Any BACnet setter creates it, even when the value
    ''' being set equals the default.
    ''' </summary>
    Private m_ParameterBACnetTag As ClassParameterBACnetTag

    ''' <summary>
    ''' Last table name received from the tag named by TagForTableName. It is kept when a
    ''' bad-quality update arrives, and it is empty until the first good one.
    ''' </summary>
    Private m_TableNameToUse As String = ""
    ''' <summary>
    ''' Table name most recently returned by TableNameToUse(True). UpdateTableName compares incoming
    ''' values against it to decide whether to queue a driver refresh.
    ''' </summary>
    Private m_LastTableNameToUse As String = ""
    ''' <summary>
    ''' Where-string counterparts of the two table-name fields above, with the same update and
    ''' comparison rules.
    ''' </summary>
    Private m_WhereStringToUse As String = ""
    Private m_LastWhereStringToUse As String = ""

    ' raspberry PI
    Private m_BCMPin As BCMPins = BCMPins.GPIO5
    ''' <summary>
    ''' Plain stored values with defaults GPIO5 and Input. Unlike the other sources they have no
    ''' backing tag object and no posting.
    ''' </summary>
    Private m_PinMode As PinModes = PinModes.Input

#End Region ' Class Specific Variables

#Region " Parameter MT Connect Tag Properties"

    ''' <summary>
    ''' Every MTConnect setter follows one pattern. With an existing tag, the field is overwritten.
    ''' With no tag, an empty string or zero is ignored, so the getter keeps returning its default.
    ''' Any other value creates a DataItem tag that carries this one value in its constructor slot
    ''' and leaves every other slot "" or 0.
    ''' </summary>
    Property MTConnect_Statistic As String
        Get
            If (m_ParameterMTConnectTag Is Nothing) Then
                Return ""
            Else
                Return m_ParameterMTConnectTag.m_MTConnect_Statistic
            End If
        End Get
        Set(ByVal value As String)
            ' Updating an existing tag also stores "" here. This differs from the no-tag case,
            ' where "" is dropped.
            If Not (m_ParameterMTConnectTag Is Nothing) Then
                m_ParameterMTConnectTag.m_MTConnect_Statistic = value
            Else
                If value = "" Then
                    Exit Property
                End If
                ' Statistic is the seventh constructor argument. The sibling setters shift their
                ' value one slot to the right in property order, ending with CoordinateSystem as
                ' the fourteenth.
                m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", "", "",
                                                                         value, "", "", "", "", 0, 0, "")
            End If
        End Set
    End Property

    Property MTConnect_Representation As String
        Get
            If (m_ParameterMTConnectTag Is Nothing) Then
                Return ""
            Else
                Return m_ParameterMTConnectTag.m_MTConnect_Representation
            End If
        End Get
        Set(ByVal value As String)
            If Not (m_ParameterMTConnectTag Is Nothing) Then
                m_ParameterMTConnectTag.m_MTConnect_Representation = value
            Else
                If value = "" Then
                    Exit Property
                End If
                m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", "", "",
                                                                         "", value, "", "", "", 0, 0, "")
            End If
        End Set
    End Property

    Property MTConnect_NativeUnits As String
        Get
            If (m_ParameterMTConnectTag Is Nothing) Then
                Return ""
            Else
                Return m_ParameterMTConnectTag.m_MTConnect_NativeUnits
            End If
        End Get
        Set(ByVal value As String)
            If Not (m_ParameterMTConnectTag Is Nothing) Then
                m_ParameterMTConnectTag.m_MTConnect_NativeUnits = value
            Else
                If value = "" Then
                    Exit Property
                End If
                m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", "", "",
                                                                         "", "", value, "", "", 0, 0, "")
            End If
        End Set
    End Property

    Property MTConnect_Units As String
        Get
            If (m_ParameterMTConnectTag Is Nothing) Then
                Return ""
            Else
                Return m_ParameterMTConnectTag.m_MTConnect_Units
            End If
        End Get
        Set(ByVal value As String)
            If Not (m_ParameterMTConnectTag Is Nothing) Then
                m_ParameterMTConnectTag.m_MTConnect_Units = value
            Else
                If value = "" Then
                    Exit Property
                End If
                m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", "", "",
                                                                         "", "", "", value, "", 0, 0, "")
            End If
        End Set
    End Property

    Property MTConnect_NativeScale As String
        Get
            If (m_ParameterMTConnectTag Is Nothing) Then
                Return ""
            Else
                Return m_ParameterMTConnectTag.m_MTConnect_NativeScale
            End If
        End Get
        Set(ByVal value As String)
            If Not (m_ParameterMTConnectTag Is Nothing) Then
                m_ParameterMTConnectTag.m_MTConnect_NativeScale = value
            Else
                If value = "" Then
                    Exit Property
                End If
                m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", "", "",
                                                                         "", "", "", "", value, 0, 0, "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' For the numeric MTConnect properties, zero plays the role of the empty string. Setting 0
    ''' with no tag creates nothing, and the getter still returns 0.
    ''' </summary>
    Property MTConnect_SignificantDigits As Integer
        Get
            If (m_ParameterMTConnectTag Is Nothing) Then
                Return 0
            Else
                Return m_ParameterMTConnectTag.m_MTConnect_SignificantDigits
            End If
        End Get
        Set(ByVal value As Integer)
            If Not (m_ParameterMTConnectTag Is Nothing) Then
                m_ParameterMTConnectTag.m_MTConnect_SignificantDigits = value
            Else
                If value = 0 Then
                    Exit Property
                End If
                ' SignificantDigits occupies the twelfth constructor argument and SampleRate the
                ' thirteenth.
                m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", "", "",
                                                                         "", "", "", "", "", value, 0, "")
            End If
        End Set
    End Property

    Property MTConnect_SampleRate As Double
        Get
            If (m_ParameterMTConnectTag Is Nothing) Then
                Return 0
            Else
                Return m_ParameterMTConnectTag.m_MTConnect_SampleRate
            End If
        End Get
        Set(ByVal value As Double)
            If Not (m_ParameterMTConnectTag Is Nothing) Then
                m_ParameterMTConnectTag.m_MTConnect_SampleRate = value
            Else
                If value = 0 Then
                    Exit Property
                End If
                m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", "", "",
                                                                         "", "", "", "", "", 0, value, "")
            End If
        End Set
    End Property

    Property MTConnect_CoordinateSystem As String
        Get
            If (m_ParameterMTConnectTag Is Nothing) Then
                Return ""
            Else
                Return m_ParameterMTConnectTag.m_MTConnect_CoordinateSystem
            End If
        End Get
        Set(ByVal value As String)
            If Not (m_ParameterMTConnectTag Is Nothing) Then
                m_ParameterMTConnectTag.m_MTConnect_CoordinateSystem = value
            Else
                If value = "" Then
                    Exit Property
                End If
                m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem, "", "", "", "", "",
                                                                         "", "", "", "", "", 0, 0, value)
            End If
        End Set
    End Property
#End Region ' Parameter MT Connect Tag Properties

#Region " Parameter BACnet Tag Properties"
    ' Information specific to the BACnet driver used to read the values for this Parameter
    ' when Me.ParameterSource = ParameterSourceType.BACnet.
    '
    ' These properties delegate to m_ParameterBACnetTag.

    Property BACnet_DeviceInstance As UInteger
        Get
            ' Each BACnet getter's default matches the argument EnsureBACnetTag passes for the
            ' same field. Reading before and after a first write of some other property therefore
            ' gives the same value.
            If m_ParameterBACnetTag Is Nothing Then
                Return 0
            End If
            Return m_ParameterBACnetTag.m_DeviceInstance
        End Get
        Set(value As UInteger)
            ' Unlike the MTConnect setters, this always creates the tag. Assigning 0 still makes
            ' m_ParameterBACnetTag non-Nothing, which changes what BACnetAddressKey reads.
            EnsureBACnetTag()
            m_ParameterBACnetTag.m_DeviceInstance = value
        End Set
    End Property

    Property BACnet_ObjectType As ClassOASProperties.BACnetObjectTypes
        Get
            If m_ParameterBACnetTag Is Nothing Then
                Return ClassOASProperties.BACnetObjectTypes.AnalogInput
            End If
            Return m_ParameterBACnetTag.m_ObjectType
        End Get
        Set(value As ClassOASProperties.BACnetObjectTypes)
            EnsureBACnetTag()
            m_ParameterBACnetTag.m_ObjectType = value
        End Set
    End Property

    Property BACnet_ObjectInstance As UInteger
        Get
            If m_ParameterBACnetTag Is Nothing Then
                Return 0
            End If
            Return m_ParameterBACnetTag.m_ObjectInstance
        End Get
        Set(value As UInteger)
            EnsureBACnetTag()
            m_ParameterBACnetTag.m_ObjectInstance = value
        End Set
    End Property

    Property BACnet_Property As ClassOASProperties.BACnetPropertyTypes
        Get
            If m_ParameterBACnetTag Is Nothing Then
                Return ClassOASProperties.BACnetPropertyTypes.PresentValue
            End If
            Return m_ParameterBACnetTag.m_Property
        End Get
        Set(value As ClassOASProperties.BACnetPropertyTypes)
            EnsureBACnetTag()
            m_ParameterBACnetTag.m_Property = value
        End Set
    End Property

    Property BACnet_PropertyNumber As Integer
        Get
            If m_ParameterBACnetTag Is Nothing Then
                Return 0
            End If
            Return m_ParameterBACnetTag.m_PropertyNumber
        End Get
        Set(value As Integer)
            EnsureBACnetTag()
            m_ParameterBACnetTag.m_PropertyNumber = value
        End Set
    End Property

    Property BACnet_ArrayIndex As Integer
        Get
            If m_ParameterBACnetTag Is Nothing Then
                ' -1 is the array index used whenever no tag exists, both here and in
                ' BACnetAddressKey.
                Return -1
            End If
            Return m_ParameterBACnetTag.m_ArrayIndex
        End Get
        Set(value As Integer)
            EnsureBACnetTag()
            m_ParameterBACnetTag.m_ArrayIndex = value
        End Set
    End Property

    Property BACnet_WritePriority As Integer
        Get
            If m_ParameterBACnetTag Is Nothing Then
                ' 16 matches the write priority that EnsureBACnetTag gives a new tag.
                Return 16
            End If
            Return m_ParameterBACnetTag.m_WritePriority
        End Get
        Set(value As Integer)
            EnsureBACnetTag()
            m_ParameterBACnetTag.m_WritePriority = value
        End Set
    End Property

    Property BACnet_UseCOV As Boolean
        Get
            If m_ParameterBACnetTag Is Nothing Then
                Return False
            End If
            Return m_ParameterBACnetTag.m_UseCOV
        End Get
        Set(value As Boolean)
            EnsureBACnetTag()
            m_ParameterBACnetTag.m_UseCOV = value
        End Set
    End Property

    Property BACnet_ReleaseAfter As Double
        Get
            If m_ParameterBACnetTag Is Nothing Then
                Return 0
            End If
            Return m_ParameterBACnetTag.m_ReleaseAfter
        End Get
        Set(value As Double)
            EnsureBACnetTag()
            m_ParameterBACnetTag.m_ReleaseAfter = value
        End Set
    End Property

    ' Lazily create the BACnet tag when a property is set but the tag doesn't exist yet.
    Private Sub EnsureBACnetTag()
        ' Returns early so that an existing tag, and every value already set on it, is never
        ' replaced.
        If m_ParameterBACnetTag IsNot Nothing Then Exit Sub
        ' Arguments in order: device instance 0, AnalogInput, object instance 0, PresentValue,
        ' property number 0, array index -1, write priority 16, COV off. The BACnet getters return
        ' these same values while no tag exists.
        m_ParameterBACnetTag = New ClassParameterBACnetTag(0UI, ClassOASProperties.BACnetObjectTypes.AnalogInput, 0UI,
                                                         ClassOASProperties.BACnetPropertyTypes.PresentValue,
                                                         0, -1, 16, False)
    End Sub

    ' Build the address key for this parameter's BACnet tag.
    Friend Function BACnetAddressKey() As String
        ' Reads the field once into a local, so all five parts come from the same object even if
        ' the field is reassigned meanwhile.
        Dim bt = m_ParameterBACnetTag
        Dim objInst As UInteger = If(bt Is Nothing, 0UI, bt.m_ObjectInstance)
        Dim devInst As UInteger = If(bt Is Nothing, 0UI, bt.m_DeviceInstance)
        ' Object type is passed as its integer value. With no tag this uses a literal 0 rather
        ' than the BACnet_ObjectType getter default.
        Dim objType As Integer = If(bt Is Nothing, 0, CInt(bt.m_ObjectType))
        ' With no tag the property id is 85, the same value BACnetResolvedPropertyId falls back
        ' to. With a tag, the tag's ResolvedPropertyId supplies it, so BACnet_PropertyNumber
        ' matters only through that method.
        Dim propId As UInteger = If(bt Is Nothing, 85UI, bt.ResolvedPropertyId())
        Dim arrayIndex As Integer = If(bt Is Nothing, -1, bt.m_ArrayIndex)
        ' MakeKey combines device, type, object instance, property id and array index. Two
        ' parameters that agree on all five get the same key.
        Return ZalreZo.BACnetDriver.BACnetTagAddress.MakeKey(devInst, objType, objInst, propId, arrayIndex)
    End Function

    ' The resolved numeric property id of this parameter's BACnet tag.
    Friend Function BACnetResolvedPropertyId() As UInteger
        Dim bt = m_ParameterBACnetTag
        ' Same fallback as BACnetAddressKey: 85 when no tag exists, otherwise the tag's resolved
        ' id.
        Return If(bt Is Nothing, 85UI, bt.ResolvedPropertyId())
    End Function

    ' Flat array of the BACnet tag details passed to the driver interface.
    Friend Function BACnetDriverInterfaceTagDetails(ByVal deviceRead As Boolean) As Object()
        ' Ten slots, indices 0 to 9. Any consumer reads them by position, so the order below must
        ' not change. The values come from the public getters, so a parameter without a BACnet tag
        ' yields 0, AnalogInput, 0, 85, -1, 16, False in slots 1 to 7.
        Dim values As Object() = New Object(9) {}
        values(0) = Me.ParameterSource
        values(1) = Me.BACnet_DeviceInstance
        values(2) = CInt(Me.BACnet_ObjectType)
        values(3) = Me.BACnet_ObjectInstance
        ' Slot 4 carries the resolved id rather than the BACnet_Property enum or
        ' BACnet_PropertyNumber.
        values(4) = Me.BACnetResolvedPropertyId()
        values(5) = Me.BACnet_ArrayIndex
        values(6) = Me.BACnet_WritePriority
        values(7) = Me.BACnet_UseCOV
        ' timeSliceSeconds is 0 (continuous) when DriverInterfacePollingRate < 0.
        If deviceRead Then
            ' A device read always sends -1.0 in slot 8, whatever the polling rate.
            values(8) = -1.0
        Else
            Dim pollingRate As Double = Me.DriverInterfacePollingRate
            ' Negative polling rates are clamped. For example, -5 gives 0.0 and 2.5 gives 2.5, so
            ' slot 8 is never negative outside a device read.
            values(8) = If(pollingRate < 0, 0.0, pollingRate)
        End If

        ' Data type is sent as its integer value, not the enum, like the object type in slot 2.
        values(9) = CInt(Me.DataType)
        Return values
    End Function

#End Region ' Parameter BACnet Tag Properties

#Region " Parameter Raspberry PI Tag Properties"

    Property BCMPin As BCMPins
        Get
            Return m_BCMPin
        End Get
        Set(ByVal value As BCMPins)
            m_BCMPin = value
        End Set
    End Property

    Property PinMode As PinModes
        Get
            Return m_PinMode
        End Get
        Set(ByVal value As PinModes)
            m_PinMode = value
        End Set
    End Property

#End Region ' Parameter Raspberry PI Tag Properties


#Region " Parameter Database Properties"

    ''' <summary>
    ''' All five database setters share one shape. An existing tag is updated, and a missing tag is
    ''' created only for a non-default value. In every case the value is then posted to the client
    ''' tag chosen by the role flags. Setting "" with no tag creates nothing but is still posted.
    ''' </summary>
    Property TableName As String
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return ""
            Else
                Return m_ParameterDatabaseTag.m_TableName
            End If
        End Get
        Set(ByVal value As String)
            If Not (m_ParameterDatabaseTag Is Nothing) Then
                m_ParameterDatabaseTag.m_TableName = value
            ElseIf value <> "" Then
                ' Constructor slot order is table name, use-tag flag, tag for table name, field
                ' name, field type, then six more that this file never fills. Each database setter
                ' places its own value in its slot and keeps the rest at these defaults.
                m_ParameterDatabaseTag = New ClassParameterDatabaseTag(value, False, "", "", ClassOASProperties.DBFieldTypes.Double, "", False, "", "", False, "")
            End If

            If (isValueParam) Then
                ' CheckForNeedsPosting receives the name of the client tag suffix. Only when it
                ' returns True is the value written, stamped with m_CommonTime and passed with
                ' True and 192 as given.
                If (CheckForNeedsPosting("TableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isHighHighParam) Then
                If (CheckForNeedsPosting("HighHighAlarmTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isHighParam) Then
                If (CheckForNeedsPosting("HighAlarmTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isLowParam) Then
                If (CheckForNeedsPosting("LowAlarmTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isLowLowParam) Then
                If (CheckForNeedsPosting("LowLowAlarmTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isDigitalParam) Then
                If (CheckForNeedsPosting("DigitalAlarmTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isROCParam) Then
                If (CheckForNeedsPosting("ROCAlarmTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTableName", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' A tag is created only when True is assigned. False with no tag has the same effect as the
    ''' getter default.
    ''' </summary>
    Property UseTagValueForTableName As Boolean
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return False
            Else
                Return m_ParameterDatabaseTag.m_UseTagValueForTableName
            End If
        End Get
        Set(ByVal value As Boolean)
            If Not (m_ParameterDatabaseTag Is Nothing) Then
                m_ParameterDatabaseTag.m_UseTagValueForTableName = value
            ElseIf value Then
                m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", value, "", "", ClassOASProperties.DBFieldTypes.Double, "", False, "", "", False, "")
            End If

            If (isValueParam) Then
                If (CheckForNeedsPosting("UseTagValueForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".UseTagValueForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isHighHighParam) Then
                If (CheckForNeedsPosting("HighHighAlarmUseTagValueForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmUseTagValueForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isHighParam) Then
                If (CheckForNeedsPosting("HighAlarmUseTagValueForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmUseTagValueForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isLowParam) Then
                If (CheckForNeedsPosting("LowAlarmUseTagValueForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmUseTagValueForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isLowLowParam) Then
                If (CheckForNeedsPosting("LowLowAlarmUseTagValueForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmUseTagValueForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isDigitalParam) Then
                If (CheckForNeedsPosting("DigitalAlarmUseTagValueForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmUseTagValueForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isROCParam) Then
                If (CheckForNeedsPosting("ROCAlarmUseTagValueForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmUseTagValueForTableName", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Names the tag whose value UpdateTableName receives. Both this and UseTagValueForTableName
    ''' must be set before a dynamic table name is used.
    ''' </summary>
    Property TagForTableName As String
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return ""
            Else
                Return m_ParameterDatabaseTag.m_TagForTableName
            End If
        End Get
        Set(ByVal value As String)
            If Not (m_ParameterDatabaseTag Is Nothing) Then
                m_ParameterDatabaseTag.m_TagForTableName = value
            ElseIf value <> "" Then
                m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", False, value, "", ClassOASProperties.DBFieldTypes.Double, "", False, "", "", False, "")
            End If

            If (isValueParam) Then
                If (CheckForNeedsPosting("TagForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TagForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isHighHighParam) Then
                If (CheckForNeedsPosting("HighHighAlarmTagForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTagForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isHighParam) Then
                If (CheckForNeedsPosting("HighAlarmTagForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTagForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isLowParam) Then
                If (CheckForNeedsPosting("LowAlarmTagForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTagForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isLowLowParam) Then
                If (CheckForNeedsPosting("LowLowAlarmTagForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTagForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isDigitalParam) Then
                If (CheckForNeedsPosting("DigitalAlarmTagForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTagForTableName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isROCParam) Then
                If (CheckForNeedsPosting("ROCAlarmTagForTableName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTagForTableName", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    Property FieldName As String
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return ""
            Else
                Return m_ParameterDatabaseTag.m_FieldName
            End If
        End Get
        Set(ByVal value As String)
            If Not (m_ParameterDatabaseTag Is Nothing) Then
                m_ParameterDatabaseTag.m_FieldName = value
            ElseIf value <> "" Then
                m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", False, "", value, ClassOASProperties.DBFieldTypes.Double, "", False, "", "", False, "")
            End If

            If (isValueParam) Then
                If (CheckForNeedsPosting("FieldName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".FieldName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isHighHighParam) Then
                If (CheckForNeedsPosting("HighHighAlarmFieldName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmFieldName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isHighParam) Then
                If (CheckForNeedsPosting("HighAlarmFieldName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmFieldName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isLowParam) Then
                If (CheckForNeedsPosting("LowAlarmFieldName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmFieldName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isLowLowParam) Then
                If (CheckForNeedsPosting("LowLowAlarmFieldName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmFieldName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isDigitalParam) Then
                If (CheckForNeedsPosting("DigitalAlarmFieldName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmFieldName", value, m_CommonTime, True, 192)
                End If
            ElseIf (isROCParam) Then
                If (CheckForNeedsPosting("ROCAlarmFieldName")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmFieldName", value, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' DBFieldTypes.Double is the getter default and also the type a newly created tag gets from
    ''' the other setters.
    ''' </summary>
    Property FieldDataType As ClassOASProperties.DBFieldTypes
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return ClassOASProperties.DBFieldTypes.Double
            Else
                Return m_ParameterDatabaseTag.m_FieldDataType
            End If
        End Get
        Set(ByVal value As ClassOASProperties.DBFieldTypes)
            If Not (m_ParameterDatabaseTag Is Nothing) Then
                m_ParameterDatabaseTag.m_FieldDataType = value
            ElseIf value <> 0 Then
                m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", False, "", "", value, "", False, "", "", False, "")
            End If

            If (isValueParam) Then
                If (CheckForNeedsPosting("FieldDataType")) Then
                    ' The field type is posted by its enum name through ToString, not as a number.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".FieldDataType", value.ToString, m_CommonTime, True, 192)
                End If
            ElseIf (isHighHighParam) Then
                If (CheckForNeedsPosting("HighHighAlarmFieldDataType")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmFieldDataType", value.ToString, m_CommonTime, True, 192)
                End If
            ElseIf (isHighParam) Then
                If (CheckForNeedsPosting("HighAlarmFieldDataType")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmFieldDataType", value.ToString, m_CommonTime, True, 192)
                End If
            ElseIf (isLowParam) Then
                If (CheckForNeedsPosting("LowAlarmFieldDataType")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmFieldDataType", value.ToString, m_CommonTime, True, 192)
                End If
            ElseIf (isLowLowParam) Then
                If (CheckForNeedsPosting("LowLowAlarmFieldDataType")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmFieldDataType", value.ToString, m_CommonTime, True, 192)
                End If
            ElseIf (isDigitalParam) Then
                If (CheckForNeedsPosting("DigitalAlarmFieldDataType")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmFieldDataType", value.ToString, m_CommonTime, True, 192)
                End If
            ElseIf (isROCParam) Then
                If (CheckForNeedsPosting("ROCAlarmFieldDataType")) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmFieldDataType", value.ToString, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Receives updates from the tag named by TagForTableName. It exits at once unless a database
    ''' tag exists with UseTagValueForTableName True and a non-empty TagForTableName. Only
    ''' good-quality updates are stored, and bad-quality ones leave the previous table name in
    ''' place.
    ''' </summary>
    Friend Sub UpdateTableName(ByVal Value As Object, ByVal TimeStamp As System.DateTime, ByVal TagQuality As Boolean)
        Try
            If (m_ParameterDatabaseTag Is Nothing) Then Exit Sub
            If m_ParameterDatabaseTag.m_UseTagValueForTableName = False Then Exit Sub
            If m_ParameterDatabaseTag.m_TagForTableName = "" Then Exit Sub
            ' Exceptions from here on are swallowed without logging. Only failures in the guard
            ' checks above reach the outer handler's log.
            Try
                If TagQuality = True Then
                    ' Convert.ToString turns Nothing into an empty string. TableNameToUse treats
                    ' that as no dynamic name and falls back to the configured table.
                    m_TableNameToUse = System.Convert.ToString(Value)
                    If (m_ParameterSource = ParameterSourceType.Database) Then
                        ' now see if this is the table name that is already in use
                        If m_TableNameToUse <> m_LastTableNameToUse Then
                            ' All three lists are locked in this order: remove list,
                            ' add-driver-interface list, dynamic-driver list. UpdateWhereString
                            ' uses the same order, and any other code that takes more than one of
                            ' these locks must keep it to avoid deadlock.
                            SyncLock ListOfTagsToRemoveDriverInterfaceItems
                                SyncLock ListOfTagsToAddDriverInterfaceItems
                                    SyncLock ListOfTagsToAddDynamicDriver
                                        ' The parameter is queued for both the dynamic driver and
                                        ' the driver interface. Any pending removal of the same
                                        ' key is cancelled, so the item is re-added with the new
                                        ' table rather than dropped.
                                        If (ListOfTagsToAddDynamicDriver.ContainsKey(m_FullTagPathWithParameter) = False) Then
                                            ListOfTagsToAddDynamicDriver.Add(m_FullTagPathWithParameter, m_FullTagPathWithParameter)
                                        End If
                                        If ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(m_FullTagPathWithParameter) Then
                                            ListOfTagsToRemoveDriverInterfaceItems.Remove(m_FullTagPathWithParameter)
                                        End If
                                        If (ListOfTagsToAddDriverInterfaceItems.ContainsKey(m_FullTagPathWithParameter) = False) Then
                                            ListOfTagsToAddDriverInterfaceItems.Add(m_FullTagPathWithParameter, m_FullTagPathWithParameter)
                                        End If
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateTableName: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the tag-supplied name only when UseTagValueForTableName is True, TagForTableName is
    ''' non-empty and a non-empty name has been received. For example, configured "Log1" with
    ''' received "Log2" returns "Log2", while received "" returns "Log1". Returns "" when no
    ''' database tag exists.
    ''' </summary>
    Friend Shadows Function TableNameToUse(ByVal setAsLast As Boolean) As String
        TableNameToUse = ""
        If (m_ParameterDatabaseTag Is Nothing) Then
            TableNameToUse = ""
            Exit Function
        End If
        If m_ParameterDatabaseTag.m_UseTagValueForTableName = True _
        AndAlso m_ParameterDatabaseTag.m_TagForTableName <> "" _
        AndAlso m_TableNameToUse <> "" Then
            TableNameToUse = m_TableNameToUse
        Else
            TableNameToUse = m_ParameterDatabaseTag.m_TableName
        End If
        ' Recording the result as last used is what stops UpdateTableName from re-queuing the same
        ' name. Callers that only inspect the name should pass False, so a later change is still
        ' detected.
        If setAsLast Then
            m_LastTableNameToUse = TableNameToUse
        End If
    End Function

    ' where string
    Friend Sub UpdateWhereString(ByVal Value As Object, ByVal TimeStamp As System.DateTime, ByVal TagQuality As Boolean)
        ' Mirrors UpdateTableName, gated on UseTagValueForWhereString and TagForWhereString of the
        ' database tag. Bad-quality updates keep the previous where string, and Nothing becomes
        ' "", which falls back to the configured where string.
        Try
            If (m_ParameterDatabaseTag Is Nothing) Then Exit Sub
            If m_ParameterDatabaseTag.m_UseTagValueForWhereString = False Then Exit Sub
            If m_ParameterDatabaseTag.m_TagForWhereString = "" Then Exit Sub
            Try
                If TagQuality = True Then
                    m_WhereStringToUse = System.Convert.ToString(Value)
                    If (m_ParameterSource = ParameterSourceType.Database) Then
                        ' now see if this is the where string that is already in use
                        If m_WhereStringToUse <> m_LastWhereStringToUse Then
                            SyncLock ListOfTagsToRemoveDriverInterfaceItems
                                SyncLock ListOfTagsToAddDriverInterfaceItems
                                    SyncLock ListOfTagsToAddDynamicDriver
                                        If (ListOfTagsToAddDynamicDriver.ContainsKey(m_FullTagPathWithParameter) = False) Then
                                            ListOfTagsToAddDynamicDriver.Add(m_FullTagPathWithParameter, m_FullTagPathWithParameter)
                                        End If
                                        If ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(m_FullTagPathWithParameter) Then
                                            ListOfTagsToRemoveDriverInterfaceItems.Remove(m_FullTagPathWithParameter)
                                        End If
                                        If (ListOfTagsToAddDriverInterfaceItems.ContainsKey(m_FullTagPathWithParameter) = False) Then
                                            ListOfTagsToAddDriverInterfaceItems.Add(m_FullTagPathWithParameter, m_FullTagPathWithParameter)
                                        End If
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: UpdateWhereString: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same selection as TableNameToUse. The received where string wins only when the use flag is
    ''' True, the source tag name is non-empty and a non-empty value has arrived. Otherwise the
    ''' configured m_WhereString is returned, or "" with no database tag.
    ''' </summary>
    Friend Shadows Function WhereStringToUse(ByVal setAsLast As Boolean) As String
        WhereStringToUse = ""
        If (m_ParameterDatabaseTag Is Nothing) Then
            WhereStringToUse = ""
            Exit Function
        End If
        If m_ParameterDatabaseTag.m_UseTagValueForWhereString = True _
        AndAlso m_ParameterDatabaseTag.m_TagForWhereString <> "" _
        AndAlso m_WhereStringToUse <> "" Then
            WhereStringToUse = m_WhereStringToUse
        Else
            WhereStringToUse = m_ParameterDatabaseTag.m_WhereString
        End If
        ' Setting the last-used where string here is what makes UpdateWhereString treat a later
        ' identical value as unchanged.
        If setAsLast Then
            m_LastWhereStringToUse = WhereStringToUse
        End If
    End Function

#End Region ' Parameter Database Properties

End Class
