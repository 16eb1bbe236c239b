' Holds one alarm notification's settings as flat public fields that Json.NET reads from and
' writes to the JSON keys named in each JsonProperty attribute. The fields cover general alarm
' filters, then email, SMS, voice and webhook delivery, then tag outputs. Each attribute marks its
' member as not required and tells Json.NET to skip nulls, so a partial JSON object loads without
' error and any key it leaves out stays Nothing. Apart from Name and the two string arrays, the
' fields have no As clause and are typed Object, so each keeps whatever CLR value Json.NET
' produced for its token. GetNamesAndValues then walks the fields in a fixed order of its own and
' returns the non-Nothing ones as two parallel arrays keyed by VB field name rather than JSON key.
Imports Newtonsoft.Json

Namespace CalraRen.Messages

    Public Class AlarmNotification
        ''' <summary>
        ''' Name is declared As String, while the scalar fields below are untyped and so keep the
        ''' type of their JSON token. Its key is the lowercase "name", unlike the capitalized
        ''' underscore keys elsewhere. Json.NET falls back to a case-insensitive match when reading,
        ''' so either casing loads, but it writes exactly "name".
        ''' </summary>
        <JsonProperty(PropertyName:="name", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public Name As String

        ''' <summary>
        ''' A member with no As clause is typed Object, which compiles only with Option Strict Off.
        ''' A JSON true arrives as a boxed Boolean and a JSON 1 as a boxed Long, and nothing in this
        ''' class makes the two agree. A boxed False is not Nothing, so an explicit false shows up
        ''' in GetNamesAndValues, while an absent key does not.
        ''' </summary>
        <JsonProperty(PropertyName:="Notification_Active", Required:=Required.Default,
          NullValueHandling:=NullValueHandling.Ignore)>
        Public NotificationActive

        ''' <summary>
        ''' This flag and the tag name below are stored as an independent pair. No code here
        ''' requires the tag to be present when the flag is on, and GetNamesAndValues checks each
        ''' one separately.
        ''' </summary>
        <JsonProperty(PropertyName:="Use_Tag_Value_To_Activate_Notification", Required:=Required.Default,
          NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueToActivateNotification

        ''' <summary>
        ''' With NullValueHandling.Ignore, an explicit JSON null under this key is skipped on read
        ''' instead of being assigned. The field keeps its prior value, which is Nothing for a
        ''' freshly created instance.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Activate_Notification", Required:=Required.Default,
          NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForActivateNotification

        ''' <summary>
        ''' This is the first of four state filters: active, not active, active acked and not active
        ''' acked. They are separate Object fields, so any combination can be stored, including all
        ''' four false, and nothing here rejects it.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Active_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeActiveAlarm
        ''' <summary>
        ''' Leaving this key out keeps the field Nothing, which GetNamesAndValues handles
        ''' differently from an explicit false. An absent value is omitted from the output, while a
        ''' false value is listed.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Not_Active_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeNotActiveAlarm
        ''' <summary>
        ''' The JSON key and the field name differ only by underscores. The names array therefore
        ''' shows IncludeActiveAckedAlarm, while the JSON carries Include_Active_Acked_Alarm.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Active_Acked_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeActiveAckedAlarm
        ''' <summary>
        ''' This is the last of the four state filters. GetNamesAndValues emits these four
        ''' consecutively in declaration order, so whichever of them are set stay adjacent in its
        ''' output.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Not_Active_Acked_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeNotActiveAckedAlarm

        ''' <summary>
        ''' Source filters for system, OPC and tag-client alarms follow, each with its own flag
        ''' rather than one combined value. A JSON document can set any subset of them, and the rest
        ''' remain Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_System_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeSystemAlarm
        ''' <summary>
        ''' The upper-case OPC appears in both the JSON key and the field name, so the names array
        ''' reports IncludeOPCAlarm exactly as declared.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_OPC_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeOPCAlarm
        ''' <summary>
        ''' When this field is Nothing, NullValueHandling.Ignore makes serialization omit the key
        ''' entirely instead of writing a JSON null.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Tag_Client_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeTagClientAlarm


        ''' <summary>
        ''' Alarm-type filters begin here, one Object flag per type: high high, high, low, low low,
        ''' digital and ROC. Each is checked on its own when names and values are collected.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_High_High_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeHighHighAlarm
        ''' <summary>
        ''' Like its neighbours, this flag can hold any JSON scalar. A JSON string "true" stays a
        ''' String here and does not become a Boolean.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_High_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeHighAlarm
        ''' <summary>
        ''' This is a separate field from IncludeLowLowAlarm, so the two low-limit filters can be
        ''' set independently.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Low_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeLowAlarm
        ''' <summary>
        ''' GetNamesAndValues lists the type filters in the order they are declared, from high high
        ''' down to ROC.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Low_Low_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeLowLowAlarm
        ''' <summary>
        ''' This field is also untyped, so a JSON 0 arrives as a boxed Long zero. That value is not
        ''' Nothing, so it is reported.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Digital_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeDigitalAlarm
        ''' <summary>
        ''' This is the last type filter. In GetNamesAndValues it is followed directly by the event
        ''' flags.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_ROC_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeROCAlarm

        ''' <summary>
        ''' The event flags are kept apart from the alarm-type flags. In GetNamesAndValues they come
        ''' right after IncludeROCAlarm and before the priority bounds.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Tag_Events", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeTagEvents
        ''' <summary>
        ''' The operator-event flag has no dependency on IncludeTagEvents, so either one can be
        ''' present without the other.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_Operator_Events", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public IncludeOperatorEvents

        ''' <summary>
        ''' MinPriority is the lower bound paired with MaxPriority, and both are Object. A JSON 5
        ''' arrives as a boxed Long and 5.0 as a boxed Double. This class never compares the two
        ''' bounds.
        ''' </summary>
        <JsonProperty(PropertyName:="Min_Priority", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public MinPriority
        ''' <summary>
        ''' Nothing here checks that MaxPriority is at least MinPriority or that either bound lies
        ''' in any range. That validation has to happen where the values are used.
        ''' </summary>
        <JsonProperty(PropertyName:="Max_Priority", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public MaxPriority

        ''' <summary>
        ''' Because the type is String(), Json.NET builds a string array from a JSON array. An empty
        ''' JSON array gives a zero-length array, which is not Nothing and so is still listed. A
        ''' missing key or a JSON null leaves the field Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Alarm_Groups", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public AlarmGroups As String()

        ''' <summary>
        ''' The array handling is the same as for AlarmGroups. GetNamesAndValues puts this array
        ''' object itself into its values list, so changing an element through that output changes
        ''' this field.
        ''' </summary>
        <JsonProperty(PropertyName:="Network_Nodes", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public NetworkNodes As String()

        'Email
        <JsonProperty(PropertyName:="EMail_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailAlarms

        ''' <summary>
        ''' The email settings open with EMailAlarms just above, which acts as the channel switch.
        ''' The sender, recipient and server fields that follow are stored whether or not that
        ''' switch is on, because nothing here ties them together.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_From_Address", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailFromAddress
        ''' <summary>
        ''' This is the fixed recipient. It sits beside UseTagValueForEMailToAddress and
        ''' TagForEMailToAddress, which let a tag supply the recipient instead. All three are kept,
        ''' and the choice among them is made wherever the settings are used.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_To_Address", Required:=Required.Default,
          NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailToAddress
        ''' <summary>
        ''' This selector is stored as Object, so its type depends on the JSON token. A boolean
        ''' yields a Boolean, while a quoted value stays a String.
        ''' </summary>
        <JsonProperty(PropertyName:="Use_Tag_Value_For_EMail_To_Address", Required:=Required.Default,
          NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForEMailToAddress
        ''' <summary>
        ''' This holds only the name of the tag read when the selector above is on. Storing it here
        ''' does not check that such a tag exists.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_EMail_To_Address", Required:=Required.Default,
          NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForEMailToAddress

        ''' <summary>
        ''' The resend group starts here. EMailResend turns it on, and EMailResendContinuously, the
        ''' resend recipient trio, four state filters and ResendTimeDelay configure it.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Resend", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailResend
        ''' <summary>
        ''' The continuous-resend flag is separate from EMailResend, so it can be present even when
        ''' resending itself is off or absent.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Resend_Continuously", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailResendContinuously
        ''' <summary>
        ''' The resend recipient can differ from EMailToAddress and has its own tag-driven
        ''' alternative in the next two fields.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Resend_To_Address", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailResendToAddress
        ''' <summary>
        ''' This flag chooses the tag-supplied resend address, mirroring
        ''' UseTagValueForEMailToAddress.
        ''' </summary>
        <JsonProperty(PropertyName:="Use_Tag_Value_For_EMail_Resend_To_Address", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForEMailResendToAddress
        ''' <summary>
        ''' This is the tag name for the resend recipient. Like the other tag names, it is stored as
        ''' given and not resolved here.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_EMail_Resend_To_Address", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForEMailResendToAddress
        ''' <summary>
        ''' These four resend filters have no EMail prefix in either the field name or the JSON key
        ''' (Resend_Include_Active_Alarm). Their SMS and voice counterparts are prefixed, so the
        ''' keys of the three channels never collide.
        ''' </summary>
        <JsonProperty(PropertyName:="Resend_Include_Active_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public ResendIncludeActiveAlarm
        ''' <summary>
        ''' These filters mirror IncludeActiveAlarm through IncludeNotActiveAckedAlarm but are
        ''' separate values. Resends can therefore cover a different set of states than the first
        ''' notification.
        ''' </summary>
        <JsonProperty(PropertyName:="Resend_Include_Not_Active_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public ResendIncludeNotActiveAlarm
        ''' <summary>
        ''' This is the active-and-acknowledged resend filter. It is reported under its own name
        ''' when set.
        ''' </summary>
        <JsonProperty(PropertyName:="Resend_Include_Active_Acked_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public ResendIncludeActiveAckedAlarm
        ''' <summary>
        ''' This is the last resend state filter. GetNamesAndValues emits it just before
        ''' ResendTimeDelay.
        ''' </summary>
        <JsonProperty(PropertyName:="Resend_Include_Not_Active_Acked_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public ResendIncludeNotActiveAckedAlarm
        ''' <summary>
        ''' The delay is stored as whatever numeric or text token the JSON holds, and this class
        ''' fixes no unit. A JSON 0 is kept as a boxed zero and listed, because only Nothing is
        ''' skipped.
        ''' </summary>
        <JsonProperty(PropertyName:="Resend_Time_Delay", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public ResendTimeDelay
        ''' <summary>
        ''' The CC address is optional and independent of the main and resend recipients.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_CC_Address", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailCCAddress
        ''' <summary>
        ''' The outgoing server settings run from here through EmailTLS12: server, credentials
        ''' switch, username, password, port, AlternateMailConnection and the protocol flags.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Outgoing_Mail_Server", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailOutgoingMailServer
        ''' <summary>
        ''' The username and password below are stored and reported whatever this flag holds.
        ''' Whether they are applied depends on the code that reads this object.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Use_Credentials", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailUseCredentials
        ''' <summary>
        ''' The username is held as received. It appears in GetNamesAndValues whenever it is not
        ''' Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Username", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailUsername
        ''' <summary>
        ''' The password is held as plain text in an Object field. GetNamesAndValues returns it in
        ''' the values array under the name EMailPassword, and serialization writes it under
        ''' EMail_Password whenever it is not Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Password", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailPassword
        ''' <summary>
        ''' The port arrives as a boxed Long for a JSON integer, such as 587, or as a String for a
        ''' quoted value. No range check is applied here.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Outgoing_Port_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailOutgoingPortNumber
        ''' <summary>
        ''' Unlike its neighbours, this key has no EMail prefix in either the JSON key or the field
        ''' name.
        ''' </summary>
        <JsonProperty(PropertyName:="Alternate_Mail_Connection", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public AlternateMailConnection
        ''' <summary>
        ''' EMailSSL, EmailSSL3, EmailTLS, EmailTLS11 and EmailTLS12 are independent values, so more
        ''' than one can be set at once. This class does not choose between them.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_SSL", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailSSL
        ''' <summary>
        ''' The field is spelled Email while the JSON key is EMail_SSL3. GetNamesAndValues reports
        ''' the field spelling EmailSSL3, so callers that match on names must use that casing.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_SSL3", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EmailSSL3
        ''' <summary>
        ''' This field also uses the Email spelling, while its JSON key uses EMail.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_TLS", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EmailTLS
        ''' <summary>
        ''' The names array uses the field spelling here as well: EmailTLS11, not the JSON key
        ''' EMail_TLS11.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_TLS11", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EmailTLS11
        ''' <summary>
        ''' This is the last protocol flag. In GetNamesAndValues it is followed by the subject
        ''' settings.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_TLS12", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EmailTLS12
        ''' <summary>
        ''' The JSON key is Email_Subject with a lowercase "mail", unlike the EMail_ keys around it.
        ''' Json.NET's case-insensitive fallback reads either casing, but serialization writes
        ''' exactly Email_Subject.
        ''' </summary>
        <JsonProperty(PropertyName:="Email_Subject", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EmailSubject
        ''' <summary>
        ''' This flag is separate from EmailSubject, so a fixed subject and this switch can both be
        ''' present. Which one wins is left to the consumer.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Subject_From_Alarm_Message", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailSubjectFromAlarmMessage
        ''' <summary>
        ''' In the email block this flag follows the subject settings. In the SMS and voice blocks
        ''' the matching flag sits near the end, so its position in the output differs between
        ''' channels.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Item_Names", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeItemNames


        ''' <summary>
        ''' The content flags from here through EMailIncludeAcknowledgedTime each control one part
        ''' of the message. The value, cleared-value and limit flags each have a paired Format field
        ''' that holds format text.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_ID", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmID
        ''' <summary>
        ''' The include flags can hold any JSON scalar. A boxed False is still reported, which lets
        ''' a consumer tell "explicitly off" apart from "not configured".
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_Type", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmType
        ''' <summary>
        ''' This group flag is unrelated to the AlarmGroups filter array. It only records whether
        ''' the group appears in the message.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_Group", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmGroup
        ''' <summary>
        ''' The priority-in-message flag is independent of MinPriority and MaxPriority, which filter
        ''' alarms.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_Priority", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmPriority
        ''' <summary>
        ''' This flag is stored as received. No default is applied when the key is missing.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_Text", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmText
        ''' <summary>
        ''' The active-status and acknowledged-status flags are separate, so either can appear
        ''' without the other.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_Active_Status", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmActiveStatus
        ''' <summary>
        ''' This is the acknowledged-status counterpart of the previous flag, with the same null and
        ''' false handling.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_Acknowledged_Status", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmAcknowledgedStatus
        ''' <summary>
        ''' This flag controls whether a time delay appears in the message. It does not change
        ''' ResendTimeDelay.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Time_Delay", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeTimeDelay
        ''' <summary>
        ''' This is the include flag for the alarm value. Its format text is held in the next field.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_Value", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmValue
        ''' <summary>
        ''' The format is held exactly as given and is not parsed or checked in this class. It is
        ''' listed even when the matching include flag is false or absent.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Alarm_Value_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailAlarmValueFormat
        ''' <summary>
        ''' The cleared value has its own include flag and format, separate from the alarm value.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Cleared_Value", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeClearedValue
        ''' <summary>
        ''' The format is held as received, with the same handling as EMailAlarmValueFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Cleared_Value_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailClearedValueFormat
        ''' <summary>
        ''' The limit flag and its format follow the same pairing pattern as the value fields.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_Limit", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmLimit
        ''' <summary>
        ''' The limit format is stored independently of its include flag.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Alarm_Limit_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailAlarmLimitFormat
        ''' <summary>
        ''' The document flag and the comment flag below are separate values with no ordering
        ''' between them.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Document", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeDocument
        ''' <summary>
        ''' This is the comment flag. It is the last of the message content flags before the time
        ''' fields.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Comment", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeComment

        ''' <summary>
        ''' The alarm, cleared and acknowledged times each have their own flag. All three share the
        ''' one format in EMailDateAndTimeFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Alarm_Time", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAlarmTime
        ''' <summary>
        ''' The cleared-time flag is stored independently of EMailIncludeClearedValue.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Cleared_Time", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeClearedTime
        ''' <summary>
        ''' This is the acknowledged-time flag, with the same null and false handling as the other
        ''' flags.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Include_Acknowledged_Time", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncludeAcknowledgedTime
        ''' <summary>
        ''' This single date-and-time format is stored for the email channel. It is not interpreted
        ''' here.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Date_And_Time_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailDateAndTimeFormat
        ''' <summary>
        ''' The offset is kept as the raw JSON value. No unit or sign convention is enforced in this
        ''' class.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Date_Offset", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailDateOffset
        ''' <summary>
        ''' This flag pairs with EMailDisableSendingTimePeriodMinutes, whose name gives the period
        ''' in minutes. The two are separate fields, and either may be absent.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Disable_Sending_Multiple_EMails", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailDisableSendingMultipleEMails
        ''' <summary>
        ''' A JSON 15 arrives as a boxed Long 15 and is listed as such. A JSON 15.5 arrives as a
        ''' Double, because the field is untyped.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Disable_Sending_Time_Period_Minutes", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailDisableSendingTimePeriodMinutes
        ''' <summary>
        ''' The acknowledge-by-email settings follow: the incoming server, port, username and
        ''' password, the required response, and a security username and password.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Enable_Acknowledge", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailEnableAcknowledge
        ''' <summary>
        ''' The incoming server is separate from EMailOutgoingMailServer, so sending and receiving
        ''' can use different hosts.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Incoming_Mail_Server", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncomingMailServer
        ''' <summary>
        ''' The incoming port has the same typing as the outgoing one: a boxed Long for a JSON
        ''' integer and a String for a quoted value.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Incoming_Port_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncomingPortNumber
        ''' <summary>
        ''' The incoming credentials are separate from EMailUsername and EMailPassword.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Incoming_Username", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncomingUsername
        ''' <summary>
        ''' This incoming password is also held as plain text and is returned by GetNamesAndValues
        ''' like any other value.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Incoming_Password", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailIncomingPassword
        ''' <summary>
        ''' The required response is stored as given. How a reply is compared to it is decided
        ''' outside this class.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Required_Response_To_Acknowledge", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailRequiredResponseToAcknowledge
        ''' <summary>
        ''' The field name ends in UserName with a capital N, while the JSON key ends in Username.
        ''' The names array uses the field spelling.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Acknowledge_Security_Username", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailAcknowledgeSecurityUserName
        ''' <summary>
        ''' This is the last email setting. It is also held as plain text and is reported when set.
        ''' </summary>
        <JsonProperty(PropertyName:="EMail_Acknowledge_Security_Password", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public EMailAcknowledgeSecurityPassword


        'SMS
        <JsonProperty(PropertyName:="SMS_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSAlarms
        ''' <summary>
        ''' The SMS settings open with SMSAlarms just above as the channel switch. SMSProvider is
        ''' kept as the raw JSON value, and which provider values are accepted is decided outside
        ''' this class.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Provider", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSProvider
        ''' <summary>
        ''' The sender number is stored as given. A number written in JSON without quotes arrives as
        ''' a Long, not as text.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_From_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSFromNumber
        ''' <summary>
        ''' This is the fixed SMS recipient. The next two fields let a tag supply it instead, as the
        ''' email recipient does.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSToNumber
        ''' <summary>
        ''' This is the tag selector for the SMS recipient. It has no effect on SMSToNumber within
        ''' this class.
        ''' </summary>
        <JsonProperty(PropertyName:="Use_Tag_Value_For_SMS_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForSMSToNumber
        ''' <summary>
        ''' This holds the tag name for the SMS recipient and is stored unchecked.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_SMS_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForSMSToNumber

        ''' <summary>
        ''' The SMS account fields are a username and API key, then a SID and an authentication
        ''' token. All four are stored independently, and each appears in GetNamesAndValues when
        ''' set.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Account_Username", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSAccountUsername
        ''' <summary>
        ''' The API key is held as plain text and reported by name when not Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Account_API_Key", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSAccountAPIKey
        ''' <summary>
        ''' The SID and the token below form a second credential pair, separate from the username
        ''' and API key.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Account_SID", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSAccountSID
        ''' <summary>
        ''' The token is held as plain text, like the other credentials.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Authentication_Token", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSAuthenticationToken
        ''' <summary>
        ''' SMS resend mirrors the email resend group. Its state filters carry the SMS_ prefix
        ''' (SMS_Resend_Include_...), so they never collide with the unprefixed email
        ''' Resend_Include_ keys.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Resend", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSResend
        ''' <summary>
        ''' The continuous flag is independent of SMSResend, as it is for email.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Resend_Continuously", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSResendContinuously
        ''' <summary>
        ''' The resend recipient has its own tag alternative in the next two fields.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Resend_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSResendToNumber
        ''' <summary>
        ''' This selects the tag-supplied resend number.
        ''' </summary>
        <JsonProperty(PropertyName:="Use_Tag_Value_For_SMS_Resend_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForSMSResendToNumber
        ''' <summary>
        ''' This holds the tag name for the resend number, stored as given.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_SMS_Resend_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForSMSResendToNumber
        ''' <summary>
        ''' The four SMS resend state filters are separate from the email ones, so each channel can
        ''' resend for different states.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Resend_Include_Active_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSResendIncludeActiveAlarm
        ''' <summary>
        ''' This is the not-active resend filter for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Resend_Include_Not_Active_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSResendIncludeNotActiveAlarm
        ''' <summary>
        ''' This is the active-and-acknowledged resend filter for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Resend_Include_Active_Acked_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSResendIncludeActiveAckedAlarm
        ''' <summary>
        ''' This is the last SMS resend filter. GetNamesAndValues emits it just before
        ''' SMSResendTimeDelay.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Resend_Include_Not_Active_Acked_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSResendIncludeNotActiveAckedAlarm
        ''' <summary>
        ''' The delay is kept as the raw token, as with ResendTimeDelay. A boxed zero is still
        ''' reported.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Resend_Time_Delay", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSResendTimeDelay
        ''' <summary>
        ''' The SMS content flags duplicate the email set field for field. They are separate values,
        ''' so an SMS can include a different subset of details than the email.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_ID", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmID
        ''' <summary>
        ''' This is the alarm-type content flag for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_Type", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmType
        ''' <summary>
        ''' This is the group content flag for SMS. It is unrelated to the AlarmGroups filter.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_Group", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmGroup
        ''' <summary>
        ''' This is the priority content flag for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_Priority", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmPriority
        ''' <summary>
        ''' This is the text content flag for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_Text", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmText
        ''' <summary>
        ''' The active-status and acknowledged-status flags for SMS are separate.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_Active_Status", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmActiveStatus
        ''' <summary>
        ''' This is the acknowledged-status flag for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_Acknowledged_Status", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmAcknowledgedStatus
        ''' <summary>
        ''' This is the time-delay content flag for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Time_Delay", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeTimeDelay
        ''' <summary>
        ''' The value flag pairs with SMSAlarmValueFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_Value", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmValue
        ''' <summary>
        ''' The format text is stored unparsed and listed independently of its include flag.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Alarm_Value_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSAlarmValueFormat
        ''' <summary>
        ''' The cleared-value flag pairs with SMSClearedValueFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Cleared_Value", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeClearedValue
        ''' <summary>
        ''' The cleared-value format is stored unparsed.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Cleared_Value_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSClearedValueFormat
        ''' <summary>
        ''' The time flags share the one SMSDateAndTimeFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_Time", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmTime
        ''' <summary>
        ''' This is the cleared-time flag for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Cleared_Time", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeClearedTime
        ''' <summary>
        ''' This is the acknowledged-time flag for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Acknowledged_Time", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAcknowledgedTime
        ''' <summary>
        ''' Here the format is declared before SMSIncludeAlarmLimit, which differs from the email
        ''' block. GetNamesAndValues follows this SMS order.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Date_And_Time_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSDateAndTimeFormat
        ''' <summary>
        ''' The limit flag pairs with SMSAlarmLimitFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Alarm_Limit", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeAlarmLimit
        ''' <summary>
        ''' The limit format is stored unparsed.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Alarm_Limit_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSAlarmLimitFormat
        ''' <summary>
        ''' The document flag and the comment flag for SMS are separate values.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Document", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeDocument
        ''' <summary>
        ''' This is the comment flag for SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Comment", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeComment

        ''' <summary>
        ''' This flag pairs with SMSDisableSendingTimePeriodMinutes. The two are separate values.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Disable_Sending_Multiple_SMS", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSDisableSendingMultipleSMS
        ''' <summary>
        ''' The period is a raw token. Its name gives minutes, but nothing here converts or checks
        ''' it.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Disable_Sending_Time_Period_Minutes", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSDisableSendingTimePeriodMinutes
        ''' <summary>
        ''' Unlike the email counterpart, this flag is declared near the end of the SMS block, and
        ''' GetNamesAndValues lists it in that position.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Include_Item_Names", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSIncludeItemNames
        ''' <summary>
        ''' This is the last SMS setting. The offset is kept as the raw JSON value.
        ''' </summary>
        <JsonProperty(PropertyName:="SMS_Date_Offset", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public SMSDateOffset

        'Voice
        <JsonProperty(PropertyName:="Voice_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceAlarms
        ''' <summary>
        ''' The voice settings open with VoiceAlarms just above. The provider, numbers and account
        ''' fields that follow use the same pattern as SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Provider", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceProvider
        ''' <summary>
        ''' The voice sender number is stored as given, with the same typing as SMSFromNumber.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_From_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceFromNumber
        ''' <summary>
        ''' This is the fixed voice recipient. The next two fields provide the tag-driven
        ''' alternative.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceToNumber
        ''' <summary>
        ''' This is the tag selector for the voice recipient.
        ''' </summary>
        <JsonProperty(PropertyName:="Use_Tag_Value_For_Voice_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForVoiceToNumber
        ''' <summary>
        ''' This holds the tag name for the voice recipient, stored unchecked.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Voice_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForVoiceToNumber
        ''' <summary>
        ''' The voice account username is held as received.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Account_Username", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceAccountUsername
        ''' <summary>
        ''' The voice account fields are split: the username and API key are declared here, while
        ''' VoiceLanguage, VoiceAccountSID and VoiceAuthenticationToken are declared after the
        ''' webhook fields. GetNamesAndValues lists VoiceLanguage and VoiceAccountSID right after
        ''' this key.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Account_API_Key", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceAccountAPIKey

        'Webhook
        <JsonProperty(PropertyName:="Webhook_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public WebhookAlarms
        ''' <summary>
        ''' The webhook settings open with WebhookAlarms just above. These fields are declared in
        ''' the middle of the voice settings, but GetNamesAndValues appends the webhook entries at
        ''' the very end of its output, after the tag settings.
        ''' </summary>
        <JsonProperty(PropertyName:="Webhook_Title", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public WebhookTitle
        ''' <summary>
        ''' Unlike AlarmGroups and NetworkNodes, this field is untyped. A JSON array here becomes a
        ''' JArray rather than a String array, and code reading the value must handle that type.
        ''' </summary>
        <JsonProperty(PropertyName:="Webhook_Endpoints", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public WebhookEndpoints

        ''' <summary>
        ''' This flag pairs with WebhookDisableSendingTimePeriodMinutes. Its key has no trailing
        ''' channel word, unlike the email, SMS and voice versions.
        ''' </summary>
        <JsonProperty(PropertyName:="Webhook_Disable_Sending_Multiple", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public WebhookDisableSendingMultiple
        ''' <summary>
        ''' The period is kept as a raw token and is not converted here.
        ''' </summary>
        <JsonProperty(PropertyName:="Webhook_Disable_Sending_Time_Period_Minutes", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public WebhookDisableSendingTimePeriodMinutes

        ''' <summary>
        ''' The voice fields resume after the webhook block. Json.NET matches keys by name when
        ''' reading, so declaration position does not affect loading.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Language", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceLanguage
        ''' <summary>
        ''' The voice SID is separate from SMSAccountSID, so each channel can use its own account.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Account_SID", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceAccountSID


        ''' <summary>
        ''' The voice token is held as plain text and reported when set.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Authentication_Token", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceAuthenticationToken
        ''' <summary>
        ''' Voice resend mirrors the SMS resend group, with the Voice_ prefix on each key.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Resend", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceResend
        ''' <summary>
        ''' The continuous flag is independent of VoiceResend.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Resend_Continuously", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceResendContinuously
        ''' <summary>
        ''' The voice resend recipient has its own tag alternative in the next two fields.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Resend_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceResendToNumber
        ''' <summary>
        ''' This selects the tag-supplied voice resend number.
        ''' </summary>
        <JsonProperty(PropertyName:="Use_Tag_Value_For_Voice_Resend_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForVoiceResendToNumber
        ''' <summary>
        ''' This holds the tag name for the voice resend number.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Voice_Resend_To_Number", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForVoiceResendToNumber
        ''' <summary>
        ''' The voice resend state filters are separate from the email and SMS ones.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Resend_Include_Active_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceResendIncludeActiveAlarm
        ''' <summary>
        ''' This is the not-active resend filter for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Resend_Include_Not_Active_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceResendIncludeNotActiveAlarm
        ''' <summary>
        ''' This is the active-and-acknowledged resend filter for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Resend_Include_Active_Acked_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceResendIncludeActiveAckedAlarm
        ''' <summary>
        ''' This is the last voice resend filter.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Resend_Include_Not_Active_Acked_Alarm", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceResendIncludeNotActiveAckedAlarm
        ''' <summary>
        ''' The voice resend delay is a raw token, and a zero is still reported.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Resend_Time_Delay", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceResendTimeDelay
        ''' <summary>
        ''' The voice content flags repeat the SMS set, each as its own value.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_ID", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmID
        ''' <summary>
        ''' This is the alarm-type content flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_Type", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmType
        ''' <summary>
        ''' This is the group content flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_Group", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmGroup
        ''' <summary>
        ''' This is the priority content flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_Priority", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmPriority
        ''' <summary>
        ''' This is the text content flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_Text", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmText
        ''' <summary>
        ''' This is the active-status flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_Active_Status", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmActiveStatus
        ''' <summary>
        ''' This is the acknowledged-status flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_Acknowledged_Status", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmAcknowledgedStatus
        ''' <summary>
        ''' This is the time-delay content flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Time_Delay", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeTimeDelay
        ''' <summary>
        ''' The value flag pairs with VoiceAlarmValueFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_Value", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmValue
        ''' <summary>
        ''' The format text is stored unparsed.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Alarm_Value_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceAlarmValueFormat
        ''' <summary>
        ''' The cleared-value flag pairs with VoiceClearedValueFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Cleared_Value", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeClearedValue
        ''' <summary>
        ''' The cleared-value format is stored unparsed.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Cleared_Value_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceClearedValueFormat
        ''' <summary>
        ''' The time flags share the one VoiceDateAndTimeFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_Time", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmTime
        ''' <summary>
        ''' This is the cleared-time flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Cleared_Time", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeClearedTime
        ''' <summary>
        ''' This is the acknowledged-time flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Acknowledged_Time", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAcknowledgedTime
        ''' <summary>
        ''' As in the SMS block, the format is declared before the limit flag.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Date_And_Time_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceDateAndTimeFormat
        ''' <summary>
        ''' The limit flag pairs with VoiceAlarmLimitFormat.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Alarm_Limit", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeAlarmLimit
        ''' <summary>
        ''' The limit format is stored unparsed.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Alarm_Limit_Format", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceAlarmLimitFormat
        ''' <summary>
        ''' The document flag and the comment flag for voice are separate values.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Document", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeDocument
        ''' <summary>
        ''' This is the comment flag for voice.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Comment", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeComment

        ''' <summary>
        ''' This flag pairs with VoiceDisableSendingTimePeriodMinutes.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Disable_Sending_Multiple_Voice", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceDisableSendingMultipleVoice
        ''' <summary>
        ''' The period is kept as a raw token and is not converted here.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Disable_Sending_Time_Period_Minutes", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceDisableSendingTimePeriodMinutes
        ''' <summary>
        ''' This item-names flag sits near the end of the voice block, as in SMS.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Include_Item_Names", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceIncludeItemNames
        ''' <summary>
        ''' This is the last voice setting. The offset is kept as the raw JSON value.
        ''' </summary>
        <JsonProperty(PropertyName:="Voice_Date_Offset", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public VoiceDateOffset


        'New Tags
        <JsonProperty(PropertyName:="Enable_Tag_For_Active_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForActiveAlarms

        ''' <summary>
        ''' The tag output settings open with UseTagValueForActiveAlarms just above, whose JSON key
        ''' is Enable_Tag_For_Active_Alarms. From here on, each Enable_Tag_For_ key maps to a
        ''' UseTagValueFor field, so the names array and the JSON keys use different words.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Active_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForActiveAlarms


        ''' <summary>
        ''' Each alarm state has its own enable flag and tag name, so any subset of the state
        ''' outputs can be switched on.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Active_Not_Acked_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForActiveNotAckedAlarms

        ''' <summary>
        ''' This tag name is stored unchecked, like the other tag fields.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Active_Not_Acked_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForActiveNotAckedAlarms


        ''' <summary>
        ''' This is the enable flag for the active-and-acknowledged output, under the key
        ''' Enable_Tag_For_Active_Acked_Alarms.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Active_Acked_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForActiveAckedAlarms

        ''' <summary>
        ''' This is the tag name for that output.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Active_Acked_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForActiveAckedAlarms


        ''' <summary>
        ''' This is the enable flag for the not-active, not-acknowledged output.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Not_Active_Not_Acked_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForNotActiveNotAckedAlarms

        ''' <summary>
        ''' This is the tag name for that output.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Not_Active_Not_Acked_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForNotActiveNotAckedAlarms


        ''' <summary>
        ''' This is the enable flag for the not-active, acknowledged output.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Not_Active_Acked_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForNotActiveAckedAlarms

        ''' <summary>
        ''' This is the tag name for that output. It closes the per-state group before the count
        ''' variants.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Not_Active_Acked_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForNotActiveAckedAlarms

        ''' <summary>
        ''' The count outputs repeat the five states with a _Count suffix on both key and field.
        ''' Each is a separate pair from its non-count version.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Active_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForActiveAlarmsCount

        ''' <summary>
        ''' This is the tag name for the active count.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Active_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForActiveAlarmsCount


        ''' <summary>
        ''' This is the count flag for active, not-acknowledged alarms.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Active_Not_Acked_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForActiveNotAckedAlarmsCount

        ''' <summary>
        ''' This is the tag name for that count.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Active_Not_Acked_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForActiveNotAckedAlarmsCount


        ''' <summary>
        ''' This is the count flag for active, acknowledged alarms.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Active_Acked_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForActiveAckedAlarmsCount

        ''' <summary>
        ''' This is the tag name for that count.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Active_Acked_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForActiveAckedAlarmsCount


        ''' <summary>
        ''' This is the count flag for not-active, not-acknowledged alarms.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Not_Active_Not_Acked_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForNotActiveNotAckedAlarmsCount

        ''' <summary>
        ''' This is the tag name for that count.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Not_Active_Not_Acked_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForNotActiveNotAckedAlarmsCount

        ''' <summary>
        ''' This is the count flag for not-active, acknowledged alarms.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Not_Active_Acked_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForNotActiveAckedAlarmsCount

        ''' <summary>
        ''' This is the tag name for that count.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Not_Active_Acked_Alarms_Count", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForNotActiveAckedAlarmsCount

        ''' <summary>
        ''' The in-period count group is an enable flag, a tag name, a time period, a store flag and
        ''' a folder path, five separate values in all.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Number_Of_Active_Alarms_In_Period", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForNumberOfActiveAlarmsInPeriod

        ''' <summary>
        ''' This is the tag name for the in-period count.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Number_Of_Active_Alarms_In_Period", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForNumberOfActiveAlarmsInPeriod

        ''' <summary>
        ''' The period is kept as a raw token, and no unit is fixed by this class.
        ''' </summary>
        <JsonProperty(PropertyName:="Time_Period_For_Number_Of_Active_Alarms", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TimePeriodForNumberOfActiveAlarms

        ''' <summary>
        ''' This store flag is independent of the folder path below, so either may be set alone.
        ''' </summary>
        <JsonProperty(PropertyName:="Store_Number_Of_Active_Alarms_In_Period", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public StoreNumberOfActiveAlarmsInPeriod


        ''' <summary>
        ''' The path is kept as text from the JSON. This class does not check that the folder
        ''' exists.
        ''' </summary>
        <JsonProperty(PropertyName:="Folder_Path_For_Number_Of_Active_Alarms_In_Period", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public FolderPathForNumberOfActiveAlarmsInPeriod

        ''' <summary>
        ''' The still-active group is an enable flag, a tag name and its own time period.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Tag_For_Number_Of_Alarms_Still_Active_More_Than_Period", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod

        ''' <summary>
        ''' This is the tag name for the still-active count.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_Number_Of_Alarms_Still_Active_More_Than_Period", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForNumberOfAlarmsStillActiveMoreThanPeriod

        ''' <summary>
        ''' This period is separate from TimePeriodForNumberOfActiveAlarms, so the two groups can
        ''' use different periods.
        ''' </summary>
        <JsonProperty(PropertyName:="Time_Period_For_Number_Of_Alarms_Still_Active", Required:=Required.Default,
           NullValueHandling:=NullValueHandling.Ignore)>
        Public TimePeriodForNumberOfAlarmsStillActive
        ''' <summary>
        ''' Collects the set fields into a pair of parallel arrays. Each block tests one field for
        ''' Nothing and, when it is set, adds the field's VB name and its value. A new field
        ''' therefore appears in the output only if a block is added here. The output order is fixed
        ''' by the order of the blocks, not by declaration order.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            ' The two lists grow in lockstep, because each block adds one entry to both. Index i
            ' of the names array always describes index i of the values array.
            Dim names As New List(Of String)
            ' This is a List(Of Object), because the values are a mix of boxed scalars, Strings,
            ' String arrays and any JArray Json.NET produced.
            Dim values As New List(Of Object)

            ' Name is checked first, so whenever it is set it lands at index 0 of both arrays.
            If Me.Name IsNot Nothing Then
                names.Add("Name")
                values.Add(Me.Name)
            End If

            ' For Object fields, IsNot Nothing is a reference test on the boxed value. A boxed
            ' False or 0 passes and is listed; only a field never assigned, or assigned Nothing,
            ' is skipped.
            If Me.NotificationActive IsNot Nothing Then
                names.Add("NotificationActive")
                values.Add(Me.NotificationActive)
            End If


            ' Each tag-driven pair is tested one field at a time, so a flag can be listed without
            ' its tag name, and the reverse.
            If Me.UseTagValueToActivateNotification IsNot Nothing Then
                names.Add("UseTagValueToActivateNotification")
                values.Add(Me.UseTagValueToActivateNotification)
            End If

            If Me.TagForActivateNotification IsNot Nothing Then
                names.Add("TagForActivateNotification")
                values.Add(Me.TagForActivateNotification)
            End If

            ' The four state filters are listed in declaration order. Inserting or reordering
            ' blocks shifts the index of every entry that follows.
            If Me.IncludeActiveAlarm IsNot Nothing Then
                names.Add("IncludeActiveAlarm")
                values.Add(Me.IncludeActiveAlarm)
            End If
            If Me.IncludeNotActiveAlarm IsNot Nothing Then
                names.Add("IncludeNotActiveAlarm")
                values.Add(Me.IncludeNotActiveAlarm)
            End If
            If Me.IncludeActiveAckedAlarm IsNot Nothing Then
                names.Add("IncludeActiveAckedAlarm")
                values.Add(Me.IncludeActiveAckedAlarm)
            End If
            If Me.IncludeNotActiveAckedAlarm IsNot Nothing Then
                names.Add("IncludeNotActiveAckedAlarm")
                values.Add(Me.IncludeNotActiveAckedAlarm)
            End If
            ' The source filters follow the state filters in the output, matching their declared
            ' order.
            If Me.IncludeSystemAlarm IsNot Nothing Then
                names.Add("IncludeSystemAlarm")
                values.Add(Me.IncludeSystemAlarm)
            End If
            If Me.IncludeOPCAlarm IsNot Nothing Then
                names.Add("IncludeOPCAlarm")
                values.Add(Me.IncludeOPCAlarm)
            End If

            If Me.IncludeTagClientAlarm IsNot Nothing Then
                names.Add("IncludeTagClientAlarm")
                values.Add(Me.IncludeTagClientAlarm)
            End If

            ' The type filters are listed from high high down to ROC.
            If Me.IncludeHighHighAlarm IsNot Nothing Then
                names.Add("IncludeHighHighAlarm")
                values.Add(Me.IncludeHighHighAlarm)
            End If
            If Me.IncludeHighAlarm IsNot Nothing Then
                names.Add("IncludeHighAlarm")
                values.Add(Me.IncludeHighAlarm)
            End If
            If Me.IncludeLowAlarm IsNot Nothing Then
                names.Add("IncludeLowAlarm")
                values.Add(Me.IncludeLowAlarm)
            End If
            If Me.IncludeLowLowAlarm IsNot Nothing Then
                names.Add("IncludeLowLowAlarm")
                values.Add(Me.IncludeLowLowAlarm)
            End If
            If Me.IncludeDigitalAlarm IsNot Nothing Then
                names.Add("IncludeDigitalAlarm")
                values.Add(Me.IncludeDigitalAlarm)
            End If

            If Me.IncludeROCAlarm IsNot Nothing Then
                names.Add("IncludeROCAlarm")
                values.Add(Me.IncludeROCAlarm)
            End If


            ' The event flags come after IncludeROCAlarm, as declared.
            If Me.IncludeTagEvents IsNot Nothing Then
                names.Add("IncludeTagEvents")
                values.Add(Me.IncludeTagEvents)
            End If
            If Me.IncludeOperatorEvents IsNot Nothing Then
                names.Add("IncludeOperatorEvents")
                values.Add(Me.IncludeOperatorEvents)
            End If

            ' Each priority bound is listed on its own. When only MinPriority is set, only it
            ' appears, so callers cannot assume the two arrive together.
            If Me.MinPriority IsNot Nothing Then
                names.Add("MinPriority")
                values.Add(Me.MinPriority)
            End If
            If Me.MaxPriority IsNot Nothing Then
                names.Add("MaxPriority")
                values.Add(Me.MaxPriority)
            End If

            ' This adds the array reference itself. A zero-length array passes the check, so an
            ' empty group list appears as an entry whose value has length 0.
            If Me.AlarmGroups IsNot Nothing Then
                names.Add("AlarmGroups")
                values.Add(Me.AlarmGroups)
            End If
            ' NetworkNodes is handled the same way as AlarmGroups and is the last entry before the
            ' email block.
            If Me.NetworkNodes IsNot Nothing Then
                names.Add("NetworkNodes")
                values.Add(Me.NetworkNodes)
            End If
            'Email
            If Me.EMailAlarms IsNot Nothing Then
                ' The email block begins. EMailAlarms is tested on the line above and, when set,
                ' is the first email entry.
                names.Add("EMailAlarms")
                values.Add(Me.EMailAlarms)
            End If
            If Me.EMailFromAddress IsNot Nothing Then
                names.Add("EMailFromAddress")
                values.Add(Me.EMailFromAddress)
            End If
            If Me.EMailToAddress IsNot Nothing Then
                names.Add("EMailToAddress")
                values.Add(Me.EMailToAddress)
            End If
            If Me.UseTagValueForEMailToAddress IsNot Nothing Then
                names.Add("UseTagValueForEMailToAddress")
                values.Add(Me.UseTagValueForEMailToAddress)
            End If
            If Me.TagForEMailToAddress IsNot Nothing Then
                names.Add("TagForEMailToAddress")
                values.Add(Me.TagForEMailToAddress)
            End If


            ' The resend entries follow the recipient trio, in declaration order.
            If Me.EMailResend IsNot Nothing Then
                names.Add("EMailResend")
                values.Add(Me.EMailResend)
            End If
            If Me.EMailResendContinuously IsNot Nothing Then
                names.Add("EMailResendContinuously")
                values.Add(Me.EMailResendContinuously)
            End If
            If Me.EMailResendToAddress IsNot Nothing Then
                names.Add("EMailResendToAddress")
                values.Add(Me.EMailResendToAddress)
            End If

            If Me.UseTagValueForEMailResendToAddress IsNot Nothing Then
                names.Add("UseTagValueForEMailResendToAddress")
                values.Add(Me.UseTagValueForEMailResendToAddress)
            End If

            If Me.TagForEMailResendToAddress IsNot Nothing Then
                names.Add("TagForEMailResendToAddress")
                values.Add(Me.TagForEMailResendToAddress)
            End If

            ' The unprefixed resend filters are listed under their field names, such as
            ' ResendIncludeActiveAlarm.
            If Me.ResendIncludeActiveAlarm IsNot Nothing Then
                names.Add("ResendIncludeActiveAlarm")
                values.Add(Me.ResendIncludeActiveAlarm)
            End If
            If Me.ResendIncludeNotActiveAlarm IsNot Nothing Then
                names.Add("ResendIncludeNotActiveAlarm")
                values.Add(Me.ResendIncludeNotActiveAlarm)
            End If
            If Me.ResendIncludeActiveAckedAlarm IsNot Nothing Then
                names.Add("ResendIncludeActiveAckedAlarm")
                values.Add(Me.ResendIncludeActiveAckedAlarm)
            End If
            If Me.ResendIncludeNotActiveAckedAlarm IsNot Nothing Then
                names.Add("ResendIncludeNotActiveAckedAlarm")
                values.Add(Me.ResendIncludeNotActiveAckedAlarm)
            End If
            ' A boxed zero delay passes this check and is listed.
            If Me.ResendTimeDelay IsNot Nothing Then
                names.Add("ResendTimeDelay")
                values.Add(Me.ResendTimeDelay)
            End If
            If Me.EMailCCAddress IsNot Nothing Then
                names.Add("EMailCCAddress")
                values.Add(Me.EMailCCAddress)
            End If
            If Me.EMailOutgoingMailServer IsNot Nothing Then
                names.Add("EMailOutgoingMailServer")
                values.Add(Me.EMailOutgoingMailServer)
            End If
            If Me.EMailUseCredentials IsNot Nothing Then
                names.Add("EMailUseCredentials")
                values.Add(Me.EMailUseCredentials)
            End If
            If Me.EMailUsername IsNot Nothing Then
                names.Add("EMailUsername")
                values.Add(Me.EMailUsername)
            End If
            ' EMailPassword is appended like any other value, so the values array carries the
            ' stored password under that name.
            If Me.EMailPassword IsNot Nothing Then
                names.Add("EMailPassword")
                values.Add(Me.EMailPassword)
            End If
            If Me.EMailOutgoingPortNumber IsNot Nothing Then
                names.Add("EMailOutgoingPortNumber")
                values.Add(Me.EMailOutgoingPortNumber)
            End If
            If Me.AlternateMailConnection IsNot Nothing Then
                names.Add("AlternateMailConnection")
                values.Add(Me.AlternateMailConnection)
            End If
            If Me.EMailSSL IsNot Nothing Then
                names.Add("EMailSSL")
                values.Add(Me.EMailSSL)
            End If
            ' The name recorded is the field spelling EmailSSL3, not the JSON key EMail_SSL3.
            If Me.EmailSSL3 IsNot Nothing Then
                names.Add("EmailSSL3")
                values.Add(Me.EmailSSL3)
            End If
            If Me.EmailTLS IsNot Nothing Then
                names.Add("EmailTLS")
                values.Add(Me.EmailTLS)
            End If

            If Me.EmailTLS11 IsNot Nothing Then
                names.Add("EmailTLS11")
                values.Add(Me.EmailTLS11)
            End If

            If Me.EmailTLS12 IsNot Nothing Then
                names.Add("EmailTLS12")
                values.Add(Me.EmailTLS12)
            End If

            ' The name is recorded as EmailSubject even though the JSON key is Email_Subject. The
            ' names follow the field identifiers.
            If Me.EmailSubject IsNot Nothing Then
                names.Add("EmailSubject")
                values.Add(Me.EmailSubject)
            End If

            If Me.EMailSubjectFromAlarmMessage IsNot Nothing Then
                names.Add("EMailSubjectFromAlarmMessage")
                values.Add(Me.EMailSubjectFromAlarmMessage)
            End If

            If Me.EMailIncludeItemNames IsNot Nothing Then
                names.Add("EMailIncludeItemNames")
                values.Add(Me.EMailIncludeItemNames)
            End If

            ' The message content flags are listed in declaration order, from EMailIncludeAlarmID
            ' through EMailIncludeComment.
            If Me.EMailIncludeAlarmID IsNot Nothing Then
                names.Add("EMailIncludeAlarmID")
                values.Add(Me.EMailIncludeAlarmID)
            End If
            If Me.EMailIncludeAlarmType IsNot Nothing Then
                names.Add("EMailIncludeAlarmType")
                values.Add(Me.EMailIncludeAlarmType)
            End If
            If Me.EMailIncludeAlarmGroup IsNot Nothing Then
                names.Add("EMailIncludeAlarmGroup")
                values.Add(Me.EMailIncludeAlarmGroup)
            End If
            If Me.EMailIncludeAlarmPriority IsNot Nothing Then
                names.Add("EMailIncludeAlarmPriority")
                values.Add(Me.EMailIncludeAlarmPriority)
            End If
            If Me.EMailIncludeAlarmText IsNot Nothing Then
                names.Add("EMailIncludeAlarmText")
                values.Add(Me.EMailIncludeAlarmText)
            End If
            If Me.EMailIncludeAlarmActiveStatus IsNot Nothing Then
                names.Add("EMailIncludeAlarmActiveStatus")
                values.Add(Me.EMailIncludeAlarmActiveStatus)
            End If
            If Me.EMailIncludeAlarmAcknowledgedStatus IsNot Nothing Then
                names.Add("EMailIncludeAlarmAcknowledgedStatus")
                values.Add(Me.EMailIncludeAlarmAcknowledgedStatus)
            End If
            If Me.EMailIncludeTimeDelay IsNot Nothing Then
                names.Add("EMailIncludeTimeDelay")
                values.Add(Me.EMailIncludeTimeDelay)
            End If
            If Me.EMailIncludeAlarmValue IsNot Nothing Then
                names.Add("EMailIncludeAlarmValue")
                values.Add(Me.EMailIncludeAlarmValue)
            End If
            ' A format is listed on its own null check, even when the matching include flag is
            ' absent.
            If Me.EMailAlarmValueFormat IsNot Nothing Then
                names.Add("EMailAlarmValueFormat")
                values.Add(Me.EMailAlarmValueFormat)
            End If

            If Me.EMailIncludeClearedValue IsNot Nothing Then
                names.Add("EMailIncludeClearedValue")
                values.Add(Me.EMailIncludeClearedValue)
            End If
            If Me.EMailClearedValueFormat IsNot Nothing Then
                names.Add("EMailClearedValueFormat")
                values.Add(Me.EMailClearedValueFormat)
            End If

            If Me.EMailIncludeAlarmLimit IsNot Nothing Then
                names.Add("EMailIncludeAlarmLimit")
                values.Add(Me.EMailIncludeAlarmLimit)
            End If
            If Me.EMailAlarmLimitFormat IsNot Nothing Then
                names.Add("EMailAlarmLimitFormat")
                values.Add(Me.EMailAlarmLimitFormat)
            End If

            If Me.EMailIncludeDocument IsNot Nothing Then
                names.Add("EMailIncludeDocument")
                values.Add(Me.EMailIncludeDocument)
            End If
            If Me.EMailIncludeComment IsNot Nothing Then
                names.Add("EMailIncludeComment")
                values.Add(Me.EMailIncludeComment)
            End If

            ' The time flags and their shared format follow the content flags.
            If Me.EMailIncludeAlarmTime IsNot Nothing Then
                names.Add("EMailIncludeAlarmTime")
                values.Add(Me.EMailIncludeAlarmTime)
            End If

            If Me.EMailIncludeClearedTime IsNot Nothing Then
                names.Add("EMailIncludeClearedTime")
                values.Add(Me.EMailIncludeClearedTime)
            End If

            If Me.EMailIncludeAcknowledgedTime IsNot Nothing Then
                names.Add("EMailIncludeAcknowledgedTime")
                values.Add(Me.EMailIncludeAcknowledgedTime)
            End If

            If Me.EMailDateAndTimeFormat IsNot Nothing Then
                names.Add("EMailDateAndTimeFormat")
                values.Add(Me.EMailDateAndTimeFormat)
            End If

            If Me.EMailDateOffset IsNot Nothing Then
                names.Add("EMailDateOffset")
                values.Add(Me.EMailDateOffset)
            End If
            ' The disable flag and its minutes period are checked separately and may appear apart.
            If Me.EMailDisableSendingMultipleEMails IsNot Nothing Then
                names.Add("EMailDisableSendingMultipleEMails")
                values.Add(Me.EMailDisableSendingMultipleEMails)
            End If

            If Me.EMailDisableSendingTimePeriodMinutes IsNot Nothing Then
                names.Add("EMailDisableSendingTimePeriodMinutes")
                values.Add(Me.EMailDisableSendingTimePeriodMinutes)
            End If

            ' The acknowledge-by-email entries close the email block.
            If Me.EMailEnableAcknowledge IsNot Nothing Then
                names.Add("EMailEnableAcknowledge")
                values.Add(Me.EMailEnableAcknowledge)
            End If

            If Me.EMailIncomingMailServer IsNot Nothing Then
                names.Add("EMailIncomingMailServer")
                values.Add(Me.EMailIncomingMailServer)
            End If

            If Me.EMailIncomingPortNumber IsNot Nothing Then
                names.Add("EMailIncomingPortNumber")
                values.Add(Me.EMailIncomingPortNumber)
            End If

            If Me.EMailIncomingUsername IsNot Nothing Then
                names.Add("EMailIncomingUsername")
                values.Add(Me.EMailIncomingUsername)
            End If

            ' The incoming password is appended as a plain value under its field name.
            If Me.EMailIncomingPassword IsNot Nothing Then
                names.Add("EMailIncomingPassword")
                values.Add(Me.EMailIncomingPassword)
            End If

            If Me.EMailRequiredResponseToAcknowledge IsNot Nothing Then
                names.Add("EMailRequiredResponseToAcknowledge")
                values.Add(Me.EMailRequiredResponseToAcknowledge)
            End If

            ' This reports the capital-N spelling EMailAcknowledgeSecurityUserName taken from the
            ' field.
            If Me.EMailAcknowledgeSecurityUserName IsNot Nothing Then
                names.Add("EMailAcknowledgeSecurityUserName")
                values.Add(Me.EMailAcknowledgeSecurityUserName)
            End If

            If Me.EMailAcknowledgeSecurityPassword IsNot Nothing Then
                names.Add("EMailAcknowledgeSecurityPassword")
                values.Add(Me.EMailAcknowledgeSecurityPassword)
            End If

            'SMS
            If Me.SMSAlarms IsNot Nothing Then
                ' The SMS block begins. SMSAlarms is tested on the line above and is listed first
                ' among the SMS entries.
                names.Add("SMSAlarms")
                values.Add(Me.SMSAlarms)
            End If
            If Me.SMSProvider IsNot Nothing Then
                names.Add("SMSProvider")
                values.Add(Me.SMSProvider)
            End If
            If Me.SMSFromNumber IsNot Nothing Then
                names.Add("SMSFromNumber")
                values.Add(Me.SMSFromNumber)
            End If
            If Me.SMSToNumber IsNot Nothing Then
                names.Add("SMSToNumber")
                values.Add(Me.SMSToNumber)
            End If

            If Me.UseTagValueForSMSToNumber IsNot Nothing Then
                names.Add("UseTagValueForSMSToNumber")
                values.Add(Me.UseTagValueForSMSToNumber)
            End If

            If Me.TagForSMSToNumber IsNot Nothing Then
                names.Add("TagForSMSToNumber")
                values.Add(Me.TagForSMSToNumber)
            End If

            If Me.SMSAccountUsername IsNot Nothing Then
                names.Add("SMSAccountUsername")
                values.Add(Me.SMSAccountUsername)
            End If
            ' The API key, SID and token entries carry the stored credentials into the values
            ' array under their field names.
            If Me.SMSAccountAPIKey IsNot Nothing Then
                names.Add("SMSAccountAPIKey")
                values.Add(Me.SMSAccountAPIKey)
            End If

            If Me.SMSAccountSID IsNot Nothing Then
                names.Add("SMSAccountSID")
                values.Add(Me.SMSAccountSID)
            End If
            If Me.SMSAuthenticationToken IsNot Nothing Then
                names.Add("SMSAuthenticationToken")
                values.Add(Me.SMSAuthenticationToken)
            End If

            If Me.SMSResend IsNot Nothing Then
                names.Add("SMSResend")
                values.Add(Me.SMSResend)
            End If
            If Me.SMSResendContinuously IsNot Nothing Then
                names.Add("SMSResendContinuously")
                values.Add(Me.SMSResendContinuously)
            End If
            If Me.SMSResendToNumber IsNot Nothing Then
                names.Add("SMSResendToNumber")
                values.Add(Me.SMSResendToNumber)
            End If

            If Me.UseTagValueForSMSResendToNumber IsNot Nothing Then
                names.Add("UseTagValueForSMSResendToNumber")
                values.Add(Me.UseTagValueForSMSResendToNumber)
            End If


            If Me.TagForSMSResendToNumber IsNot Nothing Then
                names.Add("TagForSMSResendToNumber")
                values.Add(Me.TagForSMSResendToNumber)
            End If

            ' The SMS resend filters are listed under their prefixed field names, so they cannot
            ' be confused with the email resend entries.
            If Me.SMSResendIncludeActiveAlarm IsNot Nothing Then
                names.Add("SMSResendIncludeActiveAlarm")
                values.Add(Me.SMSResendIncludeActiveAlarm)
            End If
            If Me.SMSResendIncludeNotActiveAlarm IsNot Nothing Then
                names.Add("SMSResendIncludeNotActiveAlarm")
                values.Add(Me.SMSResendIncludeNotActiveAlarm)
            End If
            If Me.SMSResendIncludeActiveAckedAlarm IsNot Nothing Then
                names.Add("SMSResendIncludeActiveAckedAlarm")
                values.Add(Me.SMSResendIncludeActiveAckedAlarm)
            End If
            If Me.SMSResendIncludeNotActiveAckedAlarm IsNot Nothing Then
                names.Add("SMSResendIncludeNotActiveAckedAlarm")
                values.Add(Me.SMSResendIncludeNotActiveAckedAlarm)
            End If
            If Me.SMSResendTimeDelay IsNot Nothing Then
                names.Add("SMSResendTimeDelay")
                values.Add(Me.SMSResendTimeDelay)
            End If
            If Me.SMSIncludeAlarmID IsNot Nothing Then
                names.Add("SMSIncludeAlarmID")
                values.Add(Me.SMSIncludeAlarmID)
            End If
            If Me.SMSIncludeAlarmType IsNot Nothing Then
                names.Add("SMSIncludeAlarmType")
                values.Add(Me.SMSIncludeAlarmType)
            End If
            If Me.SMSIncludeAlarmGroup IsNot Nothing Then
                names.Add("SMSIncludeAlarmGroup")
                values.Add(Me.SMSIncludeAlarmGroup)
            End If
            If Me.SMSIncludeAlarmPriority IsNot Nothing Then
                names.Add("SMSIncludeAlarmPriority")
                values.Add(Me.SMSIncludeAlarmPriority)
            End If
            If Me.SMSIncludeAlarmText IsNot Nothing Then
                names.Add("SMSIncludeAlarmText")
                values.Add(Me.SMSIncludeAlarmText)
            End If
            If Me.SMSIncludeAlarmActiveStatus IsNot Nothing Then
                names.Add("SMSIncludeAlarmActiveStatus")
                values.Add(Me.SMSIncludeAlarmActiveStatus)
            End If
            If Me.SMSIncludeAlarmAcknowledgedStatus IsNot Nothing Then
                names.Add("SMSIncludeAlarmAcknowledgedStatus")
                values.Add(Me.SMSIncludeAlarmAcknowledgedStatus)
            End If

            If Me.SMSIncludeTimeDelay IsNot Nothing Then
                names.Add("SMSIncludeTimeDelay")
                values.Add(Me.SMSIncludeTimeDelay)
            End If

            If Me.SMSIncludeAlarmValue IsNot Nothing Then
                names.Add("SMSIncludeAlarmValue")
                values.Add(Me.SMSIncludeAlarmValue)
            End If
            If Me.SMSAlarmValueFormat IsNot Nothing Then
                names.Add("SMSAlarmValueFormat")
                values.Add(Me.SMSAlarmValueFormat)
            End If
            If Me.SMSIncludeClearedValue IsNot Nothing Then
                names.Add("SMSIncludeClearedValue")
                values.Add(Me.SMSIncludeClearedValue)
            End If
            If Me.SMSClearedValueFormat IsNot Nothing Then
                names.Add("SMSClearedValueFormat")
                values.Add(Me.SMSClearedValueFormat)
            End If
            If Me.SMSIncludeAlarmTime IsNot Nothing Then
                names.Add("SMSIncludeAlarmTime")
                values.Add(Me.SMSIncludeAlarmTime)
            End If
            If Me.SMSIncludeClearedTime IsNot Nothing Then
                names.Add("SMSIncludeClearedTime")
                values.Add(Me.SMSIncludeClearedTime)
            End If
            If Me.SMSIncludeAcknowledgedTime IsNot Nothing Then
                names.Add("SMSIncludeAcknowledgedTime")
                values.Add(Me.SMSIncludeAcknowledgedTime)
            End If
            ' Here SMSDateAndTimeFormat comes before SMSIncludeAlarmLimit, following the SMS
            ' declaration order.
            If Me.SMSDateAndTimeFormat IsNot Nothing Then
                names.Add("SMSDateAndTimeFormat")
                values.Add(Me.SMSDateAndTimeFormat)
            End If
            If Me.SMSIncludeAlarmLimit IsNot Nothing Then
                names.Add("SMSIncludeAlarmLimit")
                values.Add(Me.SMSIncludeAlarmLimit)
            End If
            If Me.SMSAlarmLimitFormat IsNot Nothing Then
                names.Add("SMSAlarmLimitFormat")
                values.Add(Me.SMSAlarmLimitFormat)
            End If

            If Me.SMSIncludeDocument IsNot Nothing Then
                names.Add("SMSIncludeDocument")
                values.Add(Me.SMSIncludeDocument)
            End If
            If Me.SMSIncludeComment IsNot Nothing Then
                names.Add("SMSIncludeComment")
                values.Add(Me.SMSIncludeComment)
            End If

            If Me.SMSDisableSendingMultipleSMS IsNot Nothing Then
                names.Add("SMSDisableSendingMultipleSMS")
                values.Add(Me.SMSDisableSendingMultipleSMS)
            End If

            If Me.SMSDisableSendingTimePeriodMinutes IsNot Nothing Then
                names.Add("SMSDisableSendingTimePeriodMinutes")
                values.Add(Me.SMSDisableSendingTimePeriodMinutes)
            End If

            ' SMSIncludeItemNames is listed near the end of the SMS block, matching where it is
            ' declared.
            If Me.SMSIncludeItemNames IsNot Nothing Then
                names.Add("SMSIncludeItemNames")
                values.Add(Me.SMSIncludeItemNames)
            End If

            If Me.SMSDateOffset IsNot Nothing Then
                names.Add("SMSDateOffset")
                values.Add(Me.SMSDateOffset)
            End If
            'Voice
            If Me.VoiceAlarms IsNot Nothing Then
                ' The voice block begins. VoiceAlarms is tested on the line above.
                names.Add("VoiceAlarms")
                values.Add(Me.VoiceAlarms)
            End If
            If Me.VoiceProvider IsNot Nothing Then
                names.Add("VoiceProvider")
                values.Add(Me.VoiceProvider)
            End If
            If Me.VoiceFromNumber IsNot Nothing Then
                names.Add("VoiceFromNumber")
                values.Add(Me.VoiceFromNumber)
            End If
            If Me.VoiceToNumber IsNot Nothing Then
                names.Add("VoiceToNumber")
                values.Add(Me.VoiceToNumber)
            End If

            If Me.UseTagValueForVoiceToNumber IsNot Nothing Then
                names.Add("UseTagValueForVoiceToNumber")
                values.Add(Me.UseTagValueForVoiceToNumber)
            End If

            If Me.TagForVoiceToNumber IsNot Nothing Then
                names.Add("TagForVoiceToNumber")
                values.Add(Me.TagForVoiceToNumber)
            End If


            If Me.VoiceAccountUsername IsNot Nothing Then
                names.Add("VoiceAccountUsername")
                values.Add(Me.VoiceAccountUsername)
            End If
            ' The API key is appended as a plain value when set.
            If Me.VoiceAccountAPIKey IsNot Nothing Then
                names.Add("VoiceAccountAPIKey")
                values.Add(Me.VoiceAccountAPIKey)
            End If
            ' VoiceLanguage and VoiceAccountSID are emitted here, right after the API key, even
            ' though they are declared after the webhook fields. This method, not the
            ' declarations, sets the output order.
            If Me.VoiceLanguage IsNot Nothing Then
                names.Add("VoiceLanguage")
                values.Add(Me.VoiceLanguage)
            End If

            If Me.VoiceAccountSID IsNot Nothing Then
                names.Add("VoiceAccountSID")
                values.Add(Me.VoiceAccountSID)
            End If

            ' The voice authentication token follows the SID, completing the voice credential
            ' entries.
            If Me.VoiceAuthenticationToken IsNot Nothing Then
                names.Add("VoiceAuthenticationToken")
                values.Add(Me.VoiceAuthenticationToken)
            End If
            If Me.VoiceResend IsNot Nothing Then
                names.Add("VoiceResend")
                values.Add(Me.VoiceResend)
            End If
            If Me.VoiceResendContinuously IsNot Nothing Then
                names.Add("VoiceResendContinuously")
                values.Add(Me.VoiceResendContinuously)
            End If
            If Me.VoiceResendToNumber IsNot Nothing Then
                names.Add("VoiceResendToNumber")
                values.Add(Me.VoiceResendToNumber)
            End If

            If Me.UseTagValueForVoiceResendToNumber IsNot Nothing Then
                names.Add("UseTagValueForVoiceResendToNumber")
                values.Add(Me.UseTagValueForVoiceResendToNumber)
            End If

            If Me.TagForVoiceResendToNumber IsNot Nothing Then
                names.Add("TagForVoiceResendToNumber")
                values.Add(Me.TagForVoiceResendToNumber)
            End If

            ' The voice resend filters follow the resend recipient entries.
            If Me.VoiceResendIncludeActiveAlarm IsNot Nothing Then
                names.Add("VoiceResendIncludeActiveAlarm")
                values.Add(Me.VoiceResendIncludeActiveAlarm)
            End If
            If Me.VoiceResendIncludeNotActiveAlarm IsNot Nothing Then
                names.Add("VoiceResendIncludeNotActiveAlarm")
                values.Add(Me.VoiceResendIncludeNotActiveAlarm)
            End If
            If Me.VoiceResendIncludeActiveAckedAlarm IsNot Nothing Then
                names.Add("VoiceResendIncludeActiveAckedAlarm")
                values.Add(Me.VoiceResendIncludeActiveAckedAlarm)
            End If
            If Me.VoiceResendIncludeNotActiveAckedAlarm IsNot Nothing Then
                names.Add("VoiceResendIncludeNotActiveAckedAlarm")
                values.Add(Me.VoiceResendIncludeNotActiveAckedAlarm)
            End If
            If Me.VoiceResendTimeDelay IsNot Nothing Then
                names.Add("VoiceResendTimeDelay")
                values.Add(Me.VoiceResendTimeDelay)
            End If
            If Me.VoiceIncludeAlarmID IsNot Nothing Then
                names.Add("VoiceIncludeAlarmID")
                values.Add(Me.VoiceIncludeAlarmID)
            End If
            If Me.VoiceIncludeAlarmType IsNot Nothing Then
                names.Add("VoiceIncludeAlarmType")
                values.Add(Me.VoiceIncludeAlarmType)
            End If
            If Me.VoiceIncludeAlarmGroup IsNot Nothing Then
                names.Add("VoiceIncludeAlarmGroup")
                values.Add(Me.VoiceIncludeAlarmGroup)
            End If
            If Me.VoiceIncludeAlarmPriority IsNot Nothing Then
                names.Add("VoiceIncludeAlarmPriority")
                values.Add(Me.VoiceIncludeAlarmPriority)
            End If
            If Me.VoiceIncludeAlarmText IsNot Nothing Then
                names.Add("VoiceIncludeAlarmText")
                values.Add(Me.VoiceIncludeAlarmText)
            End If
            If Me.VoiceIncludeAlarmActiveStatus IsNot Nothing Then
                names.Add("VoiceIncludeAlarmActiveStatus")
                values.Add(Me.VoiceIncludeAlarmActiveStatus)
            End If
            If Me.VoiceIncludeAlarmAcknowledgedStatus IsNot Nothing Then
                names.Add("VoiceIncludeAlarmAcknowledgedStatus")
                values.Add(Me.VoiceIncludeAlarmAcknowledgedStatus)
            End If
            If Me.VoiceIncludeTimeDelay IsNot Nothing Then
                names.Add("VoiceIncludeTimeDelay")
                values.Add(Me.VoiceIncludeTimeDelay)
            End If
            If Me.VoiceIncludeAlarmValue IsNot Nothing Then
                names.Add("VoiceIncludeAlarmValue")
                values.Add(Me.VoiceIncludeAlarmValue)
            End If
            If Me.VoiceAlarmValueFormat IsNot Nothing Then
                names.Add("VoiceAlarmValueFormat")
                values.Add(Me.VoiceAlarmValueFormat)
            End If
            If Me.VoiceIncludeClearedValue IsNot Nothing Then
                names.Add("VoiceIncludeClearedValue")
                values.Add(Me.VoiceIncludeClearedValue)
            End If
            If Me.VoiceClearedValueFormat IsNot Nothing Then
                names.Add("VoiceClearedValueFormat")
                values.Add(Me.VoiceClearedValueFormat)
            End If

            ' The voice time flags and their format follow the cleared-value entries.
            If Me.VoiceIncludeAlarmTime IsNot Nothing Then
                names.Add("VoiceIncludeAlarmTime")
                values.Add(Me.VoiceIncludeAlarmTime)
            End If

            If Me.VoiceIncludeClearedTime IsNot Nothing Then
                names.Add("VoiceIncludeClearedTime")
                values.Add(Me.VoiceIncludeClearedTime)
            End If

            If Me.VoiceIncludeAcknowledgedTime IsNot Nothing Then
                names.Add("VoiceIncludeAcknowledgedTime")
                values.Add(Me.VoiceIncludeAcknowledgedTime)
            End If

            If Me.VoiceDateAndTimeFormat IsNot Nothing Then
                names.Add("VoiceDateAndTimeFormat")
                values.Add(Me.VoiceDateAndTimeFormat)
            End If

            If Me.VoiceIncludeAlarmLimit IsNot Nothing Then
                names.Add("VoiceIncludeAlarmLimit")
                values.Add(Me.VoiceIncludeAlarmLimit)
            End If

            If Me.VoiceAlarmLimitFormat IsNot Nothing Then
                names.Add("VoiceAlarmLimitFormat")
                values.Add(Me.VoiceAlarmLimitFormat)
            End If

            If Me.VoiceIncludeDocument IsNot Nothing Then
                names.Add("VoiceIncludeDocument")
                values.Add(Me.VoiceIncludeDocument)
            End If
            If Me.VoiceIncludeComment IsNot Nothing Then
                names.Add("VoiceIncludeComment")
                values.Add(Me.VoiceIncludeComment)
            End If

            ' The voice disable flag and its period are checked separately.
            If Me.VoiceDisableSendingMultipleVoice IsNot Nothing Then
                names.Add("VoiceDisableSendingMultipleVoice")
                values.Add(Me.VoiceDisableSendingMultipleVoice)
            End If

            If Me.VoiceDisableSendingTimePeriodMinutes IsNot Nothing Then
                names.Add("VoiceDisableSendingTimePeriodMinutes")
                values.Add(Me.VoiceDisableSendingTimePeriodMinutes)
            End If

            If Me.VoiceIncludeItemNames IsNot Nothing Then
                names.Add("VoiceIncludeItemNames")
                values.Add(Me.VoiceIncludeItemNames)
            End If

            If Me.VoiceDateOffset IsNot Nothing Then
                names.Add("VoiceDateOffset")
                values.Add(Me.VoiceDateOffset)
            End If
            'New Tags
            If Me.UseTagValueForActiveAlarms IsNot Nothing Then
                ' The tag output block begins. The recorded name is UseTagValueForActiveAlarms,
                ' although the JSON key is Enable_Tag_For_Active_Alarms.
                names.Add("UseTagValueForActiveAlarms")
                values.Add(Me.UseTagValueForActiveAlarms)
            End If

            If Me.TagForActiveAlarms IsNot Nothing Then
                names.Add("TagForActiveAlarms")
                values.Add(Me.TagForActiveAlarms)
            End If


            ' The per-state pairs are listed flag first, then tag name.
            If Me.UseTagValueForActiveNotAckedAlarms IsNot Nothing Then
                names.Add("UseTagValueForActiveNotAckedAlarms")
                values.Add(Me.UseTagValueForActiveNotAckedAlarms)
            End If

            If Me.TagForActiveNotAckedAlarms IsNot Nothing Then
                names.Add("TagForActiveNotAckedAlarms")
                values.Add(Me.TagForActiveNotAckedAlarms)
            End If


            If Me.UseTagValueForActiveAckedAlarms IsNot Nothing Then
                names.Add("UseTagValueForActiveAckedAlarms")
                values.Add(Me.UseTagValueForActiveAckedAlarms)
            End If

            If Me.TagForActiveAckedAlarms IsNot Nothing Then
                names.Add("TagForActiveAckedAlarms")
                values.Add(Me.TagForActiveAckedAlarms)
            End If


            If Me.UseTagValueForNotActiveNotAckedAlarms IsNot Nothing Then
                names.Add("UseTagValueForNotActiveNotAckedAlarms")
                values.Add(Me.UseTagValueForNotActiveNotAckedAlarms)
            End If

            If Me.TagForNotActiveNotAckedAlarms IsNot Nothing Then
                names.Add("TagForNotActiveNotAckedAlarms")
                values.Add(Me.TagForNotActiveNotAckedAlarms)
            End If


            If Me.UseTagValueForNotActiveAckedAlarms IsNot Nothing Then
                names.Add("UseTagValueForNotActiveAckedAlarms")
                values.Add(Me.UseTagValueForNotActiveAckedAlarms)
            End If

            If Me.TagForNotActiveAckedAlarms IsNot Nothing Then
                names.Add("TagForNotActiveAckedAlarms")
                values.Add(Me.TagForNotActiveAckedAlarms)
            End If


            ' The count pairs follow the five per-state pairs, in the same state order.
            If Me.UseTagValueForActiveAlarmsCount IsNot Nothing Then
                names.Add("UseTagValueForActiveAlarmsCount")
                values.Add(Me.UseTagValueForActiveAlarmsCount)
            End If

            If Me.TagForActiveAlarmsCount IsNot Nothing Then
                names.Add("TagForActiveAlarmsCount")
                values.Add(Me.TagForActiveAlarmsCount)
            End If


            If Me.UseTagValueForActiveNotAckedAlarmsCount IsNot Nothing Then
                names.Add("UseTagValueForActiveNotAckedAlarmsCount")
                values.Add(Me.UseTagValueForActiveNotAckedAlarmsCount)
            End If

            If Me.TagForActiveNotAckedAlarmsCount IsNot Nothing Then
                names.Add("TagForActiveNotAckedAlarmsCount")
                values.Add(Me.TagForActiveNotAckedAlarmsCount)
            End If


            If Me.UseTagValueForActiveAckedAlarmsCount IsNot Nothing Then
                names.Add("UseTagValueForActiveAckedAlarmsCount")
                values.Add(Me.UseTagValueForActiveAckedAlarmsCount)
            End If

            If Me.TagForActiveAckedAlarmsCount IsNot Nothing Then
                names.Add("TagForActiveAckedAlarmsCount")
                values.Add(Me.TagForActiveAckedAlarmsCount)
            End If


            If Me.UseTagValueForNotActiveNotAckedAlarmsCount IsNot Nothing Then
                names.Add("UseTagValueForNotActiveNotAckedAlarmsCount")
                values.Add(Me.UseTagValueForNotActiveNotAckedAlarmsCount)
            End If

            If Me.TagForNotActiveNotAckedAlarmsCount IsNot Nothing Then
                names.Add("TagForNotActiveNotAckedAlarmsCount")
                values.Add(Me.TagForNotActiveNotAckedAlarmsCount)
            End If


            If Me.UseTagValueForNotActiveAckedAlarmsCount IsNot Nothing Then
                names.Add("UseTagValueForNotActiveAckedAlarmsCount")
                values.Add(Me.UseTagValueForNotActiveAckedAlarmsCount)
            End If

            If Me.TagForNotActiveAckedAlarmsCount IsNot Nothing Then
                names.Add("TagForNotActiveAckedAlarmsCount")
                values.Add(Me.TagForNotActiveAckedAlarmsCount)
            End If

            ' The in-period group is listed in declaration order: flag, tag, period, store flag,
            ' folder path.
            If Me.UseTagValueForNumberOfActiveAlarmsInPeriod IsNot Nothing Then
                names.Add("UseTagValueForNumberOfActiveAlarmsInPeriod")
                values.Add(Me.UseTagValueForNumberOfActiveAlarmsInPeriod)
            End If

            If Me.TagForNumberOfActiveAlarmsInPeriod IsNot Nothing Then
                names.Add("TagForNumberOfActiveAlarmsInPeriod")
                values.Add(Me.TagForNumberOfActiveAlarmsInPeriod)
            End If

            ' A boxed zero period passes and is listed.
            If Me.TimePeriodForNumberOfActiveAlarms IsNot Nothing Then
                names.Add("TimePeriodForNumberOfActiveAlarms")
                values.Add(Me.TimePeriodForNumberOfActiveAlarms)
            End If
            If Me.StoreNumberOfActiveAlarmsInPeriod IsNot Nothing Then
                names.Add("StoreNumberOfActiveAlarmsInPeriod")
                values.Add(Me.StoreNumberOfActiveAlarmsInPeriod)
            End If

            If Me.FolderPathForNumberOfActiveAlarmsInPeriod IsNot Nothing Then
                names.Add("FolderPathForNumberOfActiveAlarmsInPeriod")
                values.Add(Me.FolderPathForNumberOfActiveAlarmsInPeriod)
            End If

            ' The still-active group follows the in-period group.
            If Me.UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod IsNot Nothing Then
                names.Add("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod")
                values.Add(Me.UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod)
            End If

            If Me.TagForNumberOfAlarmsStillActiveMoreThanPeriod IsNot Nothing Then
                names.Add("TagForNumberOfAlarmsStillActiveMoreThanPeriod")
                values.Add(Me.TagForNumberOfAlarmsStillActiveMoreThanPeriod)
            End If

            If Me.TimePeriodForNumberOfAlarmsStillActive IsNot Nothing Then
                names.Add("TimePeriodForNumberOfAlarmsStillActive")
                values.Add(Me.TimePeriodForNumberOfAlarmsStillActive)
            End If

            ' The webhook entries come last, after TimePeriodForNumberOfAlarmsStillActive. When
            ' all five webhook fields are set, they fill the final five positions of both arrays.
            If Me.WebhookAlarms IsNot Nothing Then
                names.Add("WebhookAlarms")
                values.Add(Me.WebhookAlarms)
            End If

            If Me.WebhookTitle IsNot Nothing Then
                names.Add("WebhookTitle")
                values.Add(Me.WebhookTitle)
            End If

            ' If the JSON held an array here, the value added is the JArray Json.NET created for
            ' this untyped field.
            If Me.WebhookEndpoints IsNot Nothing Then
                names.Add("WebhookEndpoints")
                values.Add(Me.WebhookEndpoints)
            End If

            If Me.WebhookDisableSendingMultiple IsNot Nothing Then
                names.Add("WebhookDisableSendingMultiple")
                values.Add(Me.WebhookDisableSendingMultiple)
            End If
            If Me.WebhookDisableSendingTimePeriodMinutes IsNot Nothing Then
                names.Add("WebhookDisableSendingTimePeriodMinutes")
                values.Add(Me.WebhookDisableSendingTimePeriodMinutes)
            End If
            ' The result is a two-element Object array. Element 0 is a String() and element 1 an
            ' Object() of the same length, so callers must cast each element. For example, with
            ' only Name = "Tank" and EMailAlarms = True set, the result is {{"Name",
            ' "EMailAlarms"}, {"Tank", True}}. With nothing set, both arrays have length 0 rather
            ' than being Nothing.
            Return {names.ToArray, values.ToArray}
        End Function
    End Class
End Namespace
