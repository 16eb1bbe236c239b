Imports System.Collections.Concurrent
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports AutomatedSolutions.ASCommStd
Imports MTConnect

Partial Public Class ClassAlarmNotification
    Implements ISerializable

#Region "Properties"

    ''' <summary>
    ''' The lock object is ReadOnly so its identity can never change. Every thread that locks it is
    ''' guaranteed to exclude the others while reading or updating the e-mail error counters below.
    ''' </summary>
    Private ReadOnly m_EmailErrorLogLock As New Object
    ''' <summary>
    ''' A count of e-mail errors; it starts at zero for each new notification. Reads and writes
    ''' belong under m_EmailErrorLogLock, because Integer increments are not atomic across threads
    ''' without a lock or Interlocked.
    ''' </summary>
    Private m_EmailErrorsSuppressed As Integer = 0
    ''' <summary>
    ''' Date.MinValue makes the time since the last log as large as a Date allows. A first
    ''' comparison against any interval therefore treats the interval as already elapsed.
    ''' Subtracting from Date.MinValue, rather than from it, can overflow, so arithmetic should run
    ''' from the current time backwards.
    ''' </summary>
    Private m_LastEmailErrorLogTime As Date = Date.MinValue

    ''' <summary>
    ''' The "" default lasts only until the constructor assigns the Name argument. Every instance
    ''' built through New(Name) carries the caller's value.
    ''' </summary>
    Private m_Name As String = ""

    ''' <summary>
    ''' Empty until the constructor body runs, then replaced with a single "localhost" entry. Code
    ''' that reads it from a field initializer sees the empty array, not the local node.
    ''' </summary>
    Private m_NetworkNodes() As String = {}
    '**************************************
    '* PROPERTY: NetworkNodes
    '* USAGE: This read-only property defines an array storing the names of Alarm Server sources
    '* used by the Alarm Notification.
    '* Read Only

    Private m_IncludeActiveAlarm As Boolean = True
    '**************************************
    '* PROPERTY: IncludeActiveAlarm
    '* USAGE: This read-write property defines a Boolean determining whether active alarms with
    '* notification status of active will be considered by the Alarm Notification.
    '* Active by default
    Private m_IncludeNotActiveAlarm As Boolean = False
    '**************************************
    '* PROPERTY: IncludeNotActiveAlarm
    '* USAGE: This read-write property defines a Boolean determining whether inactive alarms with
    '* notification status of active will be considered by the Alarm Notification.
    '* Inactive by default
    Private m_IncludeActiveAckedAlarm As Boolean = False
    '**************************************
    '* PROPERTY: IncludeActiveAckedAlarm
    '* USAGE: This read-write property defines a Boolean determining whether active alarms with
    '* notification status of acknowleged will be considered by the Alarm Notification.
    '* Inactive by default
    Private m_IncludeNotActiveAckedAlarm As Boolean = False
    '**************************************
    '* PROPERTY: IncludeNotActiveAckedAlarm
    '* USAGE: This read-write property defines a Boolean determining whether inactive alarms with
    '* notification status of acknowleged will be considered by the Alarm Notification.
    '* Inactive by default
    Private m_IncludeSystemAlarm As Boolean = True
    '**************************************
    '* PROPERTY: IncludeSystemAlarm
    '* USAGE: This read-write property defines a Boolean determining whether system alarms will 
    '* be considered by the Alarm Notification. Active by default
    Private m_IncludeOPCAlarm As Boolean = False
    '**************************************
    '* PROPERTY: IncludeOPCAlarm
    '* USAGE: This read-write property defines a Boolean determining whether OPC alarms will 
    '* be considered by the Alarm Notification. Inactive by default
    Private m_IncludeTagClientAlarm As Boolean = False
    '**************************************
    '* PROPERTY: IncludeTagClientAlarm
    '* USAGE: This read-write property defines a Boolean determining whether ClassClientTag class variables generated alarms will 
    '* be considered by the Alarm Notification. Inactive by default
    Private m_IncludeHighHighAlarm As Boolean = True
    '**************************************
    '* PROPERTY: IncludeHighHighAlarm
    '* USAGE: This read-write property defines a Boolean determining whether High High Analog Limit
    '* alarms will be considered by the Alarm Notification. Active by default
    Private m_IncludeHighAlarm As Boolean = True
    '**************************************
    '* PROPERTY: IncludeHighAlarm
    '* USAGE: This read-write property defines a Boolean determining whether High Analog Limit 
    '* alarms will be considered by the Alarm Notification. Active by default
    Private m_IncludeLowAlarm As Boolean = True
    '**************************************
    '* PROPERTY: IncludeLowAlarm
    '* USAGE: This read-write property defines a Boolean determining whether Low Analog Limit 
    '* alarms will be considered by the Alarm Notification. Active by default
    Private m_IncludeLowLowAlarm As Boolean = True
    '**************************************
    '* PROPERTY: IncludeLowLowAlarm
    '* USAGE: This read-write property defines a Boolean determining whether Low Low Analog Limit 
    '* alarms will be considered by the Alarm Notification. Active by default
    Private m_IncludeDigitalAlarm As Boolean = True
    '**************************************
    '* PROPERTY: IncludeDigitalAlarm
    '* USAGE: This read-write property defines a Boolean determining whether Digital Limits (ON-OFF)
    '* alarms will be considered by the Alarm Notification. Active by default
    Private m_IncludeROCAlarm As Boolean = True
    '**************************************
    '* PROPERTY: IncludeROCAlarm
    '* USAGE: This read-write property defines a Boolean determining whether Rate Of Change Limit
    '* alarms will be considered by the Alarm Notification. Active by default
    Private m_IncludeTagEvents As Boolean = False
    '**************************************
    '* PROPERTY: IncludeTagEvents
    '* USAGE: This read-write property defines a Boolean determining whether Tag Events (Warnings)
    '* will be considered by the Alarm Notification. Inactive by default
    Private m_IncludeOperatorEvents As Boolean = False
    '**************************************
    '* PROPERTY: IncludeOperatorEvents
    '* USAGE: This read-write property defines a Boolean determining whether Operator Events will 
    '* be considered by the Alarm Notification. Inactive by default
    Private m_MinPriority As Integer = 0
    '**************************************
    '* PROPERTY: MinPriority
    '* USAGE: This read-write property defines the primary criterion for which alarms will have 
    '* notification actions taken on them. Only alarms with a priority equal to or above MinPriority
    '* will have such notification actions taken. Inactive by default.
    '* Set to alarm priority 0 by default means that all alarms will be intercepted
    Private m_MaxPriority As Integer = 1000000
    '**************************************
    '* PROPERTY: MaxPriority
    '* USAGE: This read-write property defines the maximum priority for which alarms will have 
    '* notification actions taken on them. Only alarms with a priority equal to or below MaxPriority
    '* will have such notification actions taken. Same rules as MinPriority apply as well
    Private m_AlarmGroups() As String = {}
    '**************************************
    '* PROPERTY: AlarmGroups
    '* USAGE: This read-write property defines the array of alarm groups. Only an alarm which maps 
    '* onto a given alarm group in this array will have notification actions taken on it. Inactive
    '* by default (empty array)
    Private m_colAlarmGroups As New Dictionary(Of String, Object)
    '*************************************************************************************************
    Private m_NotificationActive As Boolean = True
    '**************************************
    '* PROPERTY: NotificationActive
    '* USAGE: This read-write property defines the main activation switch for this Alarm Notification.
    '* This is read from ClassTag with the same name
    Private m_UseTagValueToActivateNotification As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueToActivateNotification
    '* USAGE: This read write property defines whether the NotificationActive should be read in from
    '* a ClassTag specified in the same Data Source the Alarm Notification exists in. False by default

    '*************************************************************************************************

    Private m_EMailAlarms As Boolean = False
    '**************************************
    '* PROPERTY: EMailAlarms
    '* USAGE: This read-write parameter determines whether this Alarm Notification will or will not
    '* attempt to send out e-mail notification for incoming alarms. Inactive by default.
    Private m_EMailFromAddress As String = ""
    '**************************************
    '* PROPERTY: FromAddress
    '* USAGE: This read-write parameter defines the text in the FROM line of the e-mail 
    '* An empty string by default.
    Private m_EMailToAddress As String = ""
    '**************************************
    '* PROPERTY: ToAddress
    '* USAGE: This read-write parameter defines the text in the TO line of the e-mail. Multiple recipients
    '* must be separated by a semicolon (;)
    '* An empty string by default.
    Private m_UseTagValueForEMailToAddress As Boolean = False
    '**************************************
    '* PROPERTY:UseTagValueForEMailToAddress
    '* USAGE: This read write property defines whether the To Address field of each e-mail should be set
    '* by the value of a user-specified tag rather than a user-specified property. False by default. Needs
    '* a tag specified as the TO E-mail address tag for this property to be functional.
    Private m_EMailCCAddress As String = ""
    '**************************************
    '* PROPERTY: CCAddress
    '* USAGE: This read-write parameter defines the text in the CC line of the e-mail.  Multiple recipients
    '* must be separated by a semicolon (;)
    '* An empty string by default.
    Private m_EMailOutgoingMailServer As String = ""
    '**************************************
    '* PROPERTY: OutgoingMailServer
    '* USAGE: This read-write property defines the outgoing server used when transmitting e-mail. Outgoing 
    '* server must be specified and must reflect the designation of an accessible SMTP server on the network
    '* to operate successfully. Empty string (and therefore inactive) by default.
    Private m_EMailUseCredentials As Boolean = False
    '**************************************
    '* PROPERTY: UseCredentials
    '* USAGE: This read-write property defines whether the sender's username and password will be used to
    '* authenticate to the Mail servers. Using credentials is the default policy of any SMTP server
    Private m_EMailOutgoingPortNumber As Integer = 25
    '**************************************
    '* PROPERTY: OutgoingPortNumber
    '* USAGE: This read-write property defines the outgoing port number used when transmitting e-mail.
    Private m_EMailUsername As String = ""
    '**************************************
    '* PROPERTY: Username
    '* USAGE: This read-write property defines the user name used when logging into the server.
    Private m_EMailPassword As String = ""
    '**************************************
    '* PROPERTY: Password
    '* USAGE: This read-write property defines the password used when logging into the server. Not included 
    '* in the code to keep it from being visible in compiled form.
    Private m_EMailSubject As String = OEMSettings.OEM_Short_Product_Name & " Alarm"
    '**************************************
    '* PROPERTY: Subject
    '* USAGE: This read-write property defines the text entered into the SUBJECT line in the e-mail.
    '* If EMailSubjectFromAlarmMessage is True, it will be used in combination with the EMailSubject 
    '* property to compose the entire subject. Inactive by default
    Private m_EMailSubjectFromAlarmMessage As Boolean = False
    '**************************************
    '* PROPERTY: SubjectFromAlarmMessage
    '* USAGE: This read-write property if set to True will cause the system to respond to the 
    '* EMailSubject property setting by deriving the entire subject from the EMailSubject property setting 
    '* followed by a dash and is followed by the alarm message also separated by a dash.  Thus, you can 
    '* have a generalized specification for the subject line by omitting the variable part of the subject 
    '* as the property setting. When set to False the SutSheet "EMail Subject" Property of "OAS EMail 
    '* Group Control" will be used to specify the entire alarm subject.
    Private m_EMailIncludeAlarmID As Boolean = False
    '**************************************
    '* PROPERTY: IncludeAlarmID
    '* USAGE: This read-write property defines a Boolean determining whether the Alarm ID, which is composed
    '* of the alarm group and the alarm name, is to be included as a separate entry in the body of the e-mail. 
    '* Note that the name normally is equal to the PropertyPath. Inactive by default
    Private m_EMailIncludeAlarmType As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAlarmType
    '* USAGE: This read-write property defines a Boolean determining whether the Alarm Type (High,High-High,Digital,
    '* etc.) is to be included as a separate entry in the body of the e-mail. Active by default
    Private m_EMailIncludeAlarmGroup As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAlarmGroup
    '* USAGE: This read-write property defines a Boolean determining whether the Alarm Group is to be 
    '* included as a separate entry in the body of the e-mail.
    '* Active by default
    Private m_EMailIncludeAlarmPriority As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAlarmPriority
    '* USAGE: This read-write property defines a Boolean determining whether Alarm Priority is to be 
    '* included as a separate entry in the body of the e-mail.
    '* Active by default
    Private m_EMailIncludeAlarmText As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAlarmText
    '* USAGE: This read-write property defines a Boolean determining whether the text message specified 
    '* for the alarm is to be included as a separate entry in the body of the e-mail.
    '* Active by default
    Private m_EMailIncludeAlarmActiveStatus As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAlarmActiveStatus
    '* USAGE: This read-write property defines a Boolean determining whether the Active status of the alarm
    '* is to be included as a separate entry in the body of the e-mail.
    '* Active by default
    Private m_EMailIncludeAlarmAcknowledgedStatus As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAlarmAcknowledgedStatus
    '* USAGE: This read-write property defines a Boolean determining whether the Acknowledged status of the alarm
    '* is to be included as a separate entry in the body of the e-mail.
    '* Active by default
    Private m_EMailIncludeTimeDelay As Boolean = False
    '**************************************
    '* PROPERTY: IncludeTimeDelay
    '* USAGE: This read-write property defines a Boolean determining whether the On Delay of the alarm
    '* is to be included as a separate entry in the body of the e-mail.
    '* Inactive by default    
    Private m_EMailIncludeAlarmValue As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAlarmValue
    '* USAGE: This read-write property defines a Boolean determining whether the Value that triggered the 
    '* alarm is to be included as a separate entry in the body of the e-mail.
    '* Active by default
    Private m_EMailAlarmValueFormat As String = "0.00"
    '**************************************
    '* PROPERTY: AlarmValueFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. 0.0#, N, etc.)
    '* for formatting the alarm value. 0.00 by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_EMailIncludeClearedValue As Boolean = False
    '**************************************
    '* PROPERTY: IncludeClearedValue
    '* USAGE: This read-write property defines a Boolean determining whether the Value of the alarm when
    '* it is cleared (returns to normal) is to be included as a separate entry in the body of the e-mail. 
    '* Inactive by default
    Private m_EMailClearedValueFormat As String = "0.00"
    '**************************************
    '* PROPERTY: ClearedValueFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. 0.0#, N, etc.)
    '* for formatting the cleared value. 0.00 by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_EMailIncludeAlarmTime As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAlarmTime
    '* USAGE: This read-write property defines a Boolean determining whether the Time the Alarm was 
    '* issued is to be included as a separate entry in the body of the e-mail. Active by default
    Private m_EMailIncludeClearedTime As Boolean = False
    '**************************************
    '* PROPERTY: IncludeClearedTime
    '* USAGE: This read-write property defines a Boolean determining whether the Time the Alarm was 
    '* cleared is to be included as a separate entry in the body of the e-mail. Inactive by default
    Private m_EMailIncludeAcknowledgedTime As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAcknowledgedTime
    '* USAGE: This read-write property defines a Boolean determining whether the Time the Alarm was 
    '* acknowledged is to be included as a separate entry in the body of the e-mail. Active by default
    Private m_EMailDateAndTimeFormat As String = "MM-dd-yyyy HH:mm:ss"
    '**************************************
    '* PROPERTY: DateAndTimeFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. "general date", 
    '* "short time", "hh:mm", etc.) for formatting time and date supplied for alarm time, clear time, 
    '* acknowledge time. "MM-dd-yyyy HH:mm:ss" by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_EMailIncludeAlarmLimit As Boolean = True
    '**************************************
    '* PROPERTY: IncludeAlarmLimit
    '* USAGE: This read-write property defines a Boolean determining whether the limit violated by the 
    '* Value that triggered the alarm is to be included as a separate entry in the body of the e-mail.
    '* Active by default
    Private m_EMailAlarmLimitFormat As String = "0.00"
    '**************************************
    '* PROPERTY: AlarmLimitFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. 0.0#, N, etc.)
    '* for formatting the alarm limit. 0.00 by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_EMailIncludeDocument As Boolean = True
    '**************************************
    '* PROPERTY: IncludeDocument
    '* USAGE: This read-write property defines a Boolean determining whether the Documentation defined
    '* for this alarm should be included in the raised alarm. Active by default
    Private m_EMailIncludeComment As Boolean = True
    '**************************************
    '* PROPERTY: IncludeComment
    '* USAGE: This read-write property defines a Boolean determining whether the Comment fields added to 
    '* active alarms through acknowledging alarms should be included in the delayed, cleared and reminder 
    '* alarms. Active by default
    Private m_EMailDisableSendingMultipleEMails As Boolean = False
    '**************************************
    '* PROPERTY: DisableSendingMultipleEMails
    '* USAGE: This read-write property whether the alarm notification should disable sending an
    '* e-mail for an alarm that has already been sent an email for this same Alarm Notification. Inactive by default
    Private m_EMailDisableSendingTimePeriodMinutes As Integer = 10
    '**************************************
    '* PROPERTY: EMailDisableSendingTimePeriodMinutes
    '* USAGE: This read-write property specifies the number of minutes that the Alarm Notification will
    '* wait before sending a second e-mail for a given alarm. Active only when DisableSendingMultipleEMails 
    '* is True. Ten minutes by default.
    Private m_EMailIncludeItemNames As Boolean = True
    '**************************************
    '* PROPERTY: IncludeItemNames
    '* USAGE: This read-write property defines a Boolean determining whether the Name of the item property
    '* (for example: Name) is to be included before the actualy property value is listed in the alarm. 
    '* Active by default
    Private m_EMailDateOffset As Integer = 0
    '**************************************
    '* PROPERTY: DateOffset
    '* USAGE: This read/write property will provide a positive or negative offset during daylight savings
    '* time.  Default = 0 days.
    Private m_EMailSSL As Boolean = False
    '**************************************
    '* PROPERTY: SSL
    '* USAGE: This read-write property defines a Soecure Socket Layer Boolean determining whether the 
    '* connection will be a secure connection via SSL. Inactive by default. Not used when alternate
    '* connection is used.
    Private m_EmailSSL3 As Boolean = False
    '**************************************
    '* PROPERTY: EmailSSL3
    '* USAGE: This read-write boolean property turns SSL on; SSL 3.0 itself is obsolete, so the version is negotiated.
    '* False by default. Not used when alternate connection is used.
    Private m_EmailTLS As Boolean = False
    '**************************************
    '* PROPERTY: EmailTLS
    '* USAGE: This read-write boolean property defines whether TLS will be used when SSL is used. 
    '* False by default. Not used when alternate connection is used.
    Private m_EmailTLS11 As Boolean = False
    '**************************************
    '* PROPERTY: EmailTLS11
    '* USAGE: This read-write boolean property defines whether TLS 1.1 will be used when SSL is used. 
    '* False by default. Not used when alternate connection is used.

    Private m_EmailTLS12 As Boolean = False
    '**************************************
    '* PROPERTY: EmailTLS12
    '* USAGE: This read-write boolean property defines whether TLS 1.2 will be used when SSL is used. 
    '* False by default. Not used when alternate connection is used.
    Private m_AlternateMailConnection As Boolean = False
    '**************************************
    '* PROPERTY: AlternateMailConnection
    '* USAGE: This read-write property defines a Boolean determining whether the individual E-Mail Alarm
    '* Notifications will use a separate SMPT account and not the default account specified in the Local 
    '* Options dialog 
    Private m_EMailResend As Boolean = False
    '**************************************
    '* PROPERTY: Resend
    '* USAGE: This read-write Boolean determines whether resend of alarms is to be activated. Inactive by
    '* default
    Private m_EmailResendContinuously As Boolean = False
    '**************************************
    '* PROPERTY: EmailResendContinuously
    '* USAGE: This read-write Boolean determines whether resend of emails for active alarms
    '* that have already been sent and have not been acknowledged will continuously be resent. Inactive by
    '* default. IsResend must also be True for it to be considered. 
    Private m_EMailResendToAddress As String = ""
    '**************************************
    '* PROPERTY: ResendToAddress
    '* USAGE: This read-write parameter defines the text in the TO line of the resend e-mail. Multiple recipients
    '* must be separated by a semicolon (;)
    '* An empty string by default.
    Private m_UseTagValueForEMailResendToAddress As Boolean = False
    '**************************************
    '* PROPERTY:UseTagValueForEMailResendToAddress
    '* USAGE: This read write property defines whether the Resend To Address field of each e-mail should be set
    '* by the value of a user-specified tag rather than a user-specified property. False by default. Needs
    '* a tag specified as the TO E-mail address tag for this property to be functional.
    Private m_TagForEMailResendToAddress As String = ""
    '**************************************
    '* PROPERTY:TagForEMailResendToAddress
    '* USAGE: This read write property defines the tag to be used to set the TO E-mail address. m_UseTagValueForEMailResendToAddress
    '* must be True. If m_UseTagValueForEMailResendToAddress = True, an m_EMailResendToAddress will be invalid
    Private m_ResendIncludeActiveAlarm As Boolean = True
    '**************************************
    '* PROPERTY: ResendIncludeActiveAlarm
    '* USAGE: This read-write Boolean determines whether active alarms that have already been sent and 
    '* have not been acknowledged will be resent. Active by default. IsResend must also be True for it 
    '* to be considered. 
    Private m_ResendIncludeNotActiveAlarm As Boolean = False
    '**************************************
    '* PROPERTY: ResendIncludeNotActiveAlarm
    '* USAGE: This read-write Boolean determines whether inactive alarms that have already been sent and 
    '* have not been acknowledged will be resent. Inactive by default. IsResend must also be True for it 
    '* to be considered. 
    Private m_ResendIncludeActiveAckedAlarm As Boolean = False
    '**************************************
    '* PROPERTY: ResendIncludeActiveAckedAlarm
    '* USAGE: This read-write Boolean determines whether active acknowledged alarms that have already been sent 
    '* will be resent. Inactive by default. IsResend must also be True for it to be considered. 
    Private m_ResendIncludeNotActiveAckedAlarm As Boolean = False
    '**************************************
    '* PROPERTY: ResendIncludeNotActiveAckedAlarm
    '* USAGE: This read-write Boolean determines whether inactive acknowledged alarms that have already been sent 
    '* will be resent. Inactive by default. IsResend must also be True for it to be considered. 
    Private m_ResendTimeDelay As Double = 5
    '**************************************
    '* PROPERTY: ResendTimeDelay
    '* USAGE: This read-write integer defines in seconds the amount of time for an alarm to remain 
    '* active until it is resent. When this time period elapses and the alarm is still active and has been
    '* acknowledged 5 seconds by default. IsResend must also be True for it to be considered. 
    Private m_EMailEnableAcknowledge As Boolean = False
    '**************************************
    '* PROPERTY: EMailEnableAcknowledge
    '* USAGE: This read-write Boolean determines whether acknowledgement of alarms  is to be enabled through
    '* e-mail. Inactive by default. IsEMailResend must be set to true for this property to be valid
    Private m_EMailIncomingMailServer As String = ""
    '**************************************
    '* PROPERTY: EMailIncomingMailServer
    '* USAGE: This read-write property defines the incoming server used when receiving e-mail. Incoming 
    '* server must be specified and must reflect the designation of an accessible pop3 server on the network
    '* to operate successfully. Empty string (and therefore inactive) by default.
    Private m_EMailIncomingPortNumber As Integer = 110
    '**************************************
    '* PROPERTY: EMailIncomingPortNumber
    '* USAGE: This read-write property defines the incoming port number used when receiving e-mail.
    Private m_EMailIncomingUsername As String = ""
    '**************************************
    '* PROPERTY: EMailIncomingUsername
    '* USAGE: This read-write property defines the user name used when logging into the server.
    Private m_EMailIncomingPassword As String = ""
    '**************************************
    '* PROPERTY: EMaiIncomingPassword
    '* USAGE: This read-write property defines the password used when logging into the server. Not included in
    '* the code to keep it from being visible in compiled form.
    Private m_EMailRequiredResponseToAcknowledge As String = "ACK FROM USER"
    '**************************************
    '* PROPERTY: EMailRequiredResponseToAcknowledge
    '* USAGE: This read/write property defines a string which is required in the subject or the body of 
    '* a returned e-mail in order to trigger an Acknowledge action. 
    Private m_EMailAcknowledgeSecurityUserName As String = ""
    '**************************************
    '* PROPERTY: EmailAcknowledgeSecurityUserName
    '* USAGE: This read/write property defines the UserName of the authorized controller who has the
    '* right to acknowledge alarms. It is not case sensitive. It is pulled from the 
    '* MacroTagParameter "ChangeTagUsername" specified in the "Common Actions" Macro property "Macro"
    Private m_EMailAcknowledgeSecurityPassword As String = ""
    '**************************************
    '* PROPERTY: EmailAcknowledgeSecurityPassword
    '* USAGE: This read/write property defines the password of the authorized controller who has the
    '* right to acknowledge alarms. It is  case sensitive. It is pulled from the 
    '* MacroTagParameter "ChangeTagPassword" specified in the "Common Actions" Macro property "Macro"

    Private m_SMSAlarms As Boolean = False
    '**************************************
    '* PROPERTY: SMSAlarms
    '* USAGE: This read-write parameter determines whether this Alarm Notification will or will not
    '* attempt to send out SMSNotification notification for incoming alarms. Inactive by default.
    Private m_SMSProvider As ClassOASProperties.NotificationProviderTypes = ClassOASProperties.NotificationProviderTypes.Twilio
    '**************************************
    '* PROPERTY: SMSProvider
    '* USAGE: This read-write parameter determines indicates the SMS provider used. Twilio by default
    Private m_SMSFromNumber As String = ""
    '**************************************
    '* PROPERTY: SMSFromNumber
    '* USAGE: This read-write parameter defines the text message to be sent to the recipient. For Twilio
    '* it is the From phone number
    '* An empty string by default.
    Private m_SMSToNumber As String = ""
    '**************************************
    '* PROPERTY: SMSToNumber
    '* USAGE: This read-write parameter defines the text which defines will receive the 
    '* SMS message.  Multiple recipients
    '* must be separated by a semicolon (;)
    '* An empty string by default.
    Private m_UseTagValueForSMSToNumber As Boolean = False
    '**************************************        
    '* PROPERTY: UseTagValueForSMSToNumber
    '* USAGE: This read-write property defines whether the To Number field of each SMS should be set
    '* by the value of a user-specified tag rather than a user-specified property. False by default.
    Private m_SMSAccountUserName As String = ""
    '**************************************
    '* PROPERTY: SMSAccountUserName
    '* USAGE: This read-write property defines the Account users name used when logging into the server. Not included in
    '* the code to keep it from being visible in compiled form.
    Private m_SMSAccountAPIKey As String = ""
    '**************************************
    '* PROPERTY: SMSAccountAPIKey
    '* USAGE: This read-write property defines the Account Api Key used when logging into the SMS messaging service server. Not included in
    '* the code to keep it from being visible in compiled form.
    Private m_SMSAccountSID As String = ""
    '**************************************
    '* PROPERTY: SMSAccountSID
    '* USAGE: This read-write property defines the Twilio account SID used when logging into the SMS messaging service server. Not included in
    '* the code to keep it from being visible in compiled form.
    Private m_SMSAuthenticationToken As String = ""
    '**************************************
    '* PROPERTY: SMSAuthenticationToken
    '* USAGE: This read-write property defines the Authentication Token ued when logging into the Twilio SMS messaging service server. Not included in
    '* the code to keep it from being visible in compiled form.
    Private m_SMSIncludeAlarmID As Boolean = False
    '**************************************
    '* PROPERTY: SMSIncludeAlarmID
    '* USAGE: This read-write property defines a Boolean determining whether the Alarm ID, which is composed
    '* of the alarm group and the alarm name, is to be included as a separate entry in the body of the eSMS message. 
    '* Note that the name normally is equal to the PropertyPath. Inactive by default
    Private m_SMSIncludeAlarmType As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAlarmType
    '* USAGE: This read-write property defines a Boolean determining whether the Alarm Type (High,High-High,Digital,
    '* etc.) is to be included as a separate entry in the body of the SMS message. Active by default
    Private m_SMSIncludeAlarmGroup As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAlarmGroup
    '* USAGE: This read-write property defines a Boolean determining whether the Alarm Group is to be 
    '* included as a separate entry in the body of the SMS message.
    '* Active by default
    Private m_SMSIncludeAlarmPriority As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAlarmPriority
    '* USAGE: This read-write property defines a Boolean determining whether Alarm Priority is to be 
    '* included as a separate entry in the body of the SMS message.
    '* Active by default
    Private m_SMSIncludeAlarmText As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAlarmText
    '* USAGE: This read-write property defines a Boolean determining whether the text message specified 
    '* for the alarm is to be included as a separate entry in the body of the SMS message.
    '* Active by default
    Private m_SMSIncludeAlarmActiveStatus As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAlarmActiveStatus
    '* USAGE: This read-write property defines a Boolean determining whether the Active status of the alarm
    '* is to be included as a separate entry in the body of the SMS message.
    '* Active by default
    Private m_SMSIncludeAlarmAcknowledgedStatus As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAlarmAcknowledgedStatus
    '* USAGE: This read-write property defines a Boolean determining whether the Acknowledged status of the alarm
    '* is to be included as a separate entry in the body of the SMS message.
    '* Active by default
    Private m_SMSIncludeTimeDelay As Boolean = False
    '**************************************
    '* PROPERTY: SMSIncludeTimeDelay
    '* USAGE: This read-write property defines a Boolean determining whether the On Delay of the alarm
    '* is to be included as a separate entry in the body of the SMS message.
    '* Inactive by default    
    Private m_SMSIncludeAlarmValue As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAlarmValue
    '* USAGE: This read-write property defines a Boolean determining whether the Value that triggered the 
    '* alarm is to be included as a separate entry in the body of the SMS message.
    '* Active by default
    Private m_SMSAlarmValueFormat As String = "0.00"
    '**************************************
    '* PROPERTY: SMSAlarmValueFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. 0.0#, N, etc.)
    '* for formatting the alarm value. 0.00 by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_SMSIncludeClearedValue As Boolean = False
    '**************************************
    '* PROPERTY: SMSIncludeClearedValue
    '* USAGE: This read-write property defines a Boolean determining whether the Value of the alarm when
    '* it is cleared (returns to normal) is to be included as a separate entry in the body of the SMS message. 
    '* Inactive by default
    Private m_SMSClearedValueFormat As String = "0.00"
    '**************************************
    '* PROPERTY: SMSClearedValueFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. 0.0#, N, etc.)
    '* for formatting the cleared value. 0.00 by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_SMSIncludeAlarmTime As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAlarmTime
    '* USAGE: This read-write property defines a Boolean determining whether the Time the Alarm was 
    '* issued is to be included as a separate entry in the body of the SMS messge. Active by default
    Private m_SMSIncludeClearedTime As Boolean = False
    '**************************************
    '* PROPERTY: SMSIncludeClearedTime
    '* USAGE: This read-write property defines a Boolean determining whether the Time the Alarm was 
    '* cleared is to be included as a separate entry in the body of the SMS message. Inactive by default
    Private m_SMSIncludeAcknowledgedTime As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAcknowledgedTime
    '* USAGE: This read-write property defines a Boolean determining whether the Time the Alarm was 
    '* acknowledged is to be included as a separate entry in the body of the SMS message. Active by default
    Private m_SMSDateAndTimeFormat As String = "MM-dd-yyyy HH:mm:ss"
    '**************************************
    '* PROPERTY: SMSDateAndTimeFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. "general date", 
    '* "short time", "hh:mm", etc.) for formatting time and date supplied for alarm time, clear time, 
    '* acknowledge time. "MM-dd-yyyy HH:mm:ss" by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_SMSIncludeAlarmLimit As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeAlarmLimit
    '* USAGE: This read-write property defines a Boolean determining whether the limit violated by the 
    '* Value that triggered the alarm is to be included as a separate entry in the body of the SMS 
    '* message.
    '* Active by default
    Private m_SMSAlarmLimitFormat As String = "0.00"
    '**************************************
    '* PROPERTY: SMSAlarmLimitFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. 0.0#, N, etc.)
    '* for formatting the alarm limit. 0.00 by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_SMSIncludeDocument As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeDocument
    '* USAGE: This read-write property defines a Boolean determining whether the Documentation defined
    '* for this alarm should be included in the raised alarm. Active by default
    Private m_SMSIncludeComment As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeComment
    '* USAGE: This read-write property defines a Boolean determining whether the Comment fields added to 
    '* active alarms through acknowledging alarms should be included in the delayed, cleared and reminder 
    '* alarms. Active by default
    Private m_SMSDisableSendingMultipleSMS As Boolean = False
    '**************************************
    '* PROPERTY: SMSDisableSendingMultipleSMS
    '* USAGE: This read-write property whether the alarm notification should disable sending an
    '* SMS for an alarm that has already been sent an SMS for this same Alarm Notification. Inactive by default
    Private m_SMSDisableSendingTimePeriodMinutes As Integer = 10
    '**************************************
    '* PROPERTY: SMSDisableSendingTimePeriodMinutes
    '* USAGE: This read-write property specifies the number of minutes that the Alarm Notification will
    '* wait before sending a second SMS for a given alarm. Active only when DisableSendingMultipleSMS 
    '* is True. Ten minutes by default.
    Private m_SMSIncludeItemNames As Boolean = True
    '**************************************
    '* PROPERTY: SMSIncludeItemNames
    '* USAGE: This read-write property defines a Boolean determining whether the Name of the item property
    '* (for example: Name) is to be included before the actualy property value is listed in the alarm. 
    '* Active by default
    Private m_SMSDateOffset As Integer = 0
    '**************************************
    '* PROPERTY: SMSDateOffset
    '* USAGE: This read/write property will provide a positive or negative offset during daylight savings
    '* time or to take into account different time zones, in an SMS application.  Default = 0 days.
    Private m_SMSResend As Boolean = False
    '**************************************
    '* PROPERTY: SMSResend
    '* USAGE: This read-write Boolean determines whether resend of alarms is to be activated. Inactive by
    '* default
    Private m_SMSResendContinuously As Boolean = False
    '**************************************
    '* PROPERTY: SMSResendContinuously
    '* USAGE: This read-write Boolean determines whether resend of SMSs for active alarms
    '* that have already been sent and have not been acknowledged will continuously be resent. Inactive by
    '* default. SMSResend must also be True for it to be considered. 
    Private m_SMSResendToNumber As String = ""
    '**************************************
    '* PROPERTY: SMSResendToNumber
    '* USAGE: This read-write parameter defines the SMS phone numbers for the Resend SMS. Multiple recipients
    '* must be separated by a semicolon (;)
    '* An empty string by default.
    Private m_UseTagValueForSMSResendToNumber As Boolean = False
    '**************************************
    '* PROPERTY:UseTagValueForSMSResendToNumber
    '* USAGE: This read write property defines whether the resend To Number field of each SMS should be set
    '* by the value of a user-specified tag rather than a user-specified property. False by default. Needs
    '* a tag specified as the To Number tag for this property to be functional.
    Private m_TagForSMSResendToNumber As String = ""
    '**************************************
    '* PROPERTY:TagForSMSResendToNumber
    '* USAGE: This read write property defines the tag to be used to set the To Number when resending. m_UseTagValueForSMSResendToNumber
    '* must be True. If m_UseTagValueForSMSResendToNumber = False, an m_SMSResendToNumber will be invalid
    Private m_SMSResendIncludeActiveAlarm As Boolean = True
    '**************************************
    '* PROPERTY: SMSResendIncludeActiveAlarm
    '* USAGE: This read-write Boolean determines whether active alarms that have already been sent and 
    '* have not been acknowledged will be resent. Active by default. SMSResend must also be True for it 
    '* to be considered. 
    Private m_SMSResendIncludeNotActiveAlarm As Boolean = False
    '**************************************
    '* PROPERTY: SMSResendIncludeNotActiveAlarm
    '* USAGE: This read-write Boolean determines whether inactive alarms that have already been sent and 
    '* have not been acknowledged will be resent. Inactive by default. SMSResend must also be True for it 
    '* to be considered. 
    Private m_SMSResendIncludeActiveAckedAlarm As Boolean = False
    '**************************************
    '* PROPERTY: SMSResendIncludeActiveAckedAlarm
    '* USAGE: This read-write Boolean determines whether active acknowledged alarms that have already been sent 
    '* will be resent. Inactive by default. SMSResend must also be True for it to be considered. 
    Private m_SMSResendIncludeNotActiveAckedAlarm As Boolean = False
    '**************************************
    '* PROPERTY: SMSResendIncludeNotActiveAckedAlarm
    '* USAGE: This read-write Boolean determines whether inactive acknowledged alarms that have already been sent 
    '* will be resent. Inactive by default. SMSResend must also be True for it to be considered. 
    Private m_SMSResendTimeDelay As Double = 5
    '**************************************
    '* PROPERTY: SMSResendTimeDelay
    '* USAGE: This read-write integer defines in seconds the amount of time for an alarm to remain 
    '* active until it is resent. When this time period elapses and the alarm is still active and has been
    '* acknowledged 5 seconds by default. SMSResend must also be True for it to be considered. 

    Private m_VoiceAlarms As Boolean = False
    '**************************************
    '* PROPERTY: VoiceAlarms
    '* USAGE: This read-write parameter determines whether this Alarm Notification will or will not
    '* attempt to send out Voice notification for incoming alarms. Inactive by default.
    Private m_VoiceProvider As ClassOASProperties.NotificationProviderTypes = ClassOASProperties.NotificationProviderTypes.Twilio
    '**************************************
    '* PROPERTY: VoiceProvider
    '* USAGE: This read-write parameter determines indicates the SMS provider used. Twilio by default
    Private m_VoiceFromNumber As String = ""
    '**************************************
    '* PROPERTY: VoiceFromNumber
    '* USAGE: This read-write parameter defines the text message to be sent to the recipient. For Twilio
    '* it is the From phone number
    '* An empty string by default.
    Private m_VoiceToNumber As String = ""
    '**************************************
    '* PROPERTY: VoiceToNumber
    '* USAGE: This read-write parameter defines the text which defines will receive the 
    '* Voice messafe.  Multiple recipients
    '* must be separated by a semicolon (;)
    '* An empty string by default. For Twilio each recipient number must be on its own line and a
    '* voice model number listed after a comma i.e. num10001,num10004
    Private m_UseTagValueForVoiceToNumber As Boolean = False
    '**************************************        
    '* PROPERTY: UseTagValueForVoiceToNumber
    '* USAGE: This read-write property defines whether the To Number field of each Voice call should be set
    '* by the value of a user-specified tag rather than a user-specified property. False by default.
    Private m_VoiceAccountUserName As String = ""
    '**************************************
    '* PROPERTY: VoiceAccountUserName
    '* USAGE: This read-write property defines the Account users name used when logging into the server. Not included in
    '* the code to keep it from being visible in compiled form.
    Private m_VoiceAccountAPIKey As String = ""
    '**************************************
    '* PROPERTY: VoiceAccountAPIKey
    '* USAGE: This read-write property defines the Account Api Key used when logging into the Voice messaging service server. Not included in
    '* the code to keep it from being visible in compiled form.
    Private m_VoiceLanguage As VoiceLanguages = VoiceLanguages.DefaultVoice
    '**************************************
    '* PROPERTY: VoiceLanguage
    '* USAGE: This read-write property defines the language to be used for the Voice announcement. Depends on the
    '* provider's availability at the time. Completely depends on the provider
    Private m_VoiceAccountSID As String = ""
    '**************************************
    '* PROPERTY: VoiceAccountSID
    '* USAGE: This read-write property defines the Twilio account SID used when logging into the Voice server. Not included in
    '* the code to keep it from being visible in compiled form.
    Private m_VoiceAuthenticationToken As String = ""
    '**************************************
    '* PROPERTY: VoiceAuthenticationToken
    '* USAGE: This read-write property defines the Authentication Token ued when logging into the Twilio Voice messaging service server. Not included in
    '* the code to keep it from being visible in compiled form.
    Private m_VoiceIncludeAlarmID As Boolean = False
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmID
    '* USAGE: This read-write property defines a Boolean determining whether the Alarm ID, which is composed
    '* of the alarm group and the alarm name, is to be included as a separate entry in the body of the Voice message. 
    '* Note that the name normally is equal to the PropertyPath. Inactive by default
    Private m_VoiceIncludeAlarmType As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmType
    '* USAGE: This read-write property defines a Boolean determining whether the Alarm Type (High,High-High,Digital,
    '* etc.) is to be included as a separate entry in the body of the Voice message. Active by default
    Private m_VoiceIncludeAlarmGroup As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmGroup
    '* USAGE: This read-write property defines a Boolean determining whether the Alarm Group is to be 
    '* included as a separate entry in the body of the Voice message.
    '* Active by default
    Private m_VoiceIncludeAlarmPriority As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmPriority
    '* USAGE: This read-write property defines a Boolean determining whether Alarm Priority is to be 
    '* included as a separate entry in the body of the Voice message.
    '* Active by default
    Private m_VoiceIncludeAlarmText As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmText
    '* USAGE: This read-write property defines a Boolean determining whether the text message specified 
    '* for the alarm is to be included as a separate entry in the body of the Voice message.
    '* Active by default
    Private m_VoiceIncludeAlarmActiveStatus As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmActiveStatus
    '* USAGE: This read-write property defines a Boolean determining whether the Active status of the alarm
    '* is to be included as a separate entry in the body of the Voice message.
    '* Active by default
    Private m_VoiceIncludeAlarmAcknowledgedStatus As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmAcknowledgedStatus
    '* USAGE: This read-write property defines a Boolean determining whether the Acknowledged status of the alarm
    '* is to be included as a separate entry in the body of the Voice message.
    '* Active by default
    Private m_VoiceIncludeTimeDelay As Boolean = False
    '**************************************
    '* PROPERTY: VoiceIncludeTimeDelay
    '* USAGE: This read-write property defines a Boolean determining whether the On Delay of the alarm
    '* is to be included as a separate entry in the body of the Voice message.
    '* Inactive by default    
    Private m_VoiceIncludeAlarmValue As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmValue
    '* USAGE: This read-write property defines a Boolean determining whether the Value that triggered the 
    '* alarm is to be included as a separate entry in the body of the Voice message.
    '* Active by default
    Private m_VoiceAlarmValueFormat As String = "0.00"
    '**************************************
    '* PROPERTY: VoiceAlarmValueFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. 0.0#, N, etc.)
    '* for formatting the alarm value. 0.00 by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_VoiceIncludeClearedValue As Boolean = False
    '**************************************
    '* PROPERTY: VoiceIncludeClearedValue
    '* USAGE: This read-write property defines a Boolean determining whether the Value of the alarm when
    '* it is cleared (returns to normal) is to be included as a separate entry in the body of the Voice message. 
    '* Inactive by default
    Private m_VoiceClearedValueFormat As String = "0.00"
    '**************************************
    '* PROPERTY: VoiceClearedValueFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. 0.0#, N, etc.)
    '* for formatting the cleared value. 0.00 by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_VoiceIncludeAlarmTime As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmTime
    '* USAGE: This read-write property defines a Boolean determining whether the Time the Alarm was 
    '* issued is to be included as a separate entry in the body of the Voice messge. Active by default
    Private m_VoiceIncludeClearedTime As Boolean = False
    '**************************************
    '* PROPERTY: VoiceIncludeClearedTime
    '* USAGE: This read-write property defines a Boolean determining whether the Time the Alarm was 
    '* cleared is to be included as a separate entry in the body of the Voice message. Inactive by default
    Private m_VoiceIncludeAcknowledgedTime As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAcknowledgedTime
    '* USAGE: This read-write property defines a Boolean determining whether the Time the Alarm was 
    '* acknowledged is to be included as a separate entry in the body of the Voice message. Active by default
    Private m_VoiceDateAndTimeFormat As String = "MM-dd-yyyy HH:mm:ss"
    '**************************************
    '* PROPERTY: VoiceDateAndTimeFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. "general date", 
    '* "short time", "hh:mm", etc.) for formatting time and date supplied for alarm time, clear time, 
    '* acknowledge time. "MM-dd-yyyy HH:mm:ss" by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_VoiceIncludeAlarmLimit As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeAlarmLimit
    '* USAGE: This read-write property defines a Boolean determining whether the limit violated by the 
    '* Value that triggered the alarm is to be included as a separate entry in the body of the Voice 
    '* message.
    '* Active by default
    Private m_VoiceAlarmLimitFormat As String = "0.00"
    '**************************************
    '* PROPERTY: VoiceAlarmLimitFormat
    '* USAGE: This read-write property defines text string defining the format (i.e. 0.0#, N, etc.)
    '* for formatting the alarm limit. 0.00 by default. Note that the string length defines the minimal 
    '* number of characters the value has to occupy, i.e. it is in the "Format Width - Precision" form.
    Private m_VoiceIncludeDocument As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeDocument
    '* USAGE: This read-write property defines a Boolean determining whether the Documentation defined
    '* for this alarm should be included in the raised alarm. Active by default
    Private m_VoiceIncludeComment As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeComment
    '* USAGE: This read-write property defines a Boolean determining whether the Comment fields added to 
    '* active alarms through acknowledging alarms should be included in the delayed, cleared and reminder 
    '* alarms. Active by default
    Private m_VoiceDisableSendingMultipleVoice As Boolean = False
    '**************************************
    '* PROPERTY: VoiceDisableSendingMultipleVoice
    '* USAGE: This read-write property whether the alarm notification should disable sending an
    '* Voice message for an alarm that has already been sent an Voice message for this same Alarm Notification. Inactive by default
    Private m_VoiceDisableSendingTimePeriodMinutes As Integer = 10
    '**************************************
    '* PROPERTY: VoiceDisableSendingTimePeriodMinutes
    '* USAGE: This read-write property specifies the number of minutes that the Alarm Notification will
    '* wait before sending a second Voice message for a given alarm. Active only when DisableSendingMultipleVoice 
    '* is True. Ten minutes by default.
    Private m_VoiceIncludeItemNames As Boolean = True
    '**************************************
    '* PROPERTY: VoiceIncludeItemNames
    '* USAGE: This read-write property defines a Boolean determining whether the Name of the item property
    '* (for example: Name) is to be included before the actualy property value is listed in the alarm. 
    '* Active by default
    Private m_VoiceDateOffset As Integer = 0
    '**************************************
    '* PROPERTY: VoiceDateOffset
    '* USAGE: This read/write property will provide a positive or negative offset during daylight savings
    '* time or to take into account different time zones, in an Voice application.  Default = 0 days.
    Private m_VoiceResend As Boolean = False
    '**************************************
    '* PROPERTY: VoiceResend
    '* USAGE: This read-write Boolean determines whether resend of alarms is to be activated. Inactive by
    '* default
    Private m_VoiceResendContinuously As Boolean = False
    '**************************************
    '* PROPERTY: VoiceResendContinuously
    '* USAGE: This read-write Boolean determines whether resend of Voicess for active alarms
    '* that have already been sent and have not been acknowledged will continuously be resent. Inactive by
    '* default. VoiceResend must also be True for it to be considered. 
    Private m_VoiceResendToNumber As String = ""
    '**************************************
    '* PROPERTY: VoiceResendToNumber
    '* USAGE: This read-write parameter defines the Voice phone numbers for the Resend Voice. Multiple recipients
    '* must be separated by a semicolon (;)
    '* An empty string by default.
    Private m_UseTagValueForVoiceResendToNumber As Boolean = False
    '**************************************
    '* PROPERTY:UseTagValueForVoiceResendToNumber
    '* USAGE: This read write property defines whether the resend To Number field of each Voice should be set
    '* by the value of a user-specified tag rather than a user-specified property. False by default. Needs
    '* a tag specified as the To Number tag for this property to be functional.
    Private m_TagForVoiceResendToNumber As String = ""
    '**************************************
    '* PROPERTY:TagForVoiceResendToNumber
    '* USAGE: This read write property defines the tag to be used to set the To Number when resending. m_UseTagValueForVoiceResendToNumber
    '* must be True. If m_UseTagValueForVoiceResendToNumber = False, an m_VoiceResendToNumber will be invalid
    Private m_VoiceResendIncludeActiveAlarm As Boolean = True
    '**************************************
    '* PROPERTY: VoiceResendIncludeActiveAlarm
    '* USAGE: This read-write Boolean determines whether active alarms that have already been sent and 
    '* have not been acknowledged will be resent. Active by default. VoiceResend must also be True for it 
    '* to be considered. 
    Private m_VoiceResendIncludeNotActiveAlarm As Boolean = False
    '**************************************
    '* PROPERTY: VoiceResendIncludeNotActiveAlarm
    '* USAGE: This read-write Boolean determines whether inactive alarms that have already been sent and 
    '* have not been acknowledged will be resent. Inactive by default. VoiceResend must also be True for it 
    '* to be considered. 
    Private m_VoiceResendIncludeActiveAckedAlarm As Boolean = False
    '**************************************
    '* PROPERTY: VoiceResendIncludeActiveAckedAlarm
    '* USAGE: This read-write Boolean determines whether active acknowledged alarms that have already been sent 
    '* will be resent. Inactive by default. VoiceResend must also be True for it to be considered. 
    Private m_VoiceResendIncludeNotActiveAckedAlarm As Boolean = False
    '**************************************
    '* PROPERTY: VoiceResendIncludeNotActiveAckedAlarm
    '* USAGE: This read-write Boolean determines whether inactive acknowledged alarms that have already been sent 
    '* will be resent. Inactive by default. VoiceResend must also be True for it to be considered. 
    Private m_VoiceResendTimeDelay As Double = 5
    '**************************************
    '* PROPERTY: VoiceResendTimeDelay
    '* USAGE: This read-write integer defines in seconds the amount of time for an alarm to remain 
    '* active until it is resent. When this time period elapses and the alarm is still active and has been
    '* acknowledged 5 seconds by default. VoiceResend must also be True for it to be considered. 

    Private m_WebhookAlarms As Boolean = False
    '**************************************
    '* PROPERTY: WebhookAlarms
    '* USAGE: This read-write parameter determines whether this Alarm Notification will or will not
    '* attempt to send out Webhook notification for incoming alarms. Inactive by default.
    Private m_WebhookTitle As String = ""
    '**************************************
    '* PROPERTY: WebhookTitle
    '* USAGE: This read-write parameter defines ther title (i.e. subject) of the Webhook card which notifies the alarm.
    '* An empty string by default.
    Private m_WebhookEndpoints As String = ""
    '**************************************
    '* PROPERTY: WebhookEndpoints
    '* USAGE: This read-write parameter defines ther Power Automate Webhook endpoints resposible for sending the payload
    '* to Teams, Slack etc.. For MS Teams multiple endpoints can be specified separated by newlines 
    '* The property must end with a newline.
    Private m_WebhookDisableSendingMultiple As Boolean = False
    '**************************************
    '* PROPERTY: WebhookDisableSendingMultiple
    '* USAGE: This read-write property whether the alarm notification should disable sending an
    '* Webhook for an alarm that has already been sent for this same Alarm Notification. Inactive by default
    Private m_WebhookDisableSendingTimePeriodMinutes As Integer = 10
    '**************************************
    '* PROPERTY: WebhookDisableSendingTimePeriodMinutes
    '* USAGE: This read-write property specifies the number of minutes that the Alarm Notification will
    '* wait before sending a second webhook for the same alarm. Active only when DisableSendingMultiple
    '* MultipleEMails 
    '* is True. Ten minutes by default.
    Private m_WebhookResend As Boolean = False
    '**************************************
    '* PROPERTY: WebhookResend
    '* USAGE: This read-write Boolean determines whether resend of alarms is to be activated. Inactive by
    '* default
    Private m_WebhookResendContinuously As Boolean = False
    '**************************************
    '* PROPERTY: WebhookResendContinuously
    '* USAGE: This read-write Boolean determines whether resend of the same alarm that is still active when the
    '* Resend Delay elapses. Inactive by default
    Private m_WebhookResendTimeDelay As Double = 5
    '**************************************
    '* PROPERTY: WebhookResendTimeDelay
    '* USAGE: This read-write integer defines in seconds the amount of time for an alarm to remain 
    '* active until it is resent. When this time period elapses and the alarm is still active and has been
    '* acknowledged 5 seconds by default. WebhookResendDelay
    Private m_WebhookEnableAcknowledge As Boolean = False
    '**************************************
    '* PROPERTY: WebhookEnableAcknowledge
    '* USAGE: This read-write Boolean is used to construct a link, within the webhook payload, that when invoked will acknowledge the alarm
    '* The link when followed will call the OASEngineService function (coded within OAS_RestAPI ASP.Net Core) to acknowledge the alarm after authentication.
    Private m_WebhookAckBaseUrl As String = ""
    '**************************************
    '* PROPERTY: WebhookAckBaseUrl
    '* USAGE: This read-write string is used to construct a link, within the webhook payload, that when invoked will acknowledge the alarm
    '* The link when followed will call the OASEngineService function (coded within OAS_RestAPI ASP.Net Core) to acknowledge the alarm after authentication.
    Private m_UseTagValueForActiveAlarms As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForActiveAlarms
    '* USAGE: This read-write Boolean determines whether the activity of alarms in the active notification state 
    '* will be determined by tag namec given in the Tag Alarm Attribute property. Inactive by default
    Private m_UseTagValueForActiveNotAckedAlarms As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForActiveNotAckedAlarms
    '* USAGE: This read-write Boolean determines whether the activity of alarms in the active notification 
    '* and not received state will be determined by tag namec given in the Tag Alarm Attribute property. 
    '* Inactive by default
    Private m_UseTagValueForActiveAckedAlarms As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForActiveAckedAlarms
    '* USAGE: This read-write Boolean determines whether the activity of alarms in the active notification 
    '* and received state will be determined by tag namec given in the Tag Alarm Attribute property. 
    '* Inactive by default
    Private m_UseTagValueForNotActiveNotAckedAlarms As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForNotActiveNotAckedAlarms
    '* USAGE: This read-write Boolean determines whether the activity of alarms in the NOT active notification 
    '* and NOT RECEIVED state will be determined by tag namec given in the Tag Alarm Attribute property. 
    '* Inactive by default
    Private m_UseTagValueForNotActiveAckedAlarms As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForNotActiveAckedAlarms
    '* USAGE: This read-write Boolean determines whether the activity of alarms in the not active notification 
    '* and received state will be determined by tag namec given in the Tag Alarm Attribute property. 
    '* Inactive by default
    Private m_UseTagValueForActiveAlarmsCount As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForActiveAlarmsCount
    '* USAGE: This read-write Boolean determines whether the number of alarms in the active notification 
    '* state will be tracked by the Tag Alarm Attribute property. Inactive by default
    Private m_UseTagValueForActiveNotAckedAlarmsCount As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForActiveNotAckedAlarmsCount
    '* USAGE: This read-write Boolean determines whether the number of alarms in the active notification 
    '* and not received state will be tracked by the Tag Alarm Attribute property. Inactive by default
    Private m_UseTagValueForActiveAckedAlarmsCount As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForActiveAckedAlarmsCount
    '* USAGE: This read-write Boolean determines whether the number of alarms in the active notification 
    '* and received state will be tracked by the Tag Alarm Attribute property. Inactive by default
    Private m_UseTagValueForNotActiveNotAckedAlarmsCount As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForNotActiveNotAckedAlarmsCount
    '* USAGE: This read-write Boolean determines whether the number of alarms in the NOT active notification 
    '* and NOT received state will be tracked by the Tag Alarm Attribute property. Inactive by default
    Private m_UseTagValueForNotActiveAckedAlarmsCount As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForNotActiveAckedAlarmsCount
    '* USAGE: This read-write Boolean determines whether the number of alarms in the not active notification 
    '* and received state will be tracked by the Tag Alarm Attribute property. Inactive by default

    Private m_UseTagValueForNumberOfActiveAlarmsInPeriod As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForNumberOfActiveAlarmsInPeriod
    '* USAGE: This read-write Boolean determines whether the number of alarms that have been active 
    '* for longer than the TimePeriodForNumberOfActiveAlarms specified time period will be tracked 
    '* by the Tag Alarm Attribute property. Inactive by default
    Private m_TimePeriodForNumberOfActiveAlarms As Double = 24
    '**************************************
    '* PROPERTY:  TimePeriodForNumberOfActiveAlarms
    '* USAGE: This read-write property defines hours.minutes after which alarm is considered to be active
    '* for long enough to be of concern for the purposes of UseTagValueForNumberOfActiveAlarmsInPeriod. One day by default. 
    Private m_StoreNumberOfActiveAlarmsInPeriod As Boolean = False
    '**************************************
    '* PROPERTY: StoreNumberOfActiveAlarmsInPeriod
    '* USAGE: This read-write Boolean determines whether files named with current date in ddmmyy format having
    '* the current number of active alarms is to be stored in a project-specified folder. Inactive by default
    Private m_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod As Boolean = False
    '**************************************
    '* PROPERTY: UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod
    '* USAGE: This read-write Boolean determines whether the number of alarms that have been active for
    '* longer than TimePeriodForNumberOfAlarmsStillActive
    '* Inactive by default
    Private m_TimePeriodForNumberOfAlarmsStillActive As Double = 1
    '**************************************
    '* PROPERTY: TimePeriodForNumberOfAlarmsStillActive
    '* USAGE: This read-write Double defines hours.minutes period after which the number of active alarms
    '* is to be logged if it is higher than the highest value for the period by the number spcified in
    '* TimePeriodForNumberOfAlarmsStillActive. One hour by default.
    Private m_FolderPathForNumberOfActiveAlarmsInPeriod As String = "C:\"
    '**************************************
    '* PROPERTY: FolderPathForNumberOfActiveAlarmsInPeriod
    '* USAGE: This read-write Boolean defines the folder name under C:\ to be used to store the files
    '* named with current date in ddmmyy format having the largest number of active alarms during the day.
    '* Inactive by default Windows "C:\" by default on Windows and "/home/" by default on Linux.
    Private m_HashTableActiveNotAcked As New Dictionary(Of String, Object)
    ''' <summary>
    ''' This and the state tables below are plain Dictionary instances with the default ordinal,
    ''' case-sensitive string comparer. Two alarm IDs that differ only in casing are separate
    ''' entries. Dictionary is not safe for concurrent writers, so access from the timer thread and
    ''' other threads must be serialized by the caller.
    ''' </summary>
    Private m_HashTableActiveAcked As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Alarm IDs held here are keyed by string. Add throws on an ID already present, so inserts
    ''' must check ContainsKey first or assign by indexer.
    ''' </summary>
    Private m_HashTableNotActiveNotAcked As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Same keying rules as the other state tables: ordinal, case-sensitive alarm IDs, with Add
    ''' throwing on duplicates.
    ''' </summary>
    Private m_HashTableNotActiveAcked As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds the alarm IDs from the previous pass, as the block comment below describes. It must be
    ''' replaced or refilled after each comparison, or the next pass compares against stale state.
    ''' </summary>
    Private m_HashTablePrevious As New Dictionary(Of String, Object)
    ''' <summary>
    ''' A second previous-state table kept apart from m_HashTablePrevious. Changing one does not
    ''' change the other, because each field holds its own dictionary instance.
    ''' </summary>
    Private m_HashTablePreviousForCheck As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Per-channel record of alarm IDs already sent by e-mail. Each channel below has its own
    ''' table, so clearing one channel's record leaves the others untouched.
    ''' </summary>
    Private m_HashTableEMailed As New Dictionary(Of String, Object)
    ''' <summary>
    ''' E-mail resend tracking is held apart from the first-send table above. An alarm can be
    ''' present in one and absent from the other.
    ''' </summary>
    Private m_HashTableEmailResend As New Dictionary(Of String, Object)
    ''' <summary>
    ''' SMS first-send tracking; independent of the e-mail tables.
    ''' </summary>
    Private m_HashTableSMSSent As New Dictionary(Of String, Object)
    ''' <summary>
    ''' SMS resend tracking; independent of the SMS first-send table.
    ''' </summary>
    Private m_HashTableSMSResend As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Voice first-send tracking; independent of the e-mail and SMS tables.
    ''' </summary>
    Private m_HashTableVoiceSent As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Voice resend tracking; independent of the voice first-send table.
    ''' </summary>
    Private m_HashTableVoiceResend As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Webhook first-send tracking; independent of the other channels.
    ''' </summary>
    Private m_HashTableWebhookSent As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Webhook resend tracking; independent of the webhook first-send table.
    ''' </summary>
    Private m_HashTableWebhookResend As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Comment storage keyed by alarm ID. E-mail, SMS and voice each keep their own table, so a
    ''' comment stored for one channel is not seen by the other two.
    ''' </summary>
    Private m_HashTableComments As New Dictionary(Of String, Object)
    ''' <summary>
    ''' SMS comment storage, kept apart from the e-mail comment table above.
    ''' </summary>
    Private m_HashTableSMSComments As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Voice comment storage, kept apart from the e-mail and SMS comment tables.
    ''' </summary>
    Private m_HashTableVoiceComments As New Dictionary(Of String, Object)
    '**************************************
    '* DECLARATION: HashTable_A_N_
    '* USAGE: Tables storing incoming alarm IDs. Table 1 stores alarms that are Active and Not 
    '* Acknowledged, Table 2 - Active and Acknowledged, Table 3 - Not Active and Not Acknowledged,
    '* Table 4 - Not Active and Acknowledged, Table5 - previous state table, Table 6 for checking
    '*************************************************************************************************
    Private m_OldestAlarmDateTime As Date = Date.Now
    '**************************************
    '* DECLARATION: m_OldestAlarmDate
    '* USAGE: Stores the time of the oldest alarm for the purpose of sending a cleared e-mail
    '* to indicate the timeframe for alarms cleared.
    '*************************************************************************************************
    Private m_NumberOfAlarmsStillActive As Integer = -1
    '**************************************
    '* DECLARATION: m_NumberOfAlarmsStillActive
    '* USAGE: Stores the number requested
    '*************************************************************************************************
    Private m_NeedsStateWrite As Boolean = True
    '**************************************
    '* DECLARATION: m_NeedsStateWrite
    '* USAGE: Stores the change
    '*************************************************************************************************
    Private m_NeedsPreviousCountWrite As Boolean = True
    '**************************************
    '* DECLARATION: m_NeedsPreviousCountWrite
    '* USAGE: Stores the change
    '*************************************************************************************************
    Private m_NeedsStillActiveCountWrite As Boolean = True
    '**************************************
    '* DECLARATION: m_NeedsStillActiveCountWrite
    '* USAGE: Stores the change
    '*************************************************************************************************
    Private m_LastMatchingIndex As Integer = -1
    '**************************************
    '* DECLARATION: m_LastMatchingIndex
    '* USAGE: Stores the last matching log file index 
    '*************************************************************************************************
    Private m_NeedsRefreshAllLogData As Boolean = False
    '**************************************
    '* DECLARATION: m_NeedsRefreshAllLogData
    '* USAGE: Stores the request and is set True by Run Console command 
    '*************************************************************************************************
    Private m_OPCSystemsRuntimeActive As Boolean = False
    '**************************************
    '* DECLARATION: m_OPCSystemsRuntimeActive
    '* USAGE: Stores the request and is set True by Run Console command 
    '*************************************************************************************************
    Private m_LastWatchDogDateTime As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' Starts False for every new instance, so the first pass after construction never sees a prior
    ''' True state.
    ''' </summary>
    Private m_PrevNotLicensedAlarm As Boolean = False
    ''' <summary>
    ''' All four last-sent times are fixed to UTC at construction, whatever TimeStampIsUTC says. Any
    ''' elapsed-time check against them must use DateTime.UtcNow and not the local or configured
    ''' clock. Because they start at creation time, a check measured from them counts from when this
    ''' notification was built, not from a real earlier send.
    ''' </summary>
    Private m_LastEmailedTime As Date = Date.UtcNow
    ''' <summary>
    ''' The SMS last-sent time follows the same UTC rule as the e-mail one, and its clock starts at
    ''' construction.
    ''' </summary>
    Private m_LastSMSTime As Date = Date.UtcNow
    ''' <summary>
    ''' The voice last-sent time follows the same UTC rule as the e-mail one, and its clock starts
    ''' at construction.
    ''' </summary>
    Private m_LastVoiceTime As Date = Date.UtcNow
    ''' <summary>
    ''' The webhook last-sent time follows the same UTC rule as the e-mail one, and its clock starts
    ''' at construction.
    ''' </summary>
    Private m_LastWebhookTime As Date = Date.UtcNow
    '**************************************
    '* DECLARATION: LastEmailedTime
    '* USAGE: This variable stores the last time an e-mail was issued by this alarm notification.
    '*************************************************************************************************
    Private m_PreviousAlarmIDsSentForAck As New Dictionary(Of String, Object)
    '**************************************
    '* DECLARATION: m_PreviousAlarmIDsSentForAck
    '* USAGE: This dictionary stores the alarm AlarmIDs for comparison for an acknowledge purposes.
    '*************************************************************************************************

    Dim m_NetworkNodesAsRemoteSCADAHost As New Dictionary(Of String, Object)
    '**************************************
    '* DECLARATION: m_NetworkNodesAsRemoteSCADAHost
    '* USAGE: Stores the network Nodes wit key consisting of LocalPath.ClassNodejectName
    '*************************************************************************************************
    Dim m_AlarmIDPreviouslyAdded As New Dictionary(Of String, Object)
    '**************************************
    '* DECLARATION: m_AlarmIDPreviouslyAdded
    '* USAGE: Stores the network Nodes as remote SCADA hosts with key composed as LocalPath.ClassNodeObjectName
    '************************************************************************************************* 
    Friend NeedsAllAlarms As Boolean = False
    ''' <summary>
    ''' Friend, so code elsewhere in the assembly can set it. It starts False, and nothing in this
    ''' file sets it.
    ''' </summary>
    Friend NeedsCheckOnNewNetworkNodes As Boolean = False

    ''' <summary>
    ''' Both the due time and the period are Timeout.Infinite, so the timer is created idle and
    ''' CheckForIncomingAck never runs until something calls Change on it. A System.Threading.Timer
    ''' runs its callback on a thread-pool thread. When the callback outlasts the period, calls can
    ''' overlap, so state touched by CheckForIncomingAck must tolerate concurrent entry.
    ''' </summary>
    Dim CheckForIncomingAckTimer As System.Threading.Timer = New Threading.Timer(New TimerCallback(AddressOf CheckForIncomingAck), Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    '**************************************
    '* DECLARATION:  CheckForIncomingAckTimer
    '* USAGE: This variable times out every 15 seconds to check for new acknowlege e-mails received
    '*
    '*************************************************************************************************

    Private m_OPCSystemsClassAlarmNotification_TagForA_Added As Boolean = False
    ''' <summary>
    ''' Each of these flags starts False, per instance, and is independent of the others. Setting
    ''' one never affects another.
    ''' </summary>
    Private m_OPCSystemsClassAlarmNotification_TagForE_Added As Boolean = False
    ''' <summary>
    ''' Starts False, like the other tag flags.
    ''' </summary>
    Private m_OPCSystemsClassAlarmNotification_TagForR_Added As Boolean = False
    ''' <summary>
    ''' Starts False, like the other tag flags.
    ''' </summary>
    Private m_OPCSystemsClassAlarmNotification_TagForS_Added As Boolean = False
    ''' <summary>
    ''' Starts False, like the other tag flags.
    ''' </summary>
    Private m_OPCSystemsClassAlarmNotification_TagSMSR_Added As Boolean = False
    ''' <summary>
    ''' Starts False, like the other tag flags.
    ''' </summary>
    Private m_OPCSystemsClassAlarmNotification_TagForV_Added As Boolean = False
    ''' <summary>
    ''' Starts False, like the other tag flags.
    ''' </summary>
    Private m_OPCSystemsClassAlarmNotification_TagVoiR_Added As Boolean = False

#End Region


#Region "Constructors"
    '**************************************
    '* FUNCTION: ClassAlarmNotification
    '* USAGE: This constructor receives a string containing the name of the Alarm Notification.
    Public Sub New(Name As String)
        ' The name is stored exactly as passed, with no trimming or validation. Passing Nothing
        ' leaves m_Name as Nothing, replacing the "" default.
        m_Name = Name
        '...............................................................................................................
        '>>>>List of localhost node within this<<<<<
        ReDim m_NetworkNodes(0)
        ' ReDim without Preserve replaces the empty default array with a one-element array.
        ' "localhost" is then its only entry, so a new notification always starts with the local
        ' node as its single source.
        m_NetworkNodes(0) = "localhost"
        'Set the configuration here because the property may not be the one set in the sheet to guarantee that the default for the new generation of the product is used
        '>>>>>Set the default folder<<<<<<

        '.......................................................................................
        '............. Set the folder path for logging the number of incoming alarms
        If OASSystem.LinuxOS Then
            ' Only the untouched default is swapped. On Linux "C:\" becomes "/home/", and any
            ' other folder already assigned is left as it is. When neither LinuxOS nor WinOS is
            ' set, the Windows default "C:\" stays in place.
            If m_FolderPathForNumberOfActiveAlarmsInPeriod = "C:\" Then m_FolderPathForNumberOfActiveAlarmsInPeriod = "/home/"
        ElseIf OASSystem.WinOS Then
            ' The reverse swap turns "/home/" back into "C:\" on Windows and likewise leaves any
            ' custom folder unchanged. Field initializers run before this body, so at this point
            ' the field holds the "C:\" default.
            If m_FolderPathForNumberOfActiveAlarmsInPeriod = "/home/" Then m_FolderPathForNumberOfActiveAlarmsInPeriod = "C:\"
        End If

        ' The dictionary instance itself is the lock object. Every other reader or writer of
        ' m_NetworkNodesAsRemoteSCADAHost must lock this same instance, and assigning a new
        ' dictionary to the field would silently split the lock.
        SyncLock m_NetworkNodesAsRemoteSCADAHost
            ' The map is rebuilt from scratch from m_NetworkNodes. It therefore always mirrors the
            ' current node list, with no leftovers from an earlier list.
            m_NetworkNodesAsRemoteSCADAHost.Clear()
            ' An empty m_NetworkNodes leaves the map empty. A Nothing entry in the array would
            ' throw at StartsWith, so every element must be a non-null string.
            For Each item In m_NetworkNodes
                ' ScadaHostName is assigned on every path that reaches the Add below. Skipped
                ' entries leave through Continue For before it is read.
                Dim ScadaHostName As String
                ' The node name starts empty, so the key is well formed even when the node part is
                ' never set.
                Dim ClassNodetName As String = ""
                ' The match is an ordinal, case-sensitive prefix test on the full string. An entry
                ' spelled with different casing falls through to the Else branch and is used whole
                ' as a host name.
                If item.StartsWith("RemoteSCADAHosting.") Then
                    ' Removing the prefix length, rather than calling Replace, strips only the
                    ' leading occurrence. A host or node name that repeats the prefix text further
                    ' on stays intact.
                    Dim remainder = item.Remove(0, "RemoteSCADAHosting.".Length)
                    ' The marker is searched for in the remainder after the prefix, so a host name
                    ' that itself contains ".RemoteSCADAHost." is split at its first occurrence.
                    Dim index As Integer = remainder.IndexOf(".RemoteSCADAHost.")
                    ' IndexOf returns -1 when the marker is absent and 0 when the host part is
                    ' empty. Both cases skip the entry, so no key is ever built with an empty host
                    ' name from a prefixed entry.
                    If index < 1 Then Continue For
                    ' Everything before the marker becomes the host name. For the entry
                    ' "RemoteSCADAHosting.Plant1.RemoteSCADAHost.NodeA", the remainder is
                    ' "Plant1.RemoteSCADAHost.NodeA" and index is 6, so ScadaHostName is "Plant1".
                    ScadaHostName = remainder.Remove(index)
                    ' Everything after the marker becomes the node name. In the same example,
                    ' skipping 6 + 17 characters leaves "NodeA". A marker at the very end leaves
                    ' an empty node name, and the entry is still added.
                    ClassNodetName = remainder.Remove(0, index + ".RemoteSCADAHost.".Length)
                Else
                    ' Entries without the prefix, such as "localhost", map to the key
                    ' "localhost.RemoteSCADAHost." with an empty node part. Both branches
                    ' therefore produce keys of the same Host.RemoteSCADAHost.Node shape.
                    ScadaHostName = item
                    ClassNodetName = ""
                End If
                ' Dictionary.Add throws on a duplicate key, so the ContainsKey test is what lets
                ' two node entries that reduce to the same key coexist. The first entry wins and
                ' later duplicates are dropped silently. The stored value is the original,
                ' unparsed node string, not the key.
                If Not m_NetworkNodesAsRemoteSCADAHost.ContainsKey(ScadaHostName & ".RemoteSCADAHost." & ClassNodetName) Then m_NetworkNodesAsRemoteSCADAHost.Add(ScadaHostName & ".RemoteSCADAHost." & ClassNodetName, item)
            Next
        End SyncLock

        ' The starting time for the oldest alarm follows ModuleCommon.TimeStampIsUTC. The field
        ' initializer's Date.Now is overwritten here with UTC when that flag is set, so this value
        ' is compared on the same clock the setting selects.
        If ModuleCommon.TimeStampIsUTC Then
            ' DateTime.UtcNow carries Kind Utc. Comparing it with a local-time value gives no
            ' automatic conversion, so arithmetic against it must use UTC times too.
            m_OldestAlarmDateTime = DateTime.UtcNow
        Else
            ' DateTime.Now carries Kind Local. It moves with daylight-saving changes on the host,
            ' so intervals measured from it can jump by the offset change.
            m_OldestAlarmDateTime = DateTime.Now
        End If

    End Sub
#End Region


End Class
