' Holds the state of one tag parameter (the value or one of the alarm limits) plus its
' time-on-and-count settings, which live in a separate ClassParameterTimeOnAndCount object created
' only when first needed. Each time-on-and-count setter writes into that object and asks the
' parent tag to rebuild its time-on setup when an existing setting changed. It then posts the
' stored setting to a client tag named from the full tag path plus a suffix chosen by the
' parameter kind. The constructor and SetName derive the dotted group prefixes and the
' path-with-parameter name, and InitDates stamps every time field with one instant. SetParamType
' must run before any code that tests the isValueParam, isHighParam and similar flags.
Imports System.Text.RegularExpressions
Imports ZalreZo.ModuleCommon
Imports System.ComponentModel

Partial Friend Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable

    Private m_SystemErrorSimulation01 As Boolean = False
    Private m_SystemErrorBitWrite As Boolean = False

    ''' <summary>
    ''' Starts empty, so a path with no dots has no group names; the constructor only resizes it
    ''' when the path has two or more segments, and SetName resets it explicitly.
    ''' </summary>
    Private m_GroupNames() As String = New String() {} 'String()


    Private m_LastNVQTSet As Boolean = False

    Private m_Gain As Double = 1
    Private m_Offset As Double = 0
    Private m_UseGainOffset As Boolean = False 'Boolean
    Private m_PreviousGainOffsetUpdate As Boolean = False
    Private m_EnableBitmask As Boolean = False 'Boolean
    Private m_BitmaskCompress As Boolean = False
    ''' <summary>
    ''' Sixteen hex F digits set all 64 bits, the same number as m_BitmaskAsUInt64's default of
    ''' UInt64.MaxValue.
    ''' </summary>
    Private m_Bitmask As String = "FFFFFFFFFFFFFFFF" 'String ready to be converted to UInt64
    Private m_BitmaskAsUInt64 As UInt64 = System.UInt64.MaxValue
    ''' <summary>
    ''' Starts False even though the two defaults agree, so the numeric form is not marked valid
    ''' until it is set elsewhere.
    ''' </summary>
    Private m_BitmaskAsUInt64IsValid As Boolean = False
    Private m_UseBitmask As Boolean = False 'Boolean
    Private m_PreviousBitmaskUpdate As Boolean = False
    Private m_HighRange As Double = 100
    Private m_LowRange As Double = 0
    Private m_LimitWrites As Boolean = False
    ''' <summary>
    ''' Starts at Double.MaxValue; the constructor swaps it to Double.MinValue for low and low-low
    ''' limit parameters.
    ''' </summary>
    Private m_OutOfRange As Double = System.Double.MaxValue
    Private m_ReadOnlyValue As Boolean = False
    Private m_WriteOnlyValue As Boolean = False
    ''' <summary>
    ''' Starts True, and SetName sets it back to True; the TimeOnAndCountEnable setter reads it to
    ''' decide whether the current value may seed the time-on point.
    ''' </summary>
    Private m_Quality As Boolean = True
    Private m_ActualQuality As Boolean = True
    Private m_QualityPostedAsGood As Boolean = False
    Private m_OPCQuality As Short = 0
    ''' <summary>
    ''' Stays "?" until assigned elsewhere; InitDates does not touch it.
    ''' </summary>
    Private m_LastAlarmTimeStampAsString As String = "?"

    ''' <summary>
    ''' "?" only until the constructor's InitDates call replaces it with the formatted current time.
    ''' </summary>
    Private m_LastTimeStampAsString As String = "?"
    ''' <summary>
    ''' Starts one year after construction time, in local time.
    ''' </summary>
    Private m_PreviousSimTime As Date = System.DateTime.Now.AddYears(1) 'Date
    Private m_PreviousSimType As SimulationTypes = SimulationTypes.Ramp 'SimulationTypes
    Private m_PreviousSimRate As Double = 1 'Double
    Private m_SimRandomReady As Boolean = False
    Private m_AlarmActive As Boolean = False 'Boolean
    Private m_AlarmAcknowledged As Boolean = False
    Private m_UseTimeRemainingFromAlarm As Boolean = False
    Private m_TimeRemainingFromAlarm As Double = 0
    Private m_ArrayLength As Integer = 1 'Integer - The number of items in the array being returned

    Private m_UDIType As String = ""
    Private m_DriverInterface As String = ""

    Private m_SimulationType As SimulationTypes = SimulationTypes.Ramp 'SimulationTypes
    Private m_SimulationRate As Double = 1.0
    Private m_KafkaTopic As String = ""

    Private m_DriverInterfaceFailure As Boolean = False

    Private m_QualityStatsResetTag As String = ""

    'We need to know if the value parameter comes from a SQL table or a Kafka topic
    Private m_OrderByStringToUse As String = ""
    Private m_LastOrderByStringToUse As String = ""

    Private m_TagClientItem As String = ""
    Private m_UDPClientItem As String = ""
    Private m_Desc As String = ""
    Private AlarmTextToUse As String = ""
    Private m_Units As String = ""
    Private m_Document As String = ""
    Private m_TagID As String = ""
    Private m_TagClientFailure As Boolean = False

    'Only if target is a DB Table
    Private m_TrimAtFirstNull As Boolean = False

    Private m_ResetValue As Boolean = False
    Private m_ResetTimeDelay As Double = 0
    Private m_Calculation As String = ""
    ''' <summary>
    ''' -1 lies outside the listed codes 0 to 8, so it matches none of them until assigned.
    ''' </summary>
    Private m_PreviousDateTimeValue As Integer = -1 '0 = milliseconds, 1 = seconds, 2 = mintues, 3 = hours, 4 = days, 5 = months, 6 = years, 7 = day of year, 8 = day of week
    ''' <summary>
    ''' Starts one year before construction time, in local time.
    ''' </summary>
    Private m_LastSimTime As DateTime = Now.AddYears(-1)

    'JSON structure to apply to the VT_<structuretypename>
    Private m_JSONStructure As String = ""
    Private m_JSONStructureTag As String = ""
    Private m_JSONStructureToUse As String = ""
    ''' <summary>
    ''' Friend rather than Private, so other code in the assembly can read and clear this flag
    ''' directly.
    ''' </summary>
    Friend m_JSONStructureChanged As Boolean = False

    Private m_TimeStampOffsetHours As Integer = 0

    ''' <summary>
    ''' Defaults to normal bad-quality handling with a Double default value of 0 and no substitute
    ''' tag.
    ''' </summary>
    Private m_SourceValuesOnBadQuality As ValuesOnBadQualityTypes = ValuesOnBadQualityTypes.NormalBadQuality
    Private m_DefaultValueType As DataTypeTypes = DataTypeTypes.DoubleFloat
    Private m_DefaultValue As Object = 0
    Private m_TagForSourceOnBadQuality As String = ""
    Private m_LastTagForSourceOnBadQualityValueSet As Boolean = False
    Private m_OverrideOPCQualityOnBadQuality As Boolean = True

    Private m_JSON_Set As Boolean = False

    'Tag quality stats
    Private m_Quality_BadReadCount As Integer = 0
    Private m_Quality_GoodReadCount As Integer = 0
    Private m_Quality_BadWriteCount As Integer = 0
    Private m_Quality_GoodWriteCount As Integer = 0
    Private m_Quality_BadCount As Integer = 0
    Private m_Quality_GoodCount As Integer = 0
    Private m_Quality_BadTime As Double = 0
    Private m_Quality_GoodTime As Double = 0
    Private m_Quality_SetOnce As Boolean = False
    Private m_QualityValueNeedsPosting As Boolean = False
    Private m_QualityTrackTime As Boolean = False


    Friend EnableOPCComm As Boolean = True
    Friend EnableDriverInterfaceComm As Boolean = True
    Private m_LastQualityFromSourceForMOVBADQUALITY As Boolean = False

    'These values are kept to determine if we need to disable the driver interface or not

    Private m_ValueSetFromRetainFile As Boolean = False
    Private m_OPCClientUpdatedOnce As Boolean = False
    ''' <summary>
    ''' Starts True, unlike the other flags in this group.
    ''' </summary>
    Private m_TargetParameterChanged As Boolean = True
    Private m_LastOPCQualityForTarget As Integer = 0

    ''' <summary>
    ''' Both delegates are created once per instance at field initialization and bound to this
    ''' instance's own UpdateWriteQuality and UpdateValueDriverDisabled methods.
    ''' </summary>
    Private m_DelUpdateWriteQuality As ModuleCommon.DelegateQualityUpdate = New DelegateQualityUpdate(AddressOf UpdateWriteQuality)
    Private m_DelUpdateValueDriverDisabled As ModuleCommon.DelegateUpdateValueDisabled = New ModuleCommon.DelegateUpdateValueDisabled(AddressOf UpdateValueDriverDisabled)

    Public Property TimeOnAndCountEnable() As Boolean
        Get
            ' No time-on-and-count object means nothing was configured, so the feature reads as
            ' disabled.
            If m_ParameterTimeOnAndCount Is Nothing Then
                Return False
            End If

            Return m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable
        End Get
        Set(ByVal value As Boolean)
            ' NeedsInit marks a real change; the parent tag is only asked to rebuild when the flag
            ' flips on an existing object or an object is created here.
            Dim NeedsInit As Boolean = False
            If Not (m_ParameterTimeOnAndCount Is Nothing) Then
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable <> value Then
                    NeedsInit = True
                End If
                m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable = value
            Else
                ' Setting False with no object creates nothing and still posts False below;
                ' setting True creates an object with only the enable position set, every other
                ' setting zero and type Minutes.
                If value = True Then
                    m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(False, "", value, 0, 0, 0.0, 0.0, ClassParameterTimeOnAndCount.TimeOnTypes.Minutes)
                    NeedsInit = True
                End If
            End If

            If NeedsInit = True Then
                ' The parent tag rebuilds its time-on structures for this parameter type before
                ' the current state is seeded, so the seed goes into the rebuilt setup.
                m_ParentTag.SetupTimeOnAndCountParameters(m_ParameterType)
                If value = True Then 'set the value to the current state 0n or off
                    Try
                        ' Value parameters seed with the current value as a Boolean, forced False
                        ' when quality is bad; alarm-limit parameters seed with whether the alarm
                        ' is currently active.
                        If isValueParam = True Then
                            Dim TempBool As Boolean = False
                            If m_Quality = True Then
                                ' CBool throws for values it cannot convert, such as a non-numeric
                                ' string; the empty Catch then skips the seed without failing the
                                ' setter.
                                TempBool = CBool(m_ValueToUse)
                            End If
                            m_ParentTag.SetValueTimeOnPoint(TempBool)
                        Else
                            m_ParentTag.SetTimeOnPoint(m_AlarmActive, m_ParameterType)
                        End If

                    Catch
                    End Try

                End If
            End If

            ' The stored state is posted rather than the incoming value; with no object the posted
            ' value is False.
            Dim TempEnable As Boolean
            If m_ParameterTimeOnAndCount Is Nothing Then
                TempEnable = False
            Else
                TempEnable = m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable

            End If

            ' SetParamType sets at most one of these flags, so the first match picks the suffix
            ' and exits; a parameter type matching none of them posts nothing. For example, a
            ' HighAlarmLimit parameter on Tanks.Tank1 posts to
            ' Tanks.Tank1.HighAlarmTimeOnAndCountsEnable.
            If isValueParam = True Then
                ' The post happens only when CheckForNeedsPosting approves the named item; the
                ' value parameter's item names carry no alarm prefix.
                If CheckForNeedsPosting("TimeOnAndCountsEnable") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimeOnAndCountsEnable", TempEnable, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighHighParam = True Then
                If CheckForNeedsPosting("HighHighAlarmTimeOnAndCountsEnable") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeOnAndCountsEnable", TempEnable, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighParam = True Then
                If CheckForNeedsPosting("HighAlarmTimeOnAndCountsEnable") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeOnAndCountsEnable", TempEnable, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowParam = True Then
                If CheckForNeedsPosting("LowAlarmTimeOnAndCountsEnable") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeOnAndCountsEnable", TempEnable, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowLowParam = True Then
                If CheckForNeedsPosting("LowLowAlarmTimeOnAndCountsEnable") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeOnAndCountsEnable", TempEnable, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isDigitalParam = True Then
                If CheckForNeedsPosting("DigitalAlarmTimeOnAndCountsEnable") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeOnAndCountsEnable", TempEnable, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isROCParam = True Then
                If CheckForNeedsPosting("ROCAlarmTimeOnAndCountsEnable") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimeOnAndCountsEnable", TempEnable, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

        End Set
    End Property

    Public Property TimeOnAndCountCurrentDayResetHour() As Integer
        Get
            ' With no object the reset hour reads as 0.
            If m_ParameterTimeOnAndCount Is Nothing Then
                Return 0
            End If

            Return m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetHour
        End Get
        Set(ByVal value As Integer)
            ' Unlike the enable setter, creating the object here does not set NeedsInit, so a
            ' first non-zero hour is stored without a setup call; only a change on an existing
            ' object triggers one.
            Dim NeedsInit As Boolean = False
            If Not (m_ParameterTimeOnAndCount Is Nothing) Then
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetHour <> value Then
                    NeedsInit = True
                End If
                m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetHour = value
            Else
                ' Zero already matches the getter's default, so it needs no object. Setting 6 with
                ' no object creates one holding hour 6, enable False and every other setting zero.
                If value <> 0 Then
                    m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(False, "", False, value, 0, 0.0, 0.0, ClassParameterTimeOnAndCount.TimeOnTypes.Minutes)
                End If
            End If


            If NeedsInit = True Then
                m_ParentTag.SetupTimeOnAndCountParameters(m_ParameterType)
            End If

            ' The stored hour is posted, or 0 when no object exists.
            Dim TempData As Integer
            If m_ParameterTimeOnAndCount Is Nothing Then
                TempData = 0
            Else
                TempData = m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetHour
            End If
            ' Client tag names use DailyResetHour although the property says CurrentDayResetHour,
            ' so a search by property name will not find them.
            If isValueParam = True Then
                If CheckForNeedsPosting("TimeOnAndCountsDailyResetHour") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimeOnAndCountsDailyResetHour", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighHighParam = True Then
                If CheckForNeedsPosting("HighHighAlarmTimeOnAndCountsDailyResetHour") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeOnAndCountsDailyResetHour", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighParam = True Then
                If CheckForNeedsPosting("HighAlarmTimeOnAndCountsDailyResetHour") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeOnAndCountsDailyResetHour", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowParam = True Then
                If CheckForNeedsPosting("LowAlarmTimeOnAndCountsDailyResetHour") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeOnAndCountsDailyResetHour", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowLowParam = True Then
                If CheckForNeedsPosting("LowLowAlarmTimeOnAndCountsDailyResetHour") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeOnAndCountsDailyResetHour", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isDigitalParam = True Then
                If CheckForNeedsPosting("DigitalAlarmTimeOnAndCountsDailyResetHour") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeOnAndCountsDailyResetHour", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isROCParam = True Then
                If CheckForNeedsPosting("ROCAlarmTimeOnAndCountsDailyResetHour") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimeOnAndCountsDailyResetHour", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

        End Set
    End Property

    Public Property TimeOnAndCountCurrentDayResetMinute() As Integer
        Get
            ' With no object the reset minute reads as 0.
            If m_ParameterTimeOnAndCount Is Nothing Then
                Return 0
            End If

            Return m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetMinute
        End Get
        Set(ByVal value As Integer)
            ' As with the hour, a first non-zero minute creates the object without a setup call;
            ' only a change on an existing object calls SetupTimeOnAndCountParameters.
            Dim NeedsInit As Boolean = False
            If Not (m_ParameterTimeOnAndCount Is Nothing) Then
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetMinute <> value Then
                    NeedsInit = True
                End If
                m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetMinute = value
            Else
                ' Setting 30 with no object creates one holding minute 30 in the minute position
                ' and zeros elsewhere, enable False.
                If value <> 0 Then
                    m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(False, "", False, 0, value, 0.0, 0.0, ClassParameterTimeOnAndCount.TimeOnTypes.Minutes)
                End If
            End If


            If NeedsInit = True Then
                m_ParentTag.SetupTimeOnAndCountParameters(m_ParameterType)
            End If

            Dim TempData As Integer
            If m_ParameterTimeOnAndCount Is Nothing Then
                TempData = 0
            Else
                TempData = m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetMinute
            End If
            ' The posted names use DailyResetMinute; the same first-match order as the other
            ' setters picks the suffix.
            If isValueParam = True Then
                If CheckForNeedsPosting("TimeOnAndCountsDailyResetMinute") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimeOnAndCountsDailyResetMinute", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighHighParam = True Then
                If CheckForNeedsPosting("HighHighAlarmTimeOnAndCountsDailyResetMinute") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeOnAndCountsDailyResetMinute", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighParam = True Then
                If CheckForNeedsPosting("HighAlarmTimeOnAndCountsDailyResetMinute") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeOnAndCountsDailyResetMinute", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowParam = True Then
                If CheckForNeedsPosting("LowAlarmTimeOnAndCountsDailyResetMinute") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeOnAndCountsDailyResetMinute", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowLowParam = True Then
                If CheckForNeedsPosting("LowLowAlarmTimeOnAndCountsDailyResetMinute") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeOnAndCountsDailyResetMinute", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isDigitalParam = True Then
                If CheckForNeedsPosting("DigitalAlarmTimeOnAndCountsDailyResetMinute") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeOnAndCountsDailyResetMinute", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isROCParam = True Then
                If CheckForNeedsPosting("ROCAlarmTimeOnAndCountsDailyResetMinute") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimeOnAndCountsDailyResetMinute", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

        End Set
    End Property

    Public Property TimeOnAndCountPeriod1Minutes() As Double
        Get
            ' With no object the first period reads as 0.0 minutes.
            If m_ParameterTimeOnAndCount Is Nothing Then
                Return 0.0
            End If

            Return m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod1Minutes
        End Get
        Set(ByVal value As Double)
            Dim NeedsInit As Boolean = False
            If Not (m_ParameterTimeOnAndCount Is Nothing) Then
                ' Exact Double comparison, so any change, however small, counts as a change and
                ' triggers the setup call.
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod1Minutes <> value Then
                    NeedsInit = True
                End If
                m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod1Minutes = value
            Else
                ' A zero period needs no object; a non-zero one goes in the first-period position
                ' with everything else zero and type Minutes, and no setup call is made on this
                ' creation.
                If value <> 0.0 Then
                    m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(False, "", False, 0, 0, value, 0.0, ClassParameterTimeOnAndCount.TimeOnTypes.Minutes)
                End If
            End If


            If NeedsInit = True Then
                m_ParentTag.SetupTimeOnAndCountParameters(m_ParameterType)
            End If

            Dim TempData As Double
            If m_ParameterTimeOnAndCount Is Nothing Then
                TempData = 0.0
            Else
                TempData = m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod1Minutes
            End If
            ' The posted names drop the Minutes part of the property name, for example
            ' TimeOnAndCountsPeriod1 for the value parameter.
            If isValueParam = True Then
                If CheckForNeedsPosting("TimeOnAndCountsPeriod1") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimeOnAndCountsPeriod1", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighHighParam = True Then
                If CheckForNeedsPosting("HighHighAlarmTimeOnAndCountsPeriod1") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeOnAndCountsPeriod1", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighParam = True Then
                If CheckForNeedsPosting("HighAlarmTimeOnAndCountsPeriod1") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeOnAndCountsPeriod1", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowParam = True Then
                If CheckForNeedsPosting("LowAlarmTimeOnAndCountsPeriod1") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeOnAndCountsPeriod1", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowLowParam = True Then
                If CheckForNeedsPosting("LowLowAlarmTimeOnAndCountsPeriod1") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeOnAndCountsPeriod1", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isDigitalParam = True Then
                If CheckForNeedsPosting("DigitalAlarmTimeOnAndCountsPeriod1") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeOnAndCountsPeriod1", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isROCParam = True Then
                If CheckForNeedsPosting("ROCAlarmTimeOnAndCountsPeriod1") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimeOnAndCountsPeriod1", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If
        End Set
    End Property

    Public Property TimeOnAndCountPeriod2Minutes() As Double
        Get
            ' With no object the second period reads as 0.0 minutes.
            If m_ParameterTimeOnAndCount Is Nothing Then
                Return 0.0
            End If

            Return m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod2Minutes
        End Get
        Set(ByVal value As Double)
            Dim NeedsInit As Boolean = False
            If Not (m_ParameterTimeOnAndCount Is Nothing) Then
                ' Exact Double comparison, as for Period1.
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod2Minutes <> value Then
                    NeedsInit = True
                End If
                m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod2Minutes = value
            Else
                ' A non-zero value fills only the second-period position of a new object; creation
                ' alone does not call SetupTimeOnAndCountParameters.
                If value <> 0.0 Then
                    m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(False, "", False, 0, 0, 0.0, value, ClassParameterTimeOnAndCount.TimeOnTypes.Minutes)
                End If
            End If

            If NeedsInit = True Then
                m_ParentTag.SetupTimeOnAndCountParameters(m_ParameterType)
            End If

            Dim TempData As Double
            If m_ParameterTimeOnAndCount Is Nothing Then
                TempData = 0.0
            Else
                TempData = m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod2Minutes
            End If
            ' Suffix selection follows the same order as the other setters: value, high-high,
            ' high, low, low-low, digital, then ROC.
            If isValueParam = True Then
                If CheckForNeedsPosting("TimeOnAndCountsPeriod2") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimeOnAndCountsPeriod2", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighHighParam = True Then
                If CheckForNeedsPosting("HighHighAlarmTimeOnAndCountsPeriod2") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeOnAndCountsPeriod2", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isHighParam = True Then
                If CheckForNeedsPosting("HighAlarmTimeOnAndCountsPeriod2") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeOnAndCountsPeriod2", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowParam = True Then
                If CheckForNeedsPosting("LowAlarmTimeOnAndCountsPeriod2") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeOnAndCountsPeriod2", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isLowLowParam = True Then
                If CheckForNeedsPosting("LowLowAlarmTimeOnAndCountsPeriod2") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeOnAndCountsPeriod2", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isDigitalParam = True Then
                If CheckForNeedsPosting("DigitalAlarmTimeOnAndCountsPeriod2") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeOnAndCountsPeriod2", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

            If isROCParam = True Then
                If CheckForNeedsPosting("ROCAlarmTimeOnAndCountsPeriod2") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimeOnAndCountsPeriod2", TempData, m_CommonTime, True, 192)
                End If

                Exit Property
            End If

        End Set
    End Property

    Public ReadOnly Property ParentTag() As ClassTag
        Get
            Return m_ParentTag
        End Get
    End Property

    ''' <summary>
    ''' Builds the names from FullTagPath, classifies the parameter, then binds the parent tag and
    ''' stamps the times.
    ''' </summary>
    Public Sub New(ByVal FullTagPath As String, ByVal ParameterType As String, ByRef Tag As ClassTag)
        'Set the full tag path name
        m_FullTagPath = FullTagPath
        ' Only one leading dot is removed, so ".Tanks.Tank1" becomes "Tanks.Tank1".
        If m_FullTagPath.StartsWith(".") = True Then
            m_FullTagPath = m_FullTagPath.Remove(0, 1)
        End If

        ' The short name comes from Tag.Name, not from the last segment of the path.
        m_ShortTagName = Tag.Name

        ' Group names are every dotted prefix except the full path: "Tanks.Area1.Tank1" yields
        ' {"Tanks", "Tanks.Area1"}.
        Dim ParseArray() As String = m_FullTagPath.Split(".")
        If ParseArray.Length > 1 Then
            ' An upper bound of Length minus 2 gives one slot per segment except the last.
            ReDim m_GroupNames(ParseArray.Length - 2)
            For J As Integer = 0 To ParseArray.Length - 2
                Dim TempString As String = ""
                ' Each prefix is rebuilt from scratch by joining segments 0 through J with dots.
                For K As Integer = 0 To J
                    If K > 0 Then
                        TempString = TempString & "."
                    End If
                    TempString = TempString & ParseArray(K)
                Next
                m_GroupNames(J) = TempString
            Next
        End If

        'Set the parameter type
        m_ParameterType = ParameterType
        ' Must precede the low-limit check below, which reads the flags this call sets.
        SetParamType()
        ' For example "Tanks.Tank1" with "HighAlarmLimit" gives "Tanks.Tank1.HighAlarmLimit".
        m_FullTagPathWithParameter = m_FullTagPath & "." & m_ParameterType

        ' Low and low-low limits get the most negative Double as their out-of-range marker instead
        ' of the most positive.
        If isLowParam = True OrElse isLowLowParam = True Then
            m_OutOfRange = System.Double.MinValue
        End If

        ' Only the reference is stored; the ByRef argument is not reassigned.
        m_ParentTag = Tag
        InitDates()

    End Sub

    ''' <summary>
    ''' Renames the parameter in place, keeping its type, its flags and its time-on-and-count
    ''' object.
    ''' </summary>
    Friend Sub SetName(ByVal FullTagPath As String, ByVal ShortTagName As String)

        m_FullTagPath = FullTagPath
        If m_FullTagPath.StartsWith(".") = True Then
            m_FullTagPath = m_FullTagPath.Remove(0, 1)
        End If

        m_ShortTagName = ShortTagName

        Dim ParseArray() As String = m_FullTagPath.Split(".")
        ' Cleared first so a rename to a single-segment path does not keep the previous group
        ' names.
        m_GroupNames = New String() {}
        If ParseArray.Length > 1 Then
            ReDim m_GroupNames(ParseArray.Length - 2)
            For J As Integer = 0 To ParseArray.Length - 2
                Dim TempString As String = ""
                For K As Integer = 0 To J
                    If K > 0 Then
                        TempString = TempString & "."
                    End If
                    TempString = TempString & ParseArray(K)
                Next
                m_GroupNames(J) = TempString
            Next
        End If

        ' Uses the existing m_ParameterType; SetParamType is not rerun, so the type flags stay as
        ' the constructor set them.
        m_FullTagPathWithParameter = m_FullTagPath & "." & m_ParameterType

        ' A parameter sourced from a calculation with a non-empty formula reruns SetupCalc(False)
        ' now that the names have changed; other sources skip this.
        If m_Calculation <> "" And m_ParameterSource = ParameterSourceType.Calc Then
            SetupCalc(False)
        End If

        ' A rename resets all timestamps to the current time and marks quality good.
        InitDates()
        m_Quality = True

    End Sub

    ''' <summary>
    ''' Only sets flags to True and never clears them; a type string outside these seven cases
    ''' leaves every flag False, so the time-on-and-count setters post nothing for it.
    ''' </summary>
    Private Sub SetParamType()
        Select Case m_ParameterType
            Case "Value"
                isValueParam = True
            Case "HighHighAlarmLimit"
                isHighHighParam = True
            Case "HighAlarmLimit"
                isHighParam = True
            Case "LowAlarmLimit"
                isLowParam = True
            Case "LowLowAlarmLimit"
                isLowLowParam = True
            Case "DigitalAlarmLimit"
                isDigitalParam = True
            Case "ROCAlarmLimit"
                isROCParam = True
        End Select
    End Sub

    ''' <summary>
    ''' Reads the clock once so every time field holds the same instant; TimeStampIsUTC chooses UTC
    ''' or local time.
    ''' </summary>
    Private Sub InitDates()
        Dim CurrentTime As DateTime
        If TimeStampIsUTC = True Then
            CurrentTime = DateTime.UtcNow
        Else
            CurrentTime = DateTime.Now
        End If

        'Initialize the time values to current or UTC depending 
        m_LastTimeStamp = CurrentTime
        ' Seven fractional-second digits keep the full tick precision of DateTime in the string
        ' form.
        m_LastTimeStampAsString = m_LastTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fffffff")
        m_PreviousTimeStamp = CurrentTime


        m_CommonTime = CurrentTime
        m_ValueTime = CurrentTime

    End Sub

    ''' <summary>
    ''' Replaces the parent reference without touching names or times; the ByRef argument is not
    ''' reassigned, so the caller's variable stays as it was.
    ''' </summary>
    Friend Sub SetParentTag(ByRef Tag As ClassTag)
        m_ParentTag = Tag
    End Sub

End Class
