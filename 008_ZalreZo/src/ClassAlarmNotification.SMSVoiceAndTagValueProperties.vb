' Holds the per-notification settings for webhook, SMS and voice delivery, and for writing alarm
' states, counts and period figures to tags. Each setting is a property over a private m_ field.
' Most setters store the value and then pass the property's own name to PropertyChanged, but the
' webhook setters and several format, flag, offset, provider, language and credential setters
' store without calling it. The duration and period setters floor negatives at zero. The number
' setters for SMS resend, voice and voice resend copy the typed number into a matching ToUse
' property unless a tag override is active. Because those checks read the override flag and tag
' name at the moment of assignment, the order in which settings are assigned decides what the
' ToUse values hold.
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Security.Claims
Imports System.Xml.Serialization
Partial Public Class ClassAlarmNotification
    Implements Runtime.Serialization.ISerializable

#Region "WebHook"
    ''' <summary>
    ''' None of the webhook setters call PropertyChanged, so code that relies on that method is not
    ''' told about webhook changes. Unlike SMSDisableSendingTimePeriodMinutes and
    ''' VoiceDisableSendingTimePeriodMinutes, this value has no floor, so -5 is stored as -5.
    ''' </summary>
    Public Property WebhookDisableSendingTimePeriodMinutes As Integer
        Set(value As Integer)
            m_WebhookDisableSendingTimePeriodMinutes = value
        End Set
        Get
            Return m_WebhookDisableSendingTimePeriodMinutes
        End Get
    End Property

    ''' <summary>
    ''' This setter leaves WebhookResendContinuously untouched, and the reverse is also true. Any
    ''' combination can be stored, including Resend False with Continuously True. The meaning of
    ''' such a combination is not settled here.
    ''' </summary>
    Public Property WebhookResend As Boolean
        Set(value As Boolean)
            m_WebhookResend = value
        End Set
        Get
            Return m_WebhookResend
        End Get
    End Property
    Public Property WebhookResendContinuously As Boolean
        Set(value As Boolean)
            m_WebhookResendContinuously = value
        End Set
        Get
            Return m_WebhookResendContinuously
        End Get
    End Property
    ''' <summary>
    ''' The value is stored without clamping, so -1.5 stays -1.5. SMSResendTimeDelay and
    ''' VoiceResendTimeDelay would store 0 for the same input.
    ''' </summary>
    Public Property WebhookResendTimeDelay As Double
        Set(value As Double)
            m_WebhookResendTimeDelay = value
        End Set
        Get
            Return m_WebhookResendTimeDelay
        End Get
    End Property

    ''' <summary>
    ''' The acknowledge flag and WebhookAckBaseUrl are stored separately. Enabling acknowledgement
    ''' does not require a URL to be set, and clearing the URL does not turn the flag off.
    ''' </summary>
    Public Property WebhookEnableAcknowledge As Boolean
        Set(value As Boolean)
            m_WebhookEnableAcknowledge = value
        End Set
        Get
            Return m_WebhookEnableAcknowledge
        End Get
    End Property

    ''' <summary>
    ''' The URL is kept exactly as given, with no trimming, scheme check or format check. Nothing
    ''' and "" are both accepted.
    ''' </summary>
    Public Property WebhookAckBaseUrl As String
        Set(value As String)
            m_WebhookAckBaseUrl = value
        End Set
        Get
            Return m_WebhookAckBaseUrl
        End Get
    End Property
#End Region

#Region "SMS"

    ''' <summary>
    ''' Like the other credential strings, the SID is stored without validation or trimming. Unlike
    ''' VoiceAccountUsername and VoiceAccountAPIKey, this setter announces the change through
    ''' PropertyChanged.
    ''' </summary>
    Public Property SMSAccountSID As String
        Set(value As String)
            m_SMSAccountSID = value
            ' The field is written before PropertyChanged runs, so anything reading SMSAccountSID
            ' in response sees the new value. The name is passed as a literal string, so renaming
            ' the property without changing this text leaves listeners keyed to the old name. The
            ' same holds for every notifying setter in this class.
            PropertyChanged("SMSAccountSID")
        End Set
        Get
            Return m_SMSAccountSID
        End Get
    End Property

    Public Property SMSAuthenticationToken As String
        Set(value As String)
            m_SMSAuthenticationToken = value
            PropertyChanged("SMSAuthenticationToken")
        End Set
        Get
            Return m_SMSAuthenticationToken
        End Get
    End Property


    ''' <summary>
    ''' Each SMSInclude flag from here on is an independent switch. Setting one never changes
    ''' another, so the content selection at any moment is simply the set of flags that are
    ''' currently True.
    ''' </summary>
    Public Property SMSIncludeAlarmID As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmID = value
            PropertyChanged("SMSIncludeAlarmID")
        End Set
        Get
            Return m_SMSIncludeAlarmID
        End Get
    End Property

    Public Property SMSIncludeAlarmType As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmType = value
            PropertyChanged("SMSIncludeAlarmType")
        End Set
        Get
            Return m_SMSIncludeAlarmType
        End Get
    End Property

    Public Property SMSIncludeAlarmGroup As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmGroup = value
            PropertyChanged("SMSIncludeAlarmGroup")
        End Set
        Get
            Return m_SMSIncludeAlarmGroup
        End Get
    End Property

    Public Property SMSIncludeAlarmPriority As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmPriority = value
            PropertyChanged("SMSIncludeAlarmPriority")
        End Set
        Get
            Return m_SMSIncludeAlarmPriority
        End Get
    End Property

    Public Property SMSIncludeAlarmText As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmText = value
            PropertyChanged("SMSIncludeAlarmText")
        End Set
        Get
            Return m_SMSIncludeAlarmText
        End Get
    End Property

    Public Property SMSIncludeAlarmActiveStatus As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmActiveStatus = value
            PropertyChanged("SMSIncludeAlarmActiveStatus")
        End Set
        Get
            Return m_SMSIncludeAlarmActiveStatus
        End Get
    End Property

    Public Property SMSIncludeAlarmAcknowledgedStatus As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmAcknowledgedStatus = value
            PropertyChanged("SMSIncludeAlarmAcknowledgedStatus")
        End Set
        Get
            Return m_SMSIncludeAlarmAcknowledgedStatus
        End Get
    End Property

    Public Property SMSIncludeTimeDelay As Boolean
        Set(value As Boolean)
            m_SMSIncludeTimeDelay = value
            PropertyChanged("SMSIncludeTimeDelay")
        End Set
        Get
            Return m_SMSIncludeTimeDelay
        End Get
    End Property

    ''' <summary>
    ''' SMSIncludeAlarmValue notifies on change, but its companion SMSAlarmValueFormat below does
    ''' not. A change to the format string alone is therefore not announced.
    ''' </summary>
    Public Property SMSIncludeAlarmValue As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmValue = value
            PropertyChanged("SMSIncludeAlarmValue")
        End Set
        Get
            Return m_SMSIncludeAlarmValue
        End Get
    End Property

    ''' <summary>
    ''' The format string is stored as given and is not tested against any value here. An invalid
    ''' pattern is only noticed wherever the string is later applied.
    ''' </summary>
    Public Property SMSAlarmValueFormat As String
        Set(value As String)
            m_SMSAlarmValueFormat = value
        End Set
        Get
            Return m_SMSAlarmValueFormat
        End Get
    End Property

    ''' <summary>
    ''' Unlike the surrounding SMSInclude flags, this setter does not call PropertyChanged. Toggling
    ''' it alone is not announced.
    ''' </summary>
    Public Property SMSIncludeClearedValue As Boolean
        Set(value As Boolean)
            m_SMSIncludeClearedValue = value
        End Set
        Get
            Return m_SMSIncludeClearedValue
        End Get
    End Property

    ''' <summary>
    ''' The cleared-value format is separate from SMSAlarmValueFormat. Setting one leaves the other
    ''' unchanged, so the two can hold different patterns.
    ''' </summary>
    Public Property SMSClearedValueFormat As String
        Set(value As String)
            m_SMSClearedValueFormat = value
        End Set
        Get
            Return m_SMSClearedValueFormat
        End Get
    End Property

    Public Property SMSIncludeAlarmTime As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmTime = value
            PropertyChanged("SMSIncludeAlarmTime")
        End Set
        Get
            Return m_SMSIncludeAlarmTime
        End Get
    End Property


    Public Property SMSIncludeClearedTime As Boolean
        Set(value As Boolean)
            m_SMSIncludeClearedTime = value
            PropertyChanged("SMSIncludeClearedTime")
        End Set
        Get
            Return m_SMSIncludeClearedTime
        End Get
    End Property

    Public Property SMSIncludeAcknowledgedTime As Boolean
        Set(value As Boolean)
            m_SMSIncludeAcknowledgedTime = value
            PropertyChanged("SMSIncludeAcknowledgedTime")
        End Set
        Get
            Return m_SMSIncludeAcknowledgedTime
        End Get
    End Property

    ''' <summary>
    ''' Unlike the value, cleared-value and limit format setters, this one does notify. The string
    ''' is still not parsed or checked here.
    ''' </summary>
    Public Property SMSDateAndTimeFormat As String
        Set(value As String)
            m_SMSDateAndTimeFormat = value
            PropertyChanged("SMSDateAndTimeFormat")
        End Set
        Get
            Return m_SMSDateAndTimeFormat
        End Get
    End Property

    Public Property SMSIncludeAlarmLimit As Boolean
        Set(value As Boolean)
            m_SMSIncludeAlarmLimit = value
            PropertyChanged("SMSIncludeAlarmLimit")
        End Set
        Get
            Return m_SMSIncludeAlarmLimit
        End Get
    End Property

    ''' <summary>
    ''' Like the other value format strings, this one is stored silently with no PropertyChanged
    ''' call, while its flag SMSIncludeAlarmLimit notifies.
    ''' </summary>
    Public Property SMSAlarmLimitFormat As String
        Set(value As String)
            m_SMSAlarmLimitFormat = value
        End Set
        Get
            Return m_SMSAlarmLimitFormat
        End Get
    End Property

    Public Property SMSIncludeDocument As Boolean
        Set(value As Boolean)
            m_SMSIncludeDocument = value
            PropertyChanged("SMSIncludeDocument")
        End Set
        Get
            Return m_SMSIncludeDocument
        End Get
    End Property
    Public Property SMSIncludeComment As Boolean
        Set(value As Boolean)
            m_SMSIncludeComment = value
            PropertyChanged("SMSIncludeComment")
        End Set
        Get
            Return m_SMSIncludeComment
        End Get
    End Property


    ''' <summary>
    ''' This switch and SMSDisableSendingTimePeriodMinutes are stored separately. Turning the switch
    ''' off leaves the period in place, so a later re-enable picks up the old minutes.
    ''' </summary>
    Public Property SMSDisableSendingMultipleSMS As Boolean
        Set(value As Boolean)
            m_SMSDisableSendingMultipleSMS = value
            PropertyChanged("SMSDisableSendingMultipleSMS")
        End Set
        Get
            Return m_SMSDisableSendingMultipleSMS
        End Get
    End Property

    Public Property SMSDisableSendingTimePeriodMinutes As Integer
        Set(value As Integer)
            ' Negative minutes are floored at 0, so -10 is stored as 0. There is no upper bound,
            ' so Integer.MaxValue is kept as is.
            If value < 0 Then
                value = 0
            End If
            m_SMSDisableSendingTimePeriodMinutes = value
            ' Notification comes after the floor, so a listener reading the property after -10 was
            ' assigned sees 0, not -10.
            PropertyChanged("SMSDisableSendingTimePeriodMinutes")
        End Set
        Get
            Return m_SMSDisableSendingTimePeriodMinutes
        End Get
    End Property

    ''' <summary>
    ''' Stored silently: no PropertyChanged call, unlike most SMSInclude flags.
    ''' </summary>
    Public Property SMSIncludeItemNames As Boolean
        Set(value As Boolean)
            m_SMSIncludeItemNames = value
        End Set
        Get
            Return m_SMSIncludeItemNames
        End Get
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including zero and negatives such as -2, with no clamping and no
    ''' PropertyChanged call. The voice equivalent is a separate field.
    ''' </summary>
    Public Property SMSDateOffset As Integer
        Set(value As Integer)
            m_SMSDateOffset = value
        End Set
        Get
            Return m_SMSDateOffset
        End Get
    End Property

    ''' <summary>
    ''' SMSResend and SMSResendContinuously are independent fields. Neither setter changes the
    ''' other, so Continuously can be True while Resend is False.
    ''' </summary>
    Public Property SMSResend As Boolean
        Set(value As Boolean)
            m_SMSResend = value
            PropertyChanged("SMSResend")
        End Set
        Get
            Return m_SMSResend
        End Get
    End Property

    Public Property SMSResendContinuously As Boolean
        Set(value As Boolean)
            m_SMSResendContinuously = value
            PropertyChanged("SMSResendContinuously")
        End Set
        Get
            Return m_SMSResendContinuously
        End Get
    End Property

    ''' <summary>
    ''' Worked order example: with UseTagValueForSMSResendToNumber True and TagForSMSResendToNumber
    ''' "T1", assigning "555" stores it but leaves SMSResendToNumberToUse as before. Setting the
    ''' flag to False afterwards does not copy "555" across either, because that setter does no
    ''' copy. "555" reaches the ToUse value only when this property is assigned again.
    ''' </summary>
    Public Property SMSResendToNumber As String
        Set(value As String)
            m_SMSResendToNumber = value
            ' SMSResendToNumberToUse follows the typed number only when the tag override is off or
            ' names no tag. Otherwise it keeps whatever it held before. VB string "=" treats
            ' Nothing as equal to "", so a tag name that was never set counts as empty. Or
            ' evaluates both sides, which is harmless here because both are plain field reads.
            If m_UseTagValueForSMSResendToNumber = False Or m_TagForSMSResendToNumber = "" Then
                ' This goes through the SMSResendToNumberToUse property rather than a field, so
                ' any logic in that setter runs here too.
                SMSResendToNumberToUse = m_SMSResendToNumber
            End If
            PropertyChanged("SMSResendToNumber")
        End Set
        Get
            Return m_SMSResendToNumber
        End Get
    End Property

    ''' <summary>
    ''' This setter only stores and notifies. It does not refresh SMSResendToNumberToUse, so that
    ''' value reflects the override only as it stood when SMSResendToNumber was last assigned.
    ''' </summary>
    Public Property UseTagValueForSMSResendToNumber As Boolean
        Set(value As Boolean)
            m_UseTagValueForSMSResendToNumber = value
            PropertyChanged("UseTagValueForSMSResendToNumber")
        End Set
        Get
            Return m_UseTagValueForSMSResendToNumber
        End Get
    End Property
    ''' <summary>
    ''' Clearing the name to "" or Nothing does not refresh SMSResendToNumberToUse by itself. The
    ''' next SMSResendToNumber assignment sees the empty name and copies the typed number.
    ''' </summary>
    Public Property TagForSMSResendToNumber As String
        Set(value As String)
            m_TagForSMSResendToNumber = value
            PropertyChanged("TagForSMSResendToNumber")
        End Set
        Get
            Return m_TagForSMSResendToNumber
        End Get
    End Property

    ''' <summary>
    ''' The four SMSResendInclude flags cover active, not active, active acknowledged and not active
    ''' acknowledged alarms. Each is stored on its own, so all four can be False at once. Nothing
    ''' here forces at least one on.
    ''' </summary>
    Public Property SMSResendIncludeActiveAlarm As Boolean
        Set(value As Boolean)
            m_SMSResendIncludeActiveAlarm = value
            PropertyChanged("SMSResendIncludeActiveAlarm")
        End Set
        Get
            Return m_SMSResendIncludeActiveAlarm
        End Get
    End Property

    Public Property SMSResendIncludeNotActiveAlarm As Boolean
        Set(value As Boolean)
            m_SMSResendIncludeNotActiveAlarm = value
            PropertyChanged("SMSResendIncludeNotActiveAlarm")
        End Set
        Get
            Return m_SMSResendIncludeNotActiveAlarm
        End Get
    End Property

    Public Property SMSResendIncludeActiveAckedAlarm As Boolean
        Set(value As Boolean)
            m_SMSResendIncludeActiveAckedAlarm = value
            PropertyChanged("SMSResendIncludeActiveAckedAlarm")
        End Set
        Get
            Return m_SMSResendIncludeActiveAckedAlarm
        End Get
    End Property

    Public Property SMSResendIncludeNotActiveAckedAlarm As Boolean
        Set(value As Boolean)
            m_SMSResendIncludeNotActiveAckedAlarm = value
            PropertyChanged("SMSResendIncludeNotActiveAckedAlarm")
        End Set
        Get
            Return m_SMSResendIncludeNotActiveAckedAlarm
        End Get
    End Property


    ''' <summary>
    ''' SMSResendTimeDelay is independent of SMSResend. A delay is kept even while resending is
    ''' switched off.
    ''' </summary>
    Public Property SMSResendTimeDelay As Double
        Set(value As Double)
            ' A negative delay is floored at 0, so -2.5 becomes 0. Fractions are kept, so 0.25
            ' stays 0.25. There is no upper bound.
            If value < 0 Then
                value = 0
            End If
            m_SMSResendTimeDelay = value
            ' As with the minutes setters, the notification carries the floored value, so a
            ' listener reads 0 after -2.5 was assigned.
            PropertyChanged("SMSResendTimeDelay")
        End Set
        Get
            Return m_SMSResendTimeDelay
        End Get
    End Property
#End Region

#Region "Voice"

    ''' <summary>
    ''' Turning voice alarms off only changes this flag. Numbers, credentials and include flags
    ''' below keep their values, so switching it back on restores the previous setup.
    ''' </summary>
    Public Property VoiceAlarms As Boolean
        Set(value As Boolean)
            m_VoiceAlarms = value
            PropertyChanged("VoiceAlarms")
        End Set
        Get
            Return m_VoiceAlarms
        End Get
    End Property

    ''' <summary>
    ''' The setter does no range check and makes no PropertyChanged call. An enum value cast from an
    ''' integer that matches no named member is stored as it is.
    ''' </summary>
    Public Property VoiceProvider As ClassFENREVELProperties.NotificationProviderTypes
        Set(value As ClassFENREVELProperties.NotificationProviderTypes)
            m_VoiceProvider = value
        End Set
        Get
            Return m_VoiceProvider
        End Get
    End Property

    ''' <summary>
    ''' Unlike VoiceToNumber, the from number has no tag override and no ToUse counterpart, so this
    ''' setter only stores and notifies.
    ''' </summary>
    Public Property VoiceFromNumber As String
        Set(value As String)
            m_VoiceFromNumber = value
            PropertyChanged("VoiceFromNumber")
        End Set
        Get
            Return m_VoiceFromNumber
        End Get
    End Property

    Public Property VoiceToNumber As String
        Set(value As String)
            m_VoiceToNumber = value
            ' This mirrors SMSResendToNumber. VoiceToNumberToUse takes the typed number only when
            ' UseTagValueForVoiceToNumber is False or TagForVoiceToNumber is empty or Nothing.
            ' Otherwise the earlier ToUse value stays.
            If m_UseTagValueForVoiceToNumber = False Or m_TagForVoiceToNumber = "" Then
                VoiceToNumberToUse = m_VoiceToNumber
            End If
            PropertyChanged("VoiceToNumber")
        End Set
        Get
            Return m_VoiceToNumber
        End Get
    End Property

    ''' <summary>
    ''' Example: if VoiceToNumber is set to "100" while this flag is False, VoiceToNumberToUse
    ''' becomes "100". Setting this flag to True afterwards keeps "100" there, because this setter
    ''' does not touch VoiceToNumberToUse.
    ''' </summary>
    Public Property UseTagValueForVoiceToNumber As Boolean
        Set(value As Boolean)
            m_UseTagValueForVoiceToNumber = value
            PropertyChanged("UseTagValueForVoiceToNumber")
        End Set
        Get
            Return m_UseTagValueForVoiceToNumber
        End Get
    End Property

    ''' <summary>
    ''' Starts as Nothing on a new instance. The VoiceToNumber setter compares it with "" using VB
    ''' string equality, which counts Nothing as empty, so a fresh instance lets the typed number
    ''' through to VoiceToNumberToUse.
    ''' </summary>
    Private m_TagForVoiceToNumber As String
    Public Property TagForVoiceToNumber As String
        Set(value As String)
            ' Storing a new tag name does not refresh VoiceToNumberToUse. The name only takes
            ' effect in the VoiceToNumber check the next time that property is assigned.
            m_TagForVoiceToNumber = value
            PropertyChanged("TagForVoiceToNumber")
        End Set
        Get
            Return m_TagForVoiceToNumber
        End Get
    End Property

    ''' <summary>
    ''' The backing field is spelled m_VoiceAccountUserName with a capital N. VB identifiers are
    ''' case-insensitive, so it is the same field whichever casing is used. This setter makes no
    ''' PropertyChanged call.
    ''' </summary>
    Public Property VoiceAccountUsername As String
        Set(value As String)
            m_VoiceAccountUserName = value
        End Set
        Get
            Return m_VoiceAccountUserName
        End Get
    End Property

    ''' <summary>
    ''' The key is stored as given and not announced through PropertyChanged. This differs from
    ''' VoiceAuthenticationToken below, which notifies.
    ''' </summary>
    Public Property VoiceAccountAPIKey As String
        Set(value As String)
            m_VoiceAccountAPIKey = value
        End Set
        Get
            Return m_VoiceAccountAPIKey
        End Get
    End Property

    ''' <summary>
    ''' Like VoiceProvider, any value of the enum type is stored without a range check and without
    ''' notification.
    ''' </summary>
    Public Property VoiceLanguage As VoiceLanguages
        Set(value As VoiceLanguages)
            m_VoiceLanguage = value
        End Set
        Get
            Return m_VoiceLanguage
        End Get
    End Property

    ''' <summary>
    ''' The voice SID and token are separate fields from the SMS ones. Setting SMSAccountSID or
    ''' SMSAuthenticationToken never changes these, so both sets must be filled in if both channels
    ''' use the same account.
    ''' </summary>
    Public Property VoiceAccountSID As String
        Set(value As String)
            m_VoiceAccountSID = value
            PropertyChanged("VoiceAccountSID")
        End Set
        Get
            Return m_VoiceAccountSID
        End Get
    End Property

    Public Property VoiceAuthenticationToken As String
        Set(value As String)
            m_VoiceAuthenticationToken = value
            PropertyChanged("VoiceAuthenticationToken")
        End Set
        Get
            Return m_VoiceAuthenticationToken
        End Get
    End Property


    ''' <summary>
    ''' The VoiceInclude flags mirror the SMSInclude flags but use their own fields. Changing a
    ''' message option for SMS leaves the voice equivalent as it was.
    ''' </summary>
    Public Property VoiceIncludeAlarmID As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmID = value
            PropertyChanged("VoiceIncludeAlarmID")
        End Set
        Get
            Return m_VoiceIncludeAlarmID
        End Get
    End Property

    Public Property VoiceIncludeAlarmType As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmType = value
            PropertyChanged("VoiceIncludeAlarmType")
        End Set
        Get
            Return m_VoiceIncludeAlarmType
        End Get
    End Property


    Public Property VoiceIncludeAlarmGroup As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmGroup = value
            PropertyChanged("VoiceIncludeAlarmGroup")
        End Set
        Get
            Return m_VoiceIncludeAlarmGroup
        End Get
    End Property

    Public Property VoiceIncludeAlarmPriority As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmPriority = value
            PropertyChanged("VoiceIncludeAlarmPriority")
        End Set
        Get
            Return m_VoiceIncludeAlarmPriority
        End Get
    End Property

    Public Property VoiceIncludeAlarmText As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmText = value
            PropertyChanged("VoiceIncludeAlarmText")
        End Set
        Get
            Return m_VoiceIncludeAlarmText
        End Get
    End Property


    Public Property VoiceIncludeAlarmActiveStatus As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmActiveStatus = value
            PropertyChanged("VoiceIncludeAlarmActiveStatus")
        End Set
        Get
            Return m_VoiceIncludeAlarmActiveStatus
        End Get
    End Property

    Public Property VoiceIncludeAlarmAcknowledgedStatus As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmAcknowledgedStatus = value
            PropertyChanged("VoiceIncludeAlarmAcknowledgedStatus")
        End Set
        Get
            Return m_VoiceIncludeAlarmAcknowledgedStatus
        End Get
    End Property

    Public Property VoiceIncludeTimeDelay As Boolean
        Set(value As Boolean)
            m_VoiceIncludeTimeDelay = value
            PropertyChanged("VoiceIncludeTimeDelay")
        End Set
        Get
            Return m_VoiceIncludeTimeDelay
        End Get
    End Property

    Public Property VoiceIncludeAlarmValue As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmValue = value
            PropertyChanged("VoiceIncludeAlarmValue")
        End Set
        Get
            Return m_VoiceIncludeAlarmValue
        End Get
    End Property

    ''' <summary>
    ''' Stored silently, like its SMS counterpart, while VoiceIncludeAlarmValue notifies. The
    ''' pattern is not validated here.
    ''' </summary>
    Public Property VoiceAlarmValueFormat As String
        Set(value As String)
            m_VoiceAlarmValueFormat = value
        End Set
        Get
            Return m_VoiceAlarmValueFormat
        End Get
    End Property

    ''' <summary>
    ''' This flag skips PropertyChanged, unlike most VoiceInclude flags. It is also independent of
    ''' VoiceClearedValueFormat, which can hold a pattern while this is False.
    ''' </summary>
    Public Property VoiceIncludeClearedValue As Boolean
        Set(value As Boolean)
            m_VoiceIncludeClearedValue = value
        End Set
        Get
            Return m_VoiceIncludeClearedValue
        End Get
    End Property

    Public Property VoiceClearedValueFormat As String
        Set(value As String)
            m_VoiceClearedValueFormat = value
        End Set
        Get
            Return m_VoiceClearedValueFormat
        End Get
    End Property

    Public Property VoiceIncludeAlarmTime As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmTime = value
            PropertyChanged("VoiceIncludeAlarmTime")
        End Set
        Get
            Return m_VoiceIncludeAlarmTime
        End Get
    End Property


    Public Property VoiceIncludeClearedTime As Boolean
        Set(value As Boolean)
            m_VoiceIncludeClearedTime = value
            PropertyChanged("VoiceIncludeClearedTime")
        End Set
        Get
            Return m_VoiceIncludeClearedTime
        End Get
    End Property

    Public Property VoiceIncludeAcknowledgedTime As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAcknowledgedTime = value
            PropertyChanged("VoiceIncludeAcknowledgedTime")
        End Set
        Get
            Return m_VoiceIncludeAcknowledgedTime
        End Get
    End Property

    ''' <summary>
    ''' This format setter notifies, unlike the value, cleared-value and limit format setters. The
    ''' string itself is not checked.
    ''' </summary>
    Public Property VoiceDateAndTimeFormat As String
        Set(value As String)
            m_VoiceDateAndTimeFormat = value
            PropertyChanged("VoiceDateAndTimeFormat")
        End Set
        Get
            Return m_VoiceDateAndTimeFormat
        End Get
    End Property

    Public Property VoiceIncludeAlarmLimit As Boolean
        Set(value As Boolean)
            m_VoiceIncludeAlarmLimit = value
            PropertyChanged("VoiceIncludeAlarmLimit")
        End Set
        Get
            Return m_VoiceIncludeAlarmLimit
        End Get
    End Property

    ''' <summary>
    ''' Stored silently with no PropertyChanged call, matching SMSAlarmLimitFormat.
    ''' </summary>
    Public Property VoiceAlarmLimitFormat As String
        Set(value As String)
            m_VoiceAlarmLimitFormat = value
        End Set
        Get
            Return m_VoiceAlarmLimitFormat
        End Get
    End Property


    Public Property VoiceIncludeDocument As Boolean
        Set(value As Boolean)
            m_VoiceIncludeDocument = value
            PropertyChanged("VoiceIncludeDocument")
        End Set
        Get
            Return m_VoiceIncludeDocument
        End Get
    End Property
    Public Property VoiceIncludeComment As Boolean
        Set(value As Boolean)
            m_VoiceIncludeComment = value
            PropertyChanged("VoiceIncludeComment")
        End Set
        Get
            Return m_VoiceIncludeComment
        End Get
    End Property

    ''' <summary>
    ''' This switch is independent of VoiceDisableSendingTimePeriodMinutes. Turning it off keeps the
    ''' stored minutes for later.
    ''' </summary>
    Public Property VoiceDisableSendingMultipleVoice As Boolean
        Set(value As Boolean)
            m_VoiceDisableSendingMultipleVoice = value
            PropertyChanged("VoiceDisableSendingMultipleVoice")
        End Set
        Get
            Return m_VoiceDisableSendingMultipleVoice
        End Get
    End Property

    Public Property VoiceDisableSendingTimePeriodMinutes As Integer
        Set(value As Integer)
            ' Negative minutes are floored at 0, so -1 is stored as 0. There is no upper bound.
            If value < 0 Then
                value = 0
            End If
            m_VoiceDisableSendingTimePeriodMinutes = value
            ' The floored value is what listeners see, so a reader gets 0 after -1 was assigned.
            PropertyChanged("VoiceDisableSendingTimePeriodMinutes")
        End Set
        Get
            Return m_VoiceDisableSendingTimePeriodMinutes
        End Get
    End Property

    ''' <summary>
    ''' Stored silently, with no PropertyChanged call.
    ''' </summary>
    Public Property VoiceIncludeItemNames As Boolean
        Set(value As Boolean)
            m_VoiceIncludeItemNames = value
        End Set
        Get
            Return m_VoiceIncludeItemNames
        End Get
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including negatives, with no clamping and no notification. It is
    ''' kept separate from SMSDateOffset.
    ''' </summary>
    Public Property VoiceDateOffset As Integer
        Set(value As Integer)
            m_VoiceDateOffset = value
        End Set
        Get
            Return m_VoiceDateOffset
        End Get
    End Property

    ''' <summary>
    ''' VoiceResend and VoiceResendContinuously are independent. Neither setter adjusts the other or
    ''' VoiceResendTimeDelay.
    ''' </summary>
    Public Property VoiceResend As Boolean
        Set(value As Boolean)
            m_VoiceResend = value
            PropertyChanged("VoiceResend")
        End Set
        Get
            Return m_VoiceResend
        End Get
    End Property

    Public Property VoiceResendContinuously As Boolean
        Set(value As Boolean)
            m_VoiceResendContinuously = value
            PropertyChanged("VoiceResendContinuously")
        End Set
        Get
            Return m_VoiceResendContinuously
        End Get
    End Property


    Public Property VoiceResendToNumber As String
        Set(value As String)
            m_VoiceResendToNumber = value
            ' VoiceResendToNumberToUse is refreshed only when the override is off or its tag name
            ' is empty or Nothing. VB "=" treats Nothing as "". With the override active, the
            ' earlier ToUse value is kept.
            If m_UseTagValueForVoiceResendToNumber = False Or m_TagForVoiceResendToNumber = "" Then
                VoiceResendToNumberToUse = m_VoiceResendToNumber
            End If
            PropertyChanged("VoiceResendToNumber")
        End Set
        Get
            Return m_VoiceResendToNumber
        End Get
    End Property

    ''' <summary>
    ''' This setter does not refresh VoiceResendToNumberToUse. Turning the override off leaves the
    ''' old ToUse value until VoiceResendToNumber is assigned again.
    ''' </summary>
    Public Property UseTagValueForVoiceResendToNumber As Boolean
        Set(value As Boolean)
            m_UseTagValueForVoiceResendToNumber = value
            PropertyChanged("UseTagValueForVoiceResendToNumber")
        End Set
        Get
            Return m_UseTagValueForVoiceResendToNumber
        End Get
    End Property
    ''' <summary>
    ''' An empty or Nothing name lets the next VoiceResendToNumber assignment copy its number
    ''' across, but setting the name itself changes no ToUse value.
    ''' </summary>
    Public Property TagForVoiceResendToNumber As String
        Set(value As String)
            m_TagForVoiceResendToNumber = value
            PropertyChanged("TagForVoiceResendToNumber")
        End Set
        Get
            Return m_TagForVoiceResendToNumber
        End Get
    End Property

    ''' <summary>
    ''' The four VoiceResendInclude flags match the SMS resend filters but have their own fields.
    ''' Each is independent, so all four may be False.
    ''' </summary>
    Public Property VoiceResendIncludeActiveAlarm As Boolean
        Set(value As Boolean)
            m_VoiceResendIncludeActiveAlarm = value
            PropertyChanged("VoiceResendIncludeActiveAlarm")
        End Set
        Get
            Return m_VoiceResendIncludeActiveAlarm
        End Get
    End Property

    Public Property VoiceResendIncludeNotActiveAlarm As Boolean
        Set(value As Boolean)
            m_VoiceResendIncludeNotActiveAlarm = value
            PropertyChanged("VoiceResendIncludeNotActiveAlarm")
        End Set
        Get
            Return m_VoiceResendIncludeNotActiveAlarm
        End Get
    End Property

    Public Property VoiceResendIncludeActiveAckedAlarm As Boolean
        Set(value As Boolean)
            m_VoiceResendIncludeActiveAckedAlarm = value
            PropertyChanged("VoiceResendIncludeActiveAckedAlarm")
        End Set
        Get
            Return m_VoiceResendIncludeActiveAckedAlarm
        End Get
    End Property

    Public Property VoiceResendIncludeNotActiveAckedAlarm As Boolean
        Set(value As Boolean)
            m_VoiceResendIncludeNotActiveAckedAlarm = value
            PropertyChanged("VoiceResendIncludeNotActiveAckedAlarm")
        End Set
        Get
            Return m_VoiceResendIncludeNotActiveAckedAlarm
        End Get
    End Property


    Public Property VoiceResendTimeDelay As Double
        Set(value As Double)
            ' A negative delay is floored at 0, so -3 becomes 0. Fractions such as 1.5 are kept,
            ' and there is no upper bound.
            If value < 0 Then
                value = 0
            End If
            m_VoiceResendTimeDelay = value
            ' The notification follows the floor, so after -3 a listener reads 0.
            PropertyChanged("VoiceResendTimeDelay")
        End Set
        Get
            Return m_VoiceResendTimeDelay
        End Get
    End Property

#End Region

#Region "Tag Values for Active Alarms HTTP Sending"
    ''' <summary>
    ''' In this region each UseTagValueFor flag is paired with a TagFor name. The two are stored
    ''' separately, so a flag can be True while its name is "" or Nothing. No setter checks the
    ''' pairing or refreshes any other value.
    ''' </summary>
    Public Property UseTagValueForActiveAlarms As Boolean
        Set(value As Boolean)
            m_UseTagValueForActiveAlarms = value
            PropertyChanged("UseTagValueForActiveAlarms")
        End Set
        Get
            Return m_UseTagValueForActiveAlarms
        End Get
    End Property
    ''' <summary>
    ''' This holds a tag name only. No check is made that the tag exists or that its name is
    ''' non-empty.
    ''' </summary>
    Private m_TagForActiveAlarms As String
    Public Property TagForActiveAlarms As String
        Set(value As String)
            m_TagForActiveAlarms = value
            PropertyChanged("TagForActiveAlarms")
        End Set
        Get
            Return m_TagForActiveAlarms
        End Get
    End Property
    Public Property UseTagValueForActiveNotAckedAlarms As Boolean
        Set(value As Boolean)
            m_UseTagValueForActiveNotAckedAlarms = value
            PropertyChanged("UseTagValueForActiveNotAckedAlarms")
        End Set
        Get
            Return m_UseTagValueForActiveNotAckedAlarms
        End Get
    End Property
    ''' <summary>
    ''' Starts as Nothing on a new instance. Like the other tag names in this region, the setter
    ''' stores whatever string it receives, including "".
    ''' </summary>
    Private m_TagForActiveNotAckedAlarms As String
    Public Property TagForActiveNotAckedAlarms As String
        Set(value As String)
            m_TagForActiveNotAckedAlarms = value
            PropertyChanged("TagForActiveNotAckedAlarms")
        End Set
        Get
            Return m_TagForActiveNotAckedAlarms
        End Get
    End Property
    ''' <summary>
    ''' The state pairs above and below are fully independent. Enabling one state's tag does not
    ''' enable or disable the others, and two states may name the same tag.
    ''' </summary>
    Public Property UseTagValueForActiveAckedAlarms As Boolean
        Set(value As Boolean)
            m_UseTagValueForActiveAckedAlarms = value
            PropertyChanged("UseTagValueForActiveAckedAlarms")
        End Set
        Get
            Return m_UseTagValueForActiveAckedAlarms
        End Get
    End Property
    Private m_TagForActiveAckedAlarms As String
    Public Property TagForActiveAckedAlarms As String
        Set(value As String)
            m_TagForActiveAckedAlarms = value
            PropertyChanged("TagForActiveAckedAlarms")
        End Set
        Get
            Return m_TagForActiveAckedAlarms
        End Get
    End Property

    Public Property UseTagValueForNotActiveNotAckedAlarms As Boolean
        Set(value As Boolean)
            m_UseTagValueForNotActiveNotAckedAlarms = value
            PropertyChanged("UseTagValueForNotActiveNotAckedAlarms")
        End Set
        Get
            Return m_UseTagValueForNotActiveNotAckedAlarms
        End Get
    End Property
    Private m_TagForNotActiveNotAckedAlarms As String
    Public Property TagForNotActiveNotAckedAlarms As String
        Set(value As String)
            m_TagForNotActiveNotAckedAlarms = value
            PropertyChanged("TagForNotActiveNotAckedAlarms")
        End Set
        Get
            Return m_TagForNotActiveNotAckedAlarms
        End Get
    End Property

    Public Property UseTagValueForNotActiveAckedAlarms As Boolean
        Set(value As Boolean)
            m_UseTagValueForNotActiveAckedAlarms = value
            PropertyChanged("UseTagValueForNotActiveAckedAlarms")
        End Set
        Get
            Return m_UseTagValueForNotActiveAckedAlarms
        End Get
    End Property
    Private m_TagForNotActiveAckedAlarms As String
    Public Property TagForNotActiveAckedAlarms As String
        Set(value As String)
            m_TagForNotActiveAckedAlarms = value
            PropertyChanged("TagForNotActiveAckedAlarms")
        End Set
        Get
            Return m_TagForNotActiveAckedAlarms
        End Get
    End Property

    ''' <summary>
    ''' The Count pairs are a separate set from the state pairs above. Enabling
    ''' UseTagValueForActiveAlarms does not enable UseTagValueForActiveAlarmsCount, and each has its
    ''' own tag name.
    ''' </summary>
    Public Property UseTagValueForActiveAlarmsCount As Boolean
        Set(value As Boolean)
            m_UseTagValueForActiveAlarmsCount = value
            PropertyChanged("UseTagValueForActiveAlarmsCount")
        End Set
        Get
            Return m_UseTagValueForActiveAlarmsCount
        End Get
    End Property
    Private m_TagForActiveAlarmsCount As String
    Public Property TagForActiveAlarmsCount As String
        Set(value As String)
            m_TagForActiveAlarmsCount = value
            PropertyChanged("TagForActiveAlarmsCount")
        End Set
        Get
            Return m_TagForActiveAlarmsCount
        End Get
    End Property
    Public Property UseTagValueForActiveNotAckedAlarmsCount As Boolean
        Set(value As Boolean)
            m_UseTagValueForActiveNotAckedAlarmsCount = value
            PropertyChanged("UseTagValueForActiveNotAckedAlarmsCount")
        End Set
        Get
            Return m_UseTagValueForActiveNotAckedAlarmsCount
        End Get
    End Property
    Private m_TagForActiveNotAckedAlarmsCount As String
    Public Property TagForActiveNotAckedAlarmsCount As String
        Set(value As String)
            m_TagForActiveNotAckedAlarmsCount = value
            PropertyChanged("TagForActiveNotAckedAlarmsCount")
        End Set
        Get
            Return m_TagForActiveNotAckedAlarmsCount
        End Get
    End Property
    Public Property UseTagValueForActiveAckedAlarmsCount As Boolean
        Set(value As Boolean)
            m_UseTagValueForActiveAckedAlarmsCount = value
            PropertyChanged("UseTagValueForActiveAckedAlarmsCount")
        End Set
        Get
            Return m_UseTagValueForActiveAckedAlarmsCount
        End Get
    End Property
    ''' <summary>
    ''' Starts as Nothing, as does every tag name field declared in this region.
    ''' </summary>
    Private m_TagForActiveAckedAlarmsCount As String
    Public Property TagForActiveAckedAlarmsCount As String
        Set(value As String)
            m_TagForActiveAckedAlarmsCount = value
            PropertyChanged("TagForActiveAckedAlarmsCount")
        End Set
        Get
            Return m_TagForActiveAckedAlarmsCount
        End Get
    End Property

    Public Property UseTagValueForNotActiveNotAckedAlarmsCount As Boolean
        Set(value As Boolean)
            m_UseTagValueForNotActiveNotAckedAlarmsCount = value
            PropertyChanged("UseTagValueForNotActiveNotAckedAlarmsCount")
        End Set
        Get
            Return m_UseTagValueForNotActiveNotAckedAlarmsCount
        End Get
    End Property
    Private m_TagForNotActiveNotAckedAlarmsCount As String
    Public Property TagForNotActiveNotAckedAlarmsCount As String
        Set(value As String)
            m_TagForNotActiveNotAckedAlarmsCount = value
            PropertyChanged("TagForNotActiveNotAckedAlarmsCount")
        End Set
        Get
            Return m_TagForNotActiveNotAckedAlarmsCount
        End Get
    End Property

    Public Property UseTagValueForNotActiveAckedAlarmsCount As Boolean
        Set(value As Boolean)
            m_UseTagValueForNotActiveAckedAlarmsCount = value
            PropertyChanged("UseTagValueForNotActiveAckedAlarmsCount")
        End Set
        Get
            Return m_UseTagValueForNotActiveAckedAlarmsCount
        End Get
    End Property
    Private m_TagForNotActiveAckedAlarmsCount As String
    Public Property TagForNotActiveAckedAlarmsCount As String
        Set(value As String)
            m_TagForNotActiveAckedAlarmsCount = value
            PropertyChanged("TagForNotActiveAckedAlarmsCount")
        End Set
        Get
            Return m_TagForNotActiveAckedAlarmsCount
        End Get
    End Property

    ''' <summary>
    ''' This flag, its tag name and TimePeriodForNumberOfActiveAlarms are set independently. The
    ''' period keeps its value while the flag is off.
    ''' </summary>
    Public Property UseTagValueForNumberOfActiveAlarmsInPeriod As Boolean
        Set(value As Boolean)
            m_UseTagValueForNumberOfActiveAlarmsInPeriod = value
            PropertyChanged("UseTagValueForNumberOfActiveAlarmsInPeriod")
        End Set
        Get
            Return m_UseTagValueForNumberOfActiveAlarmsInPeriod
        End Get
    End Property
    Private m_TagForNumberOfActiveAlarmsInPeriod As String
    Public Property TagForNumberOfActiveAlarmsInPeriod As String
        Set(value As String)
            m_TagForNumberOfActiveAlarmsInPeriod = value
            PropertyChanged("TagForNumberOfActiveAlarmsInPeriod")
        End Set
        Get
            Return m_TagForNumberOfActiveAlarmsInPeriod
        End Get
    End Property
    Public Property TimePeriodForNumberOfActiveAlarms As Double
        Set(value As Double)
            ' A negative period is floored at 0, so -4 becomes 0. Fractions are kept, so 0.5 stays
            ' 0.5, and 0 itself is accepted.
            If value < 0 Then
                value = 0
            End If
            m_TimePeriodForNumberOfActiveAlarms = value
            ' The floor runs before notification, so a listener sees 0 after -4 was assigned.
            PropertyChanged("TimePeriodForNumberOfActiveAlarms")
        End Set
        Get
            Return m_TimePeriodForNumberOfActiveAlarms
        End Get
    End Property

    ''' <summary>
    ''' This count has its own period, TimePeriodForNumberOfAlarmsStillActive, kept apart from
    ''' TimePeriodForNumberOfActiveAlarms. Changing one period does not move the other.
    ''' </summary>
    Public Property UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod As Boolean
        Set(value As Boolean)
            m_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod = value
            PropertyChanged("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod")
        End Set
        Get
            Return m_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod
        End Get
    End Property
    Private m_TagForNumberOfAlarmsStillActiveMoreThanPeriod As String
    Public Property TagForNumberOfAlarmsStillActiveMoreThanPeriod As String
        Set(value As String)
            m_TagForNumberOfAlarmsStillActiveMoreThanPeriod = value
            PropertyChanged("TagForNumberOfAlarmsStillActiveMoreThanPeriod")
        End Set
        Get
            Return m_TagForNumberOfAlarmsStillActiveMoreThanPeriod
        End Get
    End Property
    Public Property TimePeriodForNumberOfAlarmsStillActive As Double
        Set(value As Double)
            ' A negative period is floored at 0, so -1.25 becomes 0. Positive values, including
            ' fractions, are kept unchanged with no upper limit.
            If value < 0 Then
                value = 0
            End If
            m_TimePeriodForNumberOfAlarmsStillActive = value
            ' As with the other period, the value passed on to listeners is the floored one, so
            ' -1.25 is read back as 0.
            PropertyChanged("TimePeriodForNumberOfAlarmsStillActive")
        End Set
        Get
            Return m_TimePeriodForNumberOfAlarmsStillActive
        End Get
    End Property


    ''' <summary>
    ''' This flag shares no field with UseTagValueForNumberOfActiveAlarmsInPeriod. Both can be True
    ''' at once, and neither setter changes the other.
    ''' </summary>
    Public Property StoreNumberOfActiveAlarmsInPeriod As Boolean
        Set(value As Boolean)
            m_StoreNumberOfActiveAlarmsInPeriod = value
            PropertyChanged("StoreNumberOfActiveAlarmsInPeriod")
        End Set
        Get
            Return m_StoreNumberOfActiveAlarmsInPeriod
        End Get
    End Property
    ''' <summary>
    ''' The path is stored as given, with no check that it is rooted, non-empty or that the folder
    ''' exists. It is kept even while StoreNumberOfActiveAlarmsInPeriod is False.
    ''' </summary>
    Public Property FolderPathForNumberOfActiveAlarmsInPeriod As String
        Set(value As String)
            m_FolderPathForNumberOfActiveAlarmsInPeriod = value
            PropertyChanged("FolderPathForNumberOfActiveAlarmsInPeriod")
        End Set
        Get
            Return m_FolderPathForNumberOfActiveAlarmsInPeriod
        End Get
    End Property

#End Region

End Class
