' Holds the e-mail, SMS, webhook, resend and acknowledgement settings of an alarm notification as
' private fields behind public properties. Most setters store the value and then call
' PropertyChanged with the property's own name, while a number of them store the value and nothing
' else. The setters for the e-mail to-address, e-mail resend address and SMS to-number also copy
' the new value into the matching "ToUse" member when no tag override is in force.
' GetConfigReviewIssues gives ConfigValidators.ValidateAlarmNotificationProps a function that
' turns a setting key into text, with secrets masked, and returns whatever that validator reports.
Imports System.Runtime.Serialization

Partial Public Class ClassAlarmNotification
    Implements ISerializable

    ''' <summary>
    ''' Does no checking itself: the validator calls the lambda below once per key it wants and
    ''' builds the list of string arrays that is returned. Every value reaches the validator as a
    ''' string, so Booleans become "True" or "False" and numbers and the provider settings use
    ''' ToString.
    ''' </summary>
    Friend Function GetConfigReviewIssues() As List(Of String())
        Return ConfigValidators.ValidateAlarmNotificationProps(
            Function(k)
                ' Keys are matched against these literals as the validator passes them, for
                ' example "SMSAccountUsername" for the field m_SMSAccountUserName. A key with no
                ' Case here falls through to Case Else.
                Select Case k
                    ' Spells the Boolean out explicitly, so the validator always gets one of
                    ' exactly two strings for a flag, never an empty one.
                    Case "EMailAlarms" : Return If(m_EMailAlarms = True, "True", "False")
                    Case "EMailOutgoingMailServer" : Return m_EMailOutgoingMailServer
                    Case "EMailFromAddress" : Return m_EMailFromAddress
                    Case "UseTagValueForEMailToAddress" : Return If(m_UseTagValueForEMailToAddress = True, "True", "False")
                    Case "EMailToAddress" : Return m_EMailToAddress

                    Case "SMSAlarms" : Return If(m_SMSAlarms = True, "True", "False")
                    Case "UseTagValueForSMSToNumber" : Return If(m_UseTagValueForSMSToNumber = True, "True", "False")
                    Case "SMSToNumber" : Return m_SMSToNumber

                    Case "VoiceAlarms" : Return If(m_VoiceAlarms = True, "True", "False")
                    Case "UseTagValueForVoiceToNumber" : Return If(m_UseTagValueForVoiceToNumber = True, "True", "False")
                    Case "VoiceToNumber" : Return m_VoiceToNumber
                    Case "SMSFromNumber" : Return m_SMSFromNumber
                    Case "VoiceFromNumber" : Return m_VoiceFromNumber
                    ' The provider is reported by its ToString text rather than as a number, so
                    ' the validator compares against names.
                    Case "SMSProvider" : Return m_SMSProvider.ToString()
                    Case "VoiceProvider" : Return m_VoiceProvider.ToString()
                    Case "SMSAccountSID" : Return m_SMSAccountSID
                    Case "VoiceAccountSID" : Return m_VoiceAccountSID
                    Case "SMSAccountUsername" : Return m_SMSAccountUserName
                    Case "VoiceAccountUsername" : Return m_VoiceAccountUserName
                    ' Secrets are masked: a stored token such as "abc" is reported as "***", and
                    ' an empty token as "". The validator can tell whether a value is present
                    ' without ever seeing it.
                    Case "SMSAuthenticationToken" : Return If(m_SMSAuthenticationToken = "", "", "***")
                    Case "VoiceAuthenticationToken" : Return If(m_VoiceAuthenticationToken = "", "", "***")
                    Case "SMSAccountAPIKey" : Return If(m_SMSAccountAPIKey = "", "", "***")
                    Case "VoiceAccountAPIKey" : Return If(m_VoiceAccountAPIKey = "", "", "***")
                    Case "SMSResend" : Return If(m_SMSResend = True, "True", "False")

                    Case "VoiceResend" : Return If(m_VoiceResend = True, "True", "False")
                    Case "SMSResendToNumber" : Return m_SMSResendToNumber
                    Case "VoiceResendToNumber" : Return m_VoiceResendToNumber
                    Case "UseTagValueForSMSResendToNumber" : Return If(m_UseTagValueForSMSResendToNumber = True, "True", "False")
                    Case "UseTagValueForVoiceResendToNumber" : Return If(m_UseTagValueForVoiceResendToNumber = True, "True", "False")

                    Case "EMailUseCredentials" : Return If(m_EMailUseCredentials = True, "True", "False")
                    Case "EMailUsername" : Return m_EMailUsername
                    ' The SMTP password is masked the same way as the provider tokens and keys.
                    Case "EMailPassword" : Return If(m_EMailPassword = "", "", "***")
                    Case "EMailEnableAcknowledge" : Return If(m_EMailEnableAcknowledge = True, "True", "False")
                    Case "EMailIncomingUsername" : Return m_EMailIncomingUsername
                    Case "EMailIncomingPassword" : Return If(m_EMailIncomingPassword = "", "", "***")
                    ' Port numbers become their decimal text, e.g. 587 gives "587", and 0 gives
                    ' "0" rather than an empty string.
                    Case "EMailOutgoingPortNumber" : Return m_EMailOutgoingPortNumber.ToString()
                    Case "EMailIncomingPortNumber" : Return m_EMailIncomingPortNumber.ToString()
                    Case "WebhookAlarms" : Return If(m_WebhookAlarms = True, "True", "False")
                    ' Endpoints are passed as the single stored string, unparsed.
                    Case "WebhookEndpoints" : Return m_WebhookEndpoints
                    Case "WebhookEnableAcknowledge" : Return If(m_WebhookEnableAcknowledge = True, "True", "False")
                    Case "WebhookAckBaseUrl" : Return m_WebhookAckBaseUrl

                    ' Any key not listed returns "", the same value an unset text setting gives,
                    ' so the validator cannot tell an unknown key from a blank one.
                    Case Else : Return ""
                End Select
            End Function
        )
    End Function


    ''' <summary>
    ''' Master switch for e-mail notification, raising PropertyChanged after the value is stored.
    ''' </summary>
    Public Property EMailAlarms() As Boolean
        Get
            Return m_EMailAlarms
        End Get
        Set(ByVal value As Boolean)
            m_EMailAlarms = value
            PropertyChanged("EMailAlarms")
        End Set
    End Property

    Public Property EMailFromAddress() As String
        Get
            Return m_EMailFromAddress
        End Get
        Set(ByVal value As String)
            m_EMailFromAddress = value
            PropertyChanged("EMailFromAddress")
        End Set
    End Property

    ''' <summary>
    ''' Stores the configured recipient and, where no tag supplies the address, makes it the address
    ''' actually used.
    ''' </summary>
    Public Property EMailToAddress() As String
        Get
            Return m_EMailToAddress
        End Get
        Set(ByVal value As String)
            m_EMailToAddress = value
            ' Copies into EMailToAddressToUse only when the tag override is off or no tag is
            ' named. For example, with UseTagValueForEMailToAddress True and TagForEMailToAddress
            ' "T1", EMailToAddressToUse keeps its current value; with the tag name "" it becomes
            ' the new address. VB compares a Nothing string as equal to "", so an unset tag name
            ' counts as empty.
            If m_UseTagValueForEMailToAddress = False Or m_TagForEMailToAddress = "" Then
                EMailToAddressToUse = m_EMailToAddress
                ' Logs the address now in use only when alarm notification transaction logging is
                ' turned on.
                If OASLogs.m_LogTransactionsAlarmNotification = True Then
                    OASLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " EMailToAddress: EMailToAddressToUse: " & EMailToAddressToUse)
                End If
            End If
            PropertyChanged("EMailToAddress")
        End Set
    End Property

    ''' <summary>
    ''' Only stores, logs and notifies: EMailToAddressToUse is not recomputed here. Setting
    ''' EMailToAddress after this flag and the tag name are set is what decides whether the literal
    ''' address is copied.
    ''' </summary>
    Public Property UseTagValueForEMailToAddress() As Boolean
        Get
            Return m_UseTagValueForEMailToAddress
        End Get
        Set(ByVal value As Boolean)
            m_UseTagValueForEMailToAddress = value
            If OASLogs.m_LogTransactionsAlarmNotification = True Then
                OASLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " UseTagValueForEMailToAddress: UseTagValueForEMailToAddress: " & m_UseTagValueForEMailToAddress.ToString())
            End If
            PropertyChanged("UseTagValueForEMailToAddress")
        End Set
    End Property

    ''' <summary>
    ''' Changing the tag name does not update EMailToAddressToUse either; the copy happens only in
    ''' the EMailToAddress setter.
    ''' </summary>
    Public Property TagForEMailToAddress() As String
        Get
            Return m_TagForEMailToAddress
        End Get
        Set(ByVal value As String)
            m_TagForEMailToAddress = value
            If OASLogs.m_LogTransactionsAlarmNotification = True Then
                OASLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " TagForEMailToAddress: TagForEMailToAddress: " & m_TagForEMailToAddress)
            End If
            PropertyChanged("TagForEMailToAddress")
        End Set
    End Property

    ''' <summary>
    ''' Stored and notified only; there is no tag override or "ToUse" copy for the CC address.
    ''' </summary>
    Public Property EMailCCAddress() As String
        Get
            Return m_EMailCCAddress
        End Get
        Set(ByVal value As String)
            m_EMailCCAddress = value
            PropertyChanged("EMailCCAddress")
        End Set
    End Property

    Public Property EMailOutgoingMailServer() As String
        Get
            Return m_EMailOutgoingMailServer
        End Get
        Set(ByVal value As String)
            m_EMailOutgoingMailServer = value
            PropertyChanged("EMailOutgoingMailServer")
        End Set
    End Property

    ''' <summary>
    ''' Whether the SMTP user name and password are to be used; both are stored regardless of this
    ''' flag.
    ''' </summary>
    Public Property EMailUseCredentials() As Boolean
        Get
            Return m_EMailUseCredentials
        End Get
        Set(ByVal value As Boolean)
            m_EMailUseCredentials = value
            PropertyChanged("EMailUseCredentials")
        End Set
    End Property

    ''' <summary>
    ''' Not range-checked, so any Integer, including 0 or negative values, is stored as given.
    ''' </summary>
    Public Property EMailOutgoingPortNumber() As Integer
        Get
            Return m_EMailOutgoingPortNumber
        End Get
        Set(ByVal value As Integer)
            m_EMailOutgoingPortNumber = value
            PropertyChanged("EMailOutgoingPortNumber")
        End Set
    End Property

    Public Property EMailUsername() As String
        Get
            Return m_EMailUsername
        End Get
        Set(ByVal value As String)
            m_EMailUsername = value
            PropertyChanged("EMailUsername")
        End Set
    End Property

    ''' <summary>
    ''' Stored in plain form here; only GetConfigReviewIssues masks it.
    ''' </summary>
    Public Property EMailPassword() As String
        Get
            Return m_EMailPassword
        End Get
        Set(ByVal value As String)
            m_EMailPassword = value
            PropertyChanged("EMailPassword")
        End Set
    End Property

    ''' <summary>
    ''' The PropertyChanged name is spelled "EmailSubject", matching this property's name rather
    ''' than the field's capitalisation.
    ''' </summary>
    Public Property EmailSubject() As String
        Get
            Return m_EMailSubject
        End Get
        Set(ByVal value As String)
            m_EMailSubject = value
            PropertyChanged("EmailSubject")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the neighbouring flags, this setter stores the value without raising PropertyChanged.
    ''' </summary>
    Public Property EMailSubjectFromAlarmMessage() As Boolean
        Get
            Return m_EMailSubjectFromAlarmMessage
        End Get
        Set(ByVal value As Boolean)
            m_EMailSubjectFromAlarmMessage = value
        End Set
    End Property

    ''' <summary>
    ''' The EMailInclude... flags that follow each choose one item of alarm detail; every setter
    ''' stores its flag and raises PropertyChanged with its own name.
    ''' </summary>
    Public Property EMailIncludeAlarmID() As Boolean
        Get
            Return m_EMailIncludeAlarmID
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmID = value
            PropertyChanged("EMailIncludeAlarmID")
        End Set
    End Property

    Public Property EMailIncludeAlarmType() As Boolean
        Get
            Return m_EMailIncludeAlarmType
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmType = value
            PropertyChanged("EMailIncludeAlarmType")
        End Set
    End Property

    Public Property EMailIncludeAlarmGroup() As Boolean
        Get
            Return m_EMailIncludeAlarmGroup
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmGroup = value
            PropertyChanged("EMailIncludeAlarmGroup")
        End Set
    End Property

    Public Property EMailIncludeAlarmPriority() As Boolean
        Get
            Return m_EMailIncludeAlarmPriority
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmPriority = value
            PropertyChanged("EMailIncludeAlarmPriority")
        End Set
    End Property

    Public Property EMailIncludeAlarmText() As Boolean
        Get
            Return m_EMailIncludeAlarmText
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmText = value
            PropertyChanged("EMailIncludeAlarmText")
        End Set
    End Property

    Public Property EMailIncludeAlarmActiveStatus() As Boolean
        Get
            Return m_EMailIncludeAlarmActiveStatus
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmActiveStatus = value
            PropertyChanged("EMailIncludeAlarmActiveStatus")
        End Set
    End Property

    Public Property EMailIncludeAlarmAcknowledgedStatus() As Boolean
        Get
            Return m_EMailIncludeAlarmAcknowledgedStatus
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmAcknowledgedStatus = value
            PropertyChanged("EMailIncludeAlarmAcknowledgedStatus")
        End Set
    End Property

    Public Property EMailIncludeTimeDelay() As Boolean
        Get
            Return m_EMailIncludeTimeDelay
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeTimeDelay = value
            PropertyChanged("EMailIncludeTimeDelay")
        End Set
    End Property

    Public Property EMailIncludeAlarmValue() As Boolean
        Get
            Return m_EMailIncludeAlarmValue
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmValue = value
            PropertyChanged("EMailIncludeAlarmValue")
        End Set
    End Property

    ''' <summary>
    ''' Format text for the alarm value, stored without notification or validation.
    ''' </summary>
    Public Property EMailAlarmValueFormat() As String
        'AlarmValues
        Get
            Return m_EMailAlarmValueFormat
        End Get
        Set(ByVal Value As String)
            m_EMailAlarmValueFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored without raising PropertyChanged, like the two format settings around it.
    ''' </summary>
    Public Property EMailIncludeClearedValue() As Boolean
        Get
            Return m_EMailIncludeClearedValue
        End Get
        Set(ByVal Value As Boolean)
            m_EMailIncludeClearedValue = Value
        End Set
    End Property

    Public Property EMailClearedValueFormat() As String
        'AlarmValues
        Get
            Return m_EMailClearedValueFormat
        End Get
        Set(ByVal Value As String)
            m_EMailClearedValueFormat = Value
        End Set
    End Property

    Public Property EMailIncludeAlarmTime() As Boolean
        Get
            Return m_EMailIncludeAlarmTime
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmTime = value
            PropertyChanged("EMailIncludeAlarmTime")
        End Set
    End Property

    Public Property EMailIncludeClearedTime() As Boolean
        Get
            Return m_EMailIncludeClearedTime
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeClearedTime = value
            PropertyChanged("EMailIncludeClearedTime")
        End Set
    End Property

    Public Property EMailIncludeAcknowledgedTime() As Boolean
        Get
            Return m_EMailIncludeAcknowledgedTime
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAcknowledgedTime = value
            PropertyChanged("EMailIncludeAcknowledgedTime")
        End Set
    End Property

    ''' <summary>
    ''' The format string is stored as given; nothing here checks that it is a valid date format.
    ''' </summary>
    Public Property EMailDateAndTimeFormat() As String
        Get
            Return m_EMailDateAndTimeFormat
        End Get
        Set(ByVal value As String)
            m_EMailDateAndTimeFormat = value
            PropertyChanged("EMailDateAndTimeFormat")
        End Set
    End Property

    Public Property EMailIncludeAlarmLimit() As Boolean
        Get
            Return m_EMailIncludeAlarmLimit
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeAlarmLimit = value
            PropertyChanged("EMailIncludeAlarmLimit")
        End Set
    End Property

    ''' <summary>
    ''' Limit format text, stored silently like the value formats.
    ''' </summary>
    Public Property EMailAlarmLimitFormat() As String
        'AlarmLimit
        Get
            Return m_EMailAlarmLimitFormat
        End Get
        Set(ByVal Value As String)
            m_EMailAlarmLimitFormat = Value
        End Set
    End Property

    Public Property EMailIncludeDocument() As Boolean
        Get
            Return m_EMailIncludeDocument
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeDocument = value
            PropertyChanged("EMailIncludeDocument")
        End Set
    End Property

    Public Property EMailIncludeComment() As Boolean
        Get
            Return m_EMailIncludeComment
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeComment = value
            PropertyChanged("EMailIncludeComment")
        End Set
    End Property

    ''' <summary>
    ''' Works with EMailDisableSendingTimePeriodMinutes, which holds the window length for this
    ''' flag.
    ''' </summary>
    Public Property EMailDisableSendingMultipleEMails() As Boolean
        Get
            Return m_EMailDisableSendingMultipleEMails
        End Get
        Set(ByVal value As Boolean)
            m_EMailDisableSendingMultipleEMails = value
            PropertyChanged("EMailDisableSendingMultipleEMails")
        End Set
    End Property

    ''' <summary>
    ''' Negative input is clamped to zero: -5 is stored as 0, while 0 and positive values are stored
    ''' as given. PropertyChanged therefore reports the clamped value.
    ''' </summary>
    Public Property EMailDisableSendingTimePeriodMinutes() As Integer
        Get
            Return m_EMailDisableSendingTimePeriodMinutes
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0

            m_EMailDisableSendingTimePeriodMinutes = value
            PropertyChanged("EMailDisableSendingTimePeriodMinutes")
        End Set
    End Property

    ''' <summary>
    ''' Stored silently, with no PropertyChanged call.
    ''' </summary>
    Public Property EMailIncludeItemNames() As Boolean
        Get
            Return m_EMailIncludeItemNames
        End Get
        Set(ByVal value As Boolean)
            m_EMailIncludeItemNames = value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer offset is accepted, including negative ones, and no notification is raised.
    ''' </summary>
    Public Property EMailDateOffset As Integer
        Get
            Return m_EMailDateOffset
        End Get
        Set(ByVal Value As Integer)
            m_EMailDateOffset = Value
        End Set
    End Property

    ''' <summary>
    ''' The SSL, SSL3, TLS, TLS11 and TLS12 flags are independent fields; nothing in these setters
    ''' clears one when another is set.
    ''' </summary>
    Public Property EMailSSL() As Boolean
        Get
            Return m_EMailSSL
        End Get
        Set(ByVal value As Boolean)
            m_EMailSSL = value
            PropertyChanged("EMailSSL")
        End Set
    End Property
    Public Property EmailSSL3 As Boolean
        Get
            Return m_EmailSSL3
        End Get
        Set(ByVal Value As Boolean)
            m_EmailSSL3 = Value
            PropertyChanged("EmailSSL3")
        End Set
    End Property
    Public Property EmailTLS As Boolean
        Get
            Return m_EmailTLS
        End Get
        Set(ByVal Value As Boolean)
            m_EmailTLS = Value
            PropertyChanged("EmailTLS")
        End Set
    End Property
    Public Property EmailTLS11 As Boolean
        Get
            Return m_EmailTLS11
        End Get
        Set(ByVal Value As Boolean)
            m_EmailTLS11 = Value
            PropertyChanged("EmailTLS11")
        End Set
    End Property
    Public Property EmailTLS12 As Boolean
        Get
            Return m_EmailTLS12
        End Get
        Set(ByVal Value As Boolean)
            m_EmailTLS12 = Value
            PropertyChanged("EmailTLS12")
        End Set
    End Property
    ''' <summary>
    ''' Stored and notified like the protocol flags above.
    ''' </summary>
    Public Property AlternateMailConnection As Boolean
        Get
            Return m_AlternateMailConnection
        End Get
        Set(ByVal Value As Boolean)
            m_AlternateMailConnection = Value
            PropertyChanged("AlternateMailConnection")
        End Set
    End Property


    ''' <summary>
    ''' Resend switch for e-mail; the resend address and the ResendInclude... filters below hold its
    ''' settings.
    ''' </summary>
    Public Property EMailResend() As Boolean
        Get
            Return m_EMailResend
        End Get
        Set(ByVal value As Boolean)
            m_EMailResend = value
            PropertyChanged("EMailResend")
        End Set
    End Property

    ''' <summary>
    ''' The property name and the PropertyChanged name use "EMail", while the backing field is
    ''' spelled m_EmailResendContinuously.
    ''' </summary>
    Public Property EMailResendContinuously() As Boolean
        Get
            Return m_EmailResendContinuously
        End Get
        Set(ByVal Value As Boolean)
            m_EmailResendContinuously = Value
            PropertyChanged("EMailResendContinuously")
        End Set
    End Property

    ''' <summary>
    ''' Same rule as EMailToAddress: EMailResendToAddressToUse takes the new value only when the tag
    ''' override is off or no tag is named, but unlike that setter nothing is logged.
    ''' </summary>
    Public Property EMailResendToAddress() As String
        Get
            Return m_EMailResendToAddress
        End Get
        Set(ByVal value As String)
            m_EMailResendToAddress = value
            If m_UseTagValueForEMailResendToAddress = False Or m_TagForEMailResendToAddress = "" Then
                EMailResendToAddressToUse = m_EMailResendToAddress
            End If
            PropertyChanged("EMailResendToAddress")
        End Set
    End Property

    ''' <summary>
    ''' Does not recompute EMailResendToAddressToUse; only the EMailResendToAddress setter copies
    ''' into it.
    ''' </summary>
    Public Property UseTagValueForEMailResendToAddress() As Boolean
        Get
            Return m_UseTagValueForEMailResendToAddress
        End Get
        Set(ByVal value As Boolean)
            m_UseTagValueForEMailResendToAddress = value
            PropertyChanged("UseTagValueForEMailResendToAddress")
        End Set
    End Property

    ''' <summary>
    ''' A new tag name alone leaves EMailResendToAddressToUse unchanged.
    ''' </summary>
    Public Property TagForEMailResendToAddress() As String
        Get
            Return m_TagForEMailResendToAddress
        End Get
        Set(ByVal Value As String)
            m_TagForEMailResendToAddress = Value
            PropertyChanged("TagForEMailResendToAddress")
        End Set
    End Property

    ''' <summary>
    ''' The four ResendInclude... flags are stored separately, one for each combination of active
    ''' and acknowledged state.
    ''' </summary>
    Public Property ResendIncludeActiveAlarm() As Boolean
        Get
            Return m_ResendIncludeActiveAlarm
        End Get
        Set(ByVal value As Boolean)
            m_ResendIncludeActiveAlarm = value
            PropertyChanged("ResendIncludeActiveAlarm")
        End Set
    End Property

    Public Property ResendIncludeNotActiveAlarm() As Boolean
        Get
            Return m_ResendIncludeNotActiveAlarm
        End Get
        Set(ByVal value As Boolean)
            m_ResendIncludeNotActiveAlarm = value
            PropertyChanged("ResendIncludeNotActiveAlarm")
        End Set
    End Property

    Public Property ResendIncludeActiveAckedAlarm() As Boolean
        Get
            Return m_ResendIncludeActiveAckedAlarm
        End Get
        Set(ByVal value As Boolean)
            m_ResendIncludeActiveAckedAlarm = value
            PropertyChanged("ResendIncludeActiveAckedAlarm")
        End Set
    End Property

    Public Property ResendIncludeNotActiveAckedAlarm() As Boolean
        Get
            Return m_ResendIncludeNotActiveAckedAlarm
        End Get
        Set(ByVal value As Boolean)
            m_ResendIncludeNotActiveAckedAlarm = value
            PropertyChanged("ResendIncludeNotActiveAckedAlarm")
        End Set
    End Property

    ''' <summary>
    ''' Negative delays are clamped to zero before storing, e.g. -1.5 becomes 0; fractional positive
    ''' values are kept as given.
    ''' </summary>
    Public Property ResendTimeDelay() As Double
        Get
            Return m_ResendTimeDelay
        End Get
        Set(ByVal value As Double)
            If value < 0 Then value = 0
            m_ResendTimeDelay = value
            PropertyChanged("ResendTimeDelay")
        End Set
    End Property

    ''' <summary>
    ''' Stored silently; GetConfigReviewIssues reports it to the validator as "True" or "False".
    ''' </summary>
    Public Property EMailEnableAcknowledge() As Boolean
        Get
            Return m_EMailEnableAcknowledge
        End Get
        Set(ByVal value As Boolean)
            m_EMailEnableAcknowledge = value
        End Set
    End Property

    ''' <summary>
    ''' The incoming mail settings from here down are stored without PropertyChanged calls.
    ''' </summary>
    Public Property EMailIncomingMailServer() As String
        Get
            Return m_EMailIncomingMailServer
        End Get
        Set(ByVal value As String)
            m_EMailIncomingMailServer = value
        End Set
    End Property

    Public Property EMailIncomingPortNumber() As Integer
        Get
            Return m_EMailIncomingPortNumber
        End Get
        Set(ByVal value As Integer)
            m_EMailIncomingPortNumber = value
        End Set
    End Property

    Public Property EMailIncomingUsername() As String
        Get
            Return m_EMailIncomingUsername
        End Get
        Set(ByVal value As String)
            m_EMailIncomingUsername = value
        End Set
    End Property

    ''' <summary>
    ''' Kept in plain form; the review lookup reports it only as "***" or "".
    ''' </summary>
    Public Property EMailIncomingPassword() As String
        Get
            Return m_EMailIncomingPassword
        End Get
        Set(ByVal value As String)
            m_EMailIncomingPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Text a reply is expected to contain, stored as given with no trimming or case change.
    ''' </summary>
    Public Property EMailRequiredResponseToAcknowledge() As String
        Get
            Return m_EMailRequiredResponseToAcknowledge
        End Get
        Set(ByVal value As String)
            m_EMailRequiredResponseToAcknowledge = value
        End Set
    End Property

    Public Property EMailAcknowledgeSecurityUserName() As String
        Get
            Return m_EMailAcknowledgeSecurityUserName
        End Get
        Set(ByVal value As String)
            m_EMailAcknowledgeSecurityUserName = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in plain form and, unlike the other passwords, not among the keys the review lookup
    ''' returns.
    ''' </summary>
    Public Property EMailAcknowledgeSecurityPassword() As String
        Get
            Return m_EMailAcknowledgeSecurityPassword
        End Get
        Set(ByVal value As String)
            m_EMailAcknowledgeSecurityPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Master switch for SMS notification, notified after storing.
    ''' </summary>
    Public Property SMSAlarms() As Boolean
        Get
            Return m_SMSAlarms
        End Get
        Set(ByVal value As Boolean)
            m_SMSAlarms = value
            PropertyChanged("SMSAlarms")
        End Set
    End Property

    ''' <summary>
    ''' Provider choice is stored without notification; the review lookup reports it through
    ''' ToString.
    ''' </summary>
    Public Property SMSProvider() As ClassOASProperties.NotificationProviderTypes
        Get
            Return m_SMSProvider
        End Get
        Set(ByVal value As ClassOASProperties.NotificationProviderTypes)
            m_SMSProvider = value
        End Set
    End Property

    Public Property SMSFromNumber() As String
        Get
            Return m_SMSFromNumber
        End Get
        Set(ByVal value As String)
            m_SMSFromNumber = value
            PropertyChanged("SMSFromNumber")
        End Set
    End Property

    ''' <summary>
    ''' Same rule as EMailToAddress: SMSToNumberToUse takes the new number only when the tag
    ''' override is off or TagForSMSToNumber is empty.
    ''' </summary>
    Public Property SMSToNumber() As String
        Get
            Return m_SMSToNumber
        End Get
        Set(ByVal value As String)
            m_SMSToNumber = value
            If m_UseTagValueForSMSToNumber = False Or m_TagForSMSToNumber = "" Then
                SMSToNumberToUse = m_SMSToNumber
            End If
            PropertyChanged("SMSToNumber")
        End Set
    End Property

    ''' <summary>
    ''' Does not recompute SMSToNumberToUse; set the number after this flag and the tag name for the
    ''' copy rule to apply.
    ''' </summary>
    Public Property UseTagValueForSMSToNumber() As Boolean
        Get
            Return m_UseTagValueForSMSToNumber
        End Get
        Set(ByVal value As Boolean)
            m_UseTagValueForSMSToNumber = value
            PropertyChanged("UseTagValueForSMSToNumber")
        End Set
    End Property

    ''' <summary>
    ''' A new tag name is stored and notified, but SMSToNumberToUse is left as it was.
    ''' </summary>
    Public Property TagForSMSToNumber() As String
        Get
            Return m_TagForSMSToNumber
        End Get
        Set(ByVal value As String)
            m_TagForSMSToNumber = value
            PropertyChanged("TagForSMSToNumber")
        End Set
    End Property

    ''' <summary>
    ''' Stored silently, like the API key below.
    ''' </summary>
    Public Property SMSAccountUsername() As String
        Get
            Return m_SMSAccountUserName
        End Get
        Set(ByVal value As String)
            m_SMSAccountUserName = value
        End Set
    End Property

    ''' <summary>
    ''' Held in plain form; masked only when reported for review.
    ''' </summary>
    Public Property SMSAccountAPIKey() As String
        Get
            Return m_SMSAccountAPIKey
        End Get
        Set(ByVal value As String)
            m_SMSAccountAPIKey = value
        End Set
    End Property
    ''' <summary>
    ''' The webhook settings are stored without PropertyChanged calls.
    ''' </summary>
    Public Property WebhookAlarms() As Boolean
        Get
            Return m_WebhookAlarms
        End Get
        Set(ByVal value As Boolean)
            m_WebhookAlarms = value
        End Set
    End Property
    Public Property WebhookTitle() As String
        Get
            Return m_WebhookTitle
        End Get
        Set(ByVal value As String)
            m_WebhookTitle = value
        End Set
    End Property
    ''' <summary>
    ''' All endpoints are held in this one string; nothing here splits or checks it.
    ''' </summary>
    Public Property WebhookEndpoints() As String
        Get
            Return m_WebhookEndpoints
        End Get
        Set(ByVal value As String)
            m_WebhookEndpoints = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given with no notification; unlike the e-mail setting, there is no time period
    ''' property beside it here.
    ''' </summary>
    Public Property WebhookDisableSendingMultiple() As Boolean
        Get
            Return m_WebhookDisableSendingMultiple
        End Get
        Set(ByVal value As Boolean)
            m_WebhookDisableSendingMultiple = value
        End Set
    End Property
End Class
