' Turns a single named setting, given as a string key and an untyped value, into a typed property
' on a ClassAlarmNotification that the caller owns. One Select Case sends the key to its property,
' and Visual Basic CType conversions turn the value into a Boolean, Integer, Double, String or
' String(), so loosely typed input such as numbers or text is accepted. The Version argument
' affects only the two list settings, which read an object array from version 2 on and a
' semicolon-delimited string before that. A few settings get extra shaping: provider and
' voice-language names map to enum members, from-numbers lose dashes and spaces, and webhook
' endpoints given as JSON tokens become text.
Partial Friend Class OASAlarmNotification

        ''' <summary>
        ''' Applies one setting, chosen by ParameterType, to the notification passed in. The result
        ''' is True only when the "Name" parameter carries a name different from the current one.
        ''' Every other parameter returns False even when it changed a value, so the result cannot
        ''' be used to detect edits in general. An unknown ParameterType also returns False and
        ''' leaves the notification untouched. A value that fails to convert is logged when error
        ''' logging is on and is never rethrown to the caller.
        ''' </summary>
        Private Shared Function SetAlarmNotification_Parameter_Value(ByVal ParameterType As String, ByVal Value As Object, ByRef AlarmNotification As ClassAlarmNotification, ByVal Version As Integer) As Boolean

            ' Two nested handlers give two separate log prefixes. The inner one names the
            ' parameter that failed, and the outer one reports a main exception with no parameter
            ' name.
            Try

                ' Only the "Name" case sets this flag. For every other parameter it stays False,
                ' including when that case throws.
                Dim bModified As Boolean = False
                ' Only the NetworkNodes case uses this variable.
                Dim Values As String()

                ' Everything from dispatching on the key to assigning the property runs inside
                ' this block. An exception raised by a property setter is therefore logged the
                ' same way as a conversion failure.
                Try

                    ' Case labels are tested from top to bottom, and the first matching label
                    ' wins. Labels are compared under the file's Option Compare setting. Under
                    ' binary comparison the key must match exactly, including case, so
                    ' "emailalarms" selects nothing and falls to Case Else.
                    Select Case ParameterType

                        ' Name is the only setting that is compared with its current value before
                        ' it is assigned. That comparison is how the caller learns that a rename
                        ' happened.
                        Case "Name"

                            ' VB string comparison treats Nothing and "" as equal. Renaming from
                            ' Nothing to "", or back, therefore does not count as a change,
                            ' although the new value is still assigned below.
                            If CType(Value, String) <> AlarmNotification.Name Then
                                ' This is the only statement that can make the function return
                                ' True.
                                bModified = True
                            End If

                            ' The name is assigned even when it is unchanged, so the setter always
                            ' runs.
                            AlarmNotification.Name = CType(Value, String)

                        ' NetworkNodes ends up either holding a String() or unchanged. Each branch
                        ' below reshapes Value, and then one shared cast after the If performs the
                        ' assignment.
                        Case "NetworkNodes"

                            ' From Version 2 on, lists arrive as object arrays. Before Version 2,
                            ' a list could arrive as a single semicolon-separated string. The
                            ' other branch keeps accepting that older form.
                            If Version >= 2 Then

                                ' With no value, the node list defaults to one entry, "localhost",
                                ' so a Version 2 caller never ends up with an empty node list.
                                If Value Is Nothing Then
                                    ' An array literal assigned to an Object takes its inferred
                                    ' element type, so Value becomes a one-element String() and
                                    ' the final CType to String() succeeds.
                                    Value = {"localhost"}
                                Else
                                    ' This assignment relies on late binding. A String() is also
                                    ' accepted here through array covariance. A value that is not
                                    ' an array throws InvalidCastException, and NetworkNodes keeps
                                    ' its previous list.
                                    Dim StringList As Object() = Value
                                    ' The bound is the upper index, so a source of 3 elements
                                    ' gives indexes 0 to 2. A source of 0 elements gives an upper
                                    ' bound of -1, which is a valid empty array.
                                    Values = New String(StringList.GetLength(0) - 1) {}
                                    ' CopyTo casts each element to String. A non-string element
                                    ' makes the copy throw. Values is a new array, so the stored
                                    ' list is not affected when that happens.
                                    StringList.CopyTo(Values, 0)

                                    ' An empty list is treated like a missing one: {} becomes
                                    ' {"localhost"}. This keeps the same rule as the Nothing case
                                    ' above.
                                    If Values.GetLength(0) = 0 Then
                                        ' ReDim without Preserve allocates a new array with upper
                                        ' bound 0, which gives exactly one slot. The empty array
                                        ' is discarded.
                                        ReDim Values(0)
                                        ' After this line, an empty input list such as {} is
                                        ' stored as {"localhost"}, the same result as a missing
                                        ' value.
                                        Values(0) = "localhost"
                                    End If

                                    ' Value is reassigned so that the shared cast after the If
                                    ' sees this cleaned String() and not the caller's Object
                                    ' array.
                                    Value = Values

                                End If

                            Else

                                ' Before Version 2, "NodeA;NodeB" becomes {"NodeA", "NodeB"}.
                                ' Empty pieces are kept, so "A;;B" gives three entries, and ""
                                ' gives one empty entry rather than "localhost". A value that is
                                ' already a String() passes through unchanged. A Nothing value
                                ' makes GetType throw, and the list is left as it was.
                                If (Value.GetType Is GetType(String)) Then
                                    ' Pieces are not trimmed. For example, "A; B" gives {"A", "
                                    ' B"} with a leading space, and a string with no semicolon,
                                    ' such as "NodeA", gives the single-entry list {"NodeA"}.
                                    Value = CType(Value, String).Split(";")
                                End If

                            End If

                            ' Anything other than a String() at this point throws
                            ' InvalidCastException. The inner handler then logs it.
                            AlarmNotification.NetworkNodes = CType(Value, String())

                        Case "IncludeActiveAlarm"

                            ' VB Boolean conversion accepts a Boolean, a number (any nonzero value
                            ' is True), or the text "True" or "False". A Nothing value gives False
                            ' without an error. Any other text throws and leaves the flag
                            ' unchanged. The same rule applies to every Boolean setting below.
                            AlarmNotification.IncludeActiveAlarm = CType(Value, Boolean)

                        ' This flag is set independently of IncludeActiveAlarm. A call changes
                        ' only this one flag, and nothing here stops the active and not-active
                        ' flags from both being False.
                        Case "IncludeNotActiveAlarm"

                            AlarmNotification.IncludeNotActiveAlarm = CType(Value, Boolean)

                        ' The acknowledged pair follows the same pattern. Each key touches exactly
                        ' one of the four active and acknowledged flags.
                        Case "IncludeActiveAckedAlarm"

                            AlarmNotification.IncludeActiveAckedAlarm = CType(Value, Boolean)

                        Case "IncludeNotActiveAckedAlarm"

                            AlarmNotification.IncludeNotActiveAckedAlarm = CType(Value, Boolean)

                        ' System, OPC and TagClient are three separate keys. Passing one of them
                        ' does not reset the other two, so each must be sent in its own call.
                        Case "IncludeSystemAlarm"

                            AlarmNotification.IncludeSystemAlarm = CType(Value, Boolean)

                        Case "IncludeOPCAlarm"

                            AlarmNotification.IncludeOPCAlarm = CType(Value, Boolean)

                        Case "IncludeTagClientAlarm"

                            AlarmNotification.IncludeTagClientAlarm = CType(Value, Boolean)

                        ' Each flag from HighHigh down to ROC is converted on its own. A caller
                        ' enables a combination of them with one call per key.
                        Case "IncludeHighHighAlarm"

                            AlarmNotification.IncludeHighHighAlarm = CType(Value, Boolean)

                        Case "IncludeHighAlarm"

                            AlarmNotification.IncludeHighAlarm = CType(Value, Boolean)

                        Case "IncludeLowAlarm"

                            AlarmNotification.IncludeLowAlarm = CType(Value, Boolean)

                        Case "IncludeLowLowAlarm"

                            AlarmNotification.IncludeLowLowAlarm = CType(Value, Boolean)

                        Case "IncludeDigitalAlarm"

                            AlarmNotification.IncludeDigitalAlarm = CType(Value, Boolean)

                        Case "IncludeROCAlarm"

                            AlarmNotification.IncludeROCAlarm = CType(Value, Boolean)

                        ' The two event flags, IncludeTagEvents and IncludeOperatorEvents, follow
                        ' the same one-key, one-flag pattern as the alarm-type flags above.
                        Case "IncludeTagEvents"

                            AlarmNotification.IncludeTagEvents = CType(Value, Boolean)

                        Case "IncludeOperatorEvents"

                            AlarmNotification.IncludeOperatorEvents = CType(Value, Boolean)

                        Case "MinPriority"

                            ' VB Integer conversion rounds a Double to the nearest even integer on
                            ' a tie, so 2.5 gives 2 and 3.5 gives 4. The text "7" gives 7, and a
                            ' Nothing value gives 0.
                            AlarmNotification.MinPriority = CType(Value, Integer)

                        ' MaxPriority gets the same Integer conversion as MinPriority. No ordering
                        ' check is made between the two, so a caller who sends Min 500 and then
                        ' Max 100 ends up storing exactly those values.
                        Case "MaxPriority"

                            AlarmNotification.MaxPriority = CType(Value, Integer)

                        Case "AlarmGroups"

                            If Version >= 2 Then

                                ' Unlike NetworkNodes, a missing group list becomes empty rather
                                ' than getting a default entry. An empty list is stored as empty.
                                If Value Is Nothing Then
                                    ' Array.Empty returns a shared zero-length String() instance.
                                    ' Its type already matches, so the cast at the end of the case
                                    ' succeeds without allocating anything.
                                    Value = System.Array.Empty(Of String)()
                                Else
                                    ' This is the same late-bound conversion as for NetworkNodes.
                                    ' A value that is not an array throws InvalidCastException,
                                    ' and AlarmGroups keeps its earlier list.
                                    Dim StringList As Object() = Value
                                    ' A source with 3 elements gives upper bound 2, and a source
                                    ' with 0 elements gives upper bound -1, which is an empty
                                    ' array.
                                    Dim NewList As String() = New String(StringList.GetLength(0) - 1) {}
                                    ' The copy goes into a new array, so later changes to the
                                    ' caller's Object array do not reach the stored groups. A
                                    ' non-string element makes CopyTo throw before anything is
                                    ' stored.
                                    StringList.CopyTo(NewList, 0)
                                    ' Value now holds a String(), which the shared cast below
                                    ' requires.
                                    Value = NewList
                                End If

                            Else

                                ' The same older semicolon form as NetworkNodes. For example,
                                ' "G1;G2" becomes {"G1", "G2"}. A Nothing value throws here and
                                ' leaves AlarmGroups unchanged.
                                If (Value.GetType Is GetType(String)) Then
                                    ' No trimming or empty-entry removal is done. "G1; G2" keeps "
                                    ' G2" with its space, and an empty string gives a single empty
                                    ' group.
                                    Value = CType(Value, String).Split(";")
                                End If

                            End If

                            ' A call with Version 2 or later always arrives here with a String().
                            ' An older call may pass through any non-string value it was given,
                            ' and this cast either accepts that value or throws.
                            AlarmNotification.AlarmGroups = CType(Value, String())

                        ' This is a plain Boolean conversion. The Boolean rule described at
                        ' IncludeActiveAlarm applies here.
                        Case "NotificationActive"

                            AlarmNotification.NotificationActive = CType(Value, Boolean)

                        ' Only the flag is stored here. The tag name it works with is set through
                        ' its own key, TagForActivateNotification.
                        Case "UseTagValueToActivateNotification"

                            AlarmNotification.UseTagValueToActivateNotification = CType(Value, Boolean)

                        Case "TagForActivateNotification"

                            ' VB String conversion turns a number such as 5 into "5". A Nothing
                            ' value stays Nothing, and no trimming or validation is applied here.
                            AlarmNotification.TagForActivateNotification = CType(Value, String)

                        ' The single-line Case form behaves the same as the multi-line cases. Each
                        ' of these webhook keys converts the value and assigns it in one
                        ' statement.
                        Case "WebhookAlarms" : AlarmNotification.WebhookAlarms = CType(Value, Boolean)
                        ' The title is stored as given. Nothing is trimmed and no length is
                        ' checked.
                        Case "WebhookTitle" : AlarmNotification.WebhookTitle = CType(Value, String)
                        ' A JSON token is written back out as compact JSON text, with brackets and
                        ' quotes kept. For example, an array token holding "a" and "b" is stored
                        ' as ["a","b"] with no spaces. Any other value goes through the ordinary
                        ' String conversion.
                        Case "WebhookEndpoints" : AlarmNotification.WebhookEndpoints = If(TypeOf Value Is Newtonsoft.Json.Linq.JToken, CType(Value, Newtonsoft.Json.Linq.JToken).ToString(Newtonsoft.Json.Formatting.None), CType(Value, String))
                        Case "WebhookDisableSendingMultiple" : AlarmNotification.WebhookDisableSendingMultiple = CType(Value, Boolean)
                        ' This is the same Integer conversion as MinPriority, so a Double tie
                        ' rounds to the even integer, and text that is not a number throws and
                        ' leaves the period unchanged.
                        Case "WebhookDisableSendingTimePeriodMinutes" : AlarmNotification.WebhookDisableSendingTimePeriodMinutes = CType(Value, Integer)
                        Case "WebhookResend" : AlarmNotification.WebhookResend = CType(Value, Boolean)
                        Case "WebhookResendContinuously" : AlarmNotification.WebhookResendContinuously = CType(Value, Boolean)
                        ' This converts to Double. Text is parsed with the current culture, as
                        ' described at TimePeriodForNumberOfActiveAlarms.
                        Case "WebhookResendTimeDelay" : AlarmNotification.WebhookResendTimeDelay = CType(Value, Double)
                        Case "WebhookEnableAcknowledge" : AlarmNotification.WebhookEnableAcknowledge = CType(Value, Boolean)
                        ' The URL is stored as text. Its format is not checked here.
                        Case "WebhookAckBaseUrl" : AlarmNotification.WebhookAckBaseUrl = CType(Value, String)

                        ' This is the master Boolean for e-mail. The other e-mail keys below can
                        ' still be set while it is False.
                        Case "EMailAlarms"

                            AlarmNotification.EMailAlarms = CType(Value, Boolean)

                        Case "EMailFromAddress"

                            ' Addresses are stored exactly as received. No format check or
                            ' trimming happens at this point.
                            AlarmNotification.EMailFromAddress = CType(Value, String)

                        Case "EMailToAddress"

                            ' A value that is not a string, such as a number, becomes its text
                            ' form through VB String conversion. A Nothing value stores Nothing.
                            AlarmNotification.EMailToAddress = CType(Value, String)

                        ' The tag-value switch and the tag name are separate keys. Setting one
                        ' leaves the other as it was.
                        Case "UseTagValueForEMailToAddress"

                            AlarmNotification.UseTagValueForEMailToAddress = CType(Value, Boolean)

                        Case "TagForEMailToAddress"

                            AlarmNotification.TagForEMailToAddress = CType(Value, String)

                        Case "EMailOutgoingMailServer"

                            ' The server name is stored as given. The port is a separate key,
                            ' EMailOutgoingPortNumber.
                            AlarmNotification.EMailOutgoingMailServer = CType(Value, String)

                        ' Only the flag is stored here. The user name and password arrive through
                        ' their own keys.
                        Case "EMailUseCredentials"

                            AlarmNotification.EMailUseCredentials = CType(Value, Boolean)

                        Case "EMailOutgoingPortNumber"

                            ' A value beyond the Integer range, such as 3000000000, throws
                            ' OverflowException, so the port keeps its previous value.
                            AlarmNotification.EMailOutgoingPortNumber = CType(Value, Integer)

                        Case "EMailUsername"

                            AlarmNotification.EMailUsername = CType(Value, String)

                        Case "EMailPassword"

                            ' The password is stored as received. Nothing is encoded or trimmed
                            ' here.
                            AlarmNotification.EMailPassword = CType(Value, String)

                        ' This label is spelled "EmailSubject" with a lowercase m, unlike most
                        ' e-mail keys. Under binary comparison, a caller sending "EMailSubject"
                        ' does not reach this case.
                        Case "EmailSubject"

                            AlarmNotification.EmailSubject = CType(Value, String)

                        ' This flag is stored separately from EmailSubject. Setting it does not
                        ' clear the stored subject text.
                        Case "EMailSubjectFromAlarmMessage"

                            AlarmNotification.EMailSubjectFromAlarmMessage = CType(Value, Boolean)

                        Case "EMailIncludeAlarmID"

                            AlarmNotification.EMailIncludeAlarmID = CType(Value, Boolean)

                        Case "EMailIncludeAlarmType"

                            AlarmNotification.EMailIncludeAlarmType = CType(Value, Boolean)

                        Case "EMailIncludeAlarmGroup"

                            AlarmNotification.EMailIncludeAlarmGroup = CType(Value, Boolean)

                        Case "EMailIncludeAlarmPriority"

                            AlarmNotification.EMailIncludeAlarmPriority = CType(Value, Boolean)

                        Case "EMailIncludeAlarmText"

                            AlarmNotification.EMailIncludeAlarmText = CType(Value, Boolean)

                        Case "EMailIncludeAlarmActiveStatus"

                            AlarmNotification.EMailIncludeAlarmActiveStatus = CType(Value, Boolean)

                        Case "EMailIncludeAlarmAcknowledgedStatus"

                            AlarmNotification.EMailIncludeAlarmAcknowledgedStatus = CType(Value, Boolean)

                        Case "EMailIncludeTimeDelay"

                            AlarmNotification.EMailIncludeTimeDelay = CType(Value, Boolean)

                        Case "EMailIncludeAlarmValue"

                            AlarmNotification.EMailIncludeAlarmValue = CType(Value, Boolean)

                        ' Format strings are stored verbatim. Whether a string is a valid format
                        ' is not checked here.
                        Case "EMailAlarmValueFormat"

                            AlarmNotification.EMailAlarmValueFormat = CType(Value, String)

                        Case "EMailIncludeClearedValue"

                            AlarmNotification.EMailIncludeClearedValue = CType(Value, Boolean)

                        Case "EMailClearedValueFormat"

                            AlarmNotification.EMailClearedValueFormat = CType(Value, String)

                        Case "EMailIncludeAlarmTime"

                            AlarmNotification.EMailIncludeAlarmTime = CType(Value, Boolean)

                        Case "EMailIncludeClearedTime"

                            AlarmNotification.EMailIncludeClearedTime = CType(Value, Boolean)

                        Case "EMailIncludeAcknowledgedTime"

                            AlarmNotification.EMailIncludeAcknowledgedTime = CType(Value, Boolean)

                        ' This date and time format is stored as text with no validation, the same
                        ' as the value formats above.
                        Case "EMailDateAndTimeFormat"

                            AlarmNotification.EMailDateAndTimeFormat = CType(Value, String)

                        Case "EMailDisableSendingMultipleEMails"

                            AlarmNotification.EMailDisableSendingMultipleEMails = CType(Value, Boolean)

                        ' The minutes value goes through Integer conversion. Negative numbers and
                        ' 0 are accepted as they are.
                        Case "EMailDisableSendingTimePeriodMinutes"

                            AlarmNotification.EMailDisableSendingTimePeriodMinutes = CType(Value, Integer)

                        Case "EMailIncludeAlarmLimit"

                            AlarmNotification.EMailIncludeAlarmLimit = CType(Value, Boolean)

                        Case "EMailAlarmLimitFormat"

                            AlarmNotification.EMailAlarmLimitFormat = CType(Value, String)

                        Case "EMailIncludeDocument"

                            AlarmNotification.EMailIncludeDocument = CType(Value, Boolean)

                        Case "EMailIncludeComment"

                            AlarmNotification.EMailIncludeComment = CType(Value, Boolean)

                        Case "EMailIncludeItemNames"

                            AlarmNotification.EMailIncludeItemNames = CType(Value, Boolean)

                        ' The tag-value switches and tag names from here on come in pairs. Each
                        ' key of a pair sets only its own half.
                        Case "UseTagValueForActiveAlarms"

                            AlarmNotification.UseTagValueForActiveAlarms = CType(Value, Boolean)

                        Case "TagForActiveAlarms"

                            AlarmNotification.TagForActiveAlarms = CType(Value, String)

                        Case "UseTagValueForActiveNotAckedAlarms"

                            AlarmNotification.UseTagValueForActiveNotAckedAlarms = CType(Value, Boolean)

                        Case "TagForActiveNotAckedAlarms"

                            AlarmNotification.TagForActiveNotAckedAlarms = CType(Value, String)

                        Case "UseTagValueForActiveAckedAlarms"

                            AlarmNotification.UseTagValueForActiveAckedAlarms = CType(Value, Boolean)

                        Case "TagForActiveAckedAlarms"

                            AlarmNotification.TagForActiveAckedAlarms = CType(Value, String)

                        Case "UseTagValueForNotActiveNotAckedAlarms"

                            AlarmNotification.UseTagValueForNotActiveNotAckedAlarms = CType(Value, Boolean)

                        Case "TagForNotActiveNotAckedAlarms"

                            AlarmNotification.TagForNotActiveNotAckedAlarms = CType(Value, String)

                        Case "UseTagValueForNotActiveAckedAlarms"

                            AlarmNotification.UseTagValueForNotActiveAckedAlarms = CType(Value, Boolean)

                        Case "TagForNotActiveAckedAlarms"

                            AlarmNotification.TagForNotActiveAckedAlarms = CType(Value, String)

                        ' The count pairs follow the same switch and tag pattern as the alarm-list
                        ' pairs above.
                        Case "UseTagValueForActiveAlarmsCount"

                            AlarmNotification.UseTagValueForActiveAlarmsCount = CType(Value, Boolean)

                        Case "TagForActiveAlarmsCount"

                            AlarmNotification.TagForActiveAlarmsCount = CType(Value, String)

                        Case "UseTagValueForActiveNotAckedAlarmsCount"

                            AlarmNotification.UseTagValueForActiveNotAckedAlarmsCount = CType(Value, Boolean)

                        Case "TagForActiveNotAckedAlarmsCount"

                            AlarmNotification.TagForActiveNotAckedAlarmsCount = CType(Value, String)

                        Case "UseTagValueForActiveAckedAlarmsCount"

                            AlarmNotification.UseTagValueForActiveAckedAlarmsCount = CType(Value, Boolean)

                        Case "TagForActiveAckedAlarmsCount"

                            AlarmNotification.TagForActiveAckedAlarmsCount = CType(Value, String)

                        Case "UseTagValueForNotActiveNotAckedAlarmsCount"

                            AlarmNotification.UseTagValueForNotActiveNotAckedAlarmsCount = CType(Value, Boolean)

                        Case "TagForNotActiveNotAckedAlarmsCount"

                            AlarmNotification.TagForNotActiveNotAckedAlarmsCount = CType(Value, String)

                        Case "UseTagValueForNotActiveAckedAlarmsCount"

                            AlarmNotification.UseTagValueForNotActiveAckedAlarmsCount = CType(Value, Boolean)

                        Case "TagForNotActiveAckedAlarmsCount"

                            AlarmNotification.TagForNotActiveAckedAlarmsCount = CType(Value, String)

                        ' This pair works with TimePeriodForNumberOfActiveAlarms below, but each
                        ' of the three is set by a separate call.
                        Case "UseTagValueForNumberOfActiveAlarmsInPeriod"

                            AlarmNotification.UseTagValueForNumberOfActiveAlarmsInPeriod = CType(Value, Boolean)

                        Case "TagForNumberOfActiveAlarmsInPeriod"

                            AlarmNotification.TagForNumberOfActiveAlarmsInPeriod = CType(Value, String)

                        Case "TimePeriodForNumberOfActiveAlarms"

                            ' Text is parsed as a Double with the current culture. On a
                            ' comma-decimal culture "1,5" gives 1.5, while "1.5" is read
                            ' differently or fails. A Nothing value gives 0.
                            AlarmNotification.TimePeriodForNumberOfActiveAlarms = CType(Value, Double)

                        Case "StoreNumberOfActiveAlarmsInPeriod"

                            AlarmNotification.StoreNumberOfActiveAlarmsInPeriod = CType(Value, Boolean)

                        ' The folder path is stored as text. No check is made here that the folder
                        ' exists.
                        Case "FolderPathForNumberOfActiveAlarmsInPeriod"

                            AlarmNotification.FolderPathForNumberOfActiveAlarmsInPeriod = CType(Value, String)

                        ' The CC address is stored as given, the same as EMailToAddress.
                        Case "EMailCCAddress"

                            AlarmNotification.EMailCCAddress = CType(Value, String)

                        Case "UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod"

                            AlarmNotification.UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod = CType(Value, Boolean)

                        Case "TagForNumberOfAlarmsStillActiveMoreThanPeriod"

                            AlarmNotification.TagForNumberOfAlarmsStillActiveMoreThanPeriod = CType(Value, String)

                        ' This uses the same culture-dependent Double conversion as
                        ' TimePeriodForNumberOfActiveAlarms.
                        Case "TimePeriodForNumberOfAlarmsStillActive"

                            AlarmNotification.TimePeriodForNumberOfAlarmsStillActive = CType(Value, Double)

                        ' The offset is converted to Integer. A negative value such as -2 is
                        ' accepted as it is.
                        Case "EMailDateOffset"

                            AlarmNotification.EMailDateOffset = CType(Value, Integer)

                        Case "EMailSSL"

                            AlarmNotification.EMailSSL = CType(Value, Boolean)

                        ' This label is spelled "EmailSSL3", while the key above is spelled
                        ' "EMailSSL". Under binary comparison, callers must use these exact
                        ' casings.
                        Case "EmailSSL3"

                            AlarmNotification.EmailSSL3 = CType(Value, Boolean)

                        ' Each protocol flag is a separate key. Nothing here keeps the SSL and TLS
                        ' flags mutually exclusive or consistent with one another.
                        Case "EmailTLS"

                            AlarmNotification.EmailTLS = CType(Value, Boolean)

                        Case "EmailTLS11"

                            AlarmNotification.EmailTLS11 = CType(Value, Boolean)

                        Case "EmailTLS12"

                            AlarmNotification.EmailTLS12 = CType(Value, Boolean)

                        ' This is a Boolean conversion only. How the alternate connection is used
                        ' is decided elsewhere.
                        Case "AlternateMailConnection"

                            AlarmNotification.AlternateMailConnection = CType(Value, Boolean)

                        ' The two resend flags are stored independently. EMailResendContinuously
                        ' can be True while EMailResend is False.
                        Case "EMailResend"

                            AlarmNotification.EMailResend = CType(Value, Boolean)

                        Case "EMailResendContinuously"

                            AlarmNotification.EMailResendContinuously = CType(Value, Boolean)

                        ' This key and its tag pair below mirror the main recipient settings, with
                        ' their own switch and tag name.
                        Case "EMailResendToAddress"

                            AlarmNotification.EMailResendToAddress = CType(Value, String)

                        Case "UseTagValueForEMailResendToAddress"

                            AlarmNotification.UseTagValueForEMailResendToAddress = CType(Value, Boolean)

                        Case "TagForEMailResendToAddress"

                            AlarmNotification.TagForEMailResendToAddress = CType(Value, String)

                        ' The four resend filter flags are separate from the Include flags at the
                        ' top. Changing one group does not touch the other.
                        Case "ResendIncludeActiveAlarm"

                            AlarmNotification.ResendIncludeActiveAlarm = CType(Value, Boolean)

                        Case "ResendIncludeNotActiveAlarm"

                            AlarmNotification.ResendIncludeNotActiveAlarm = CType(Value, Boolean)

                        Case "ResendIncludeActiveAckedAlarm"

                            AlarmNotification.ResendIncludeActiveAckedAlarm = CType(Value, Boolean)

                        Case "ResendIncludeNotActiveAckedAlarm"

                            AlarmNotification.ResendIncludeNotActiveAckedAlarm = CType(Value, Boolean)

                        ' The delay is converted to Double with the current culture.
                        Case "ResendTimeDelay"

                            AlarmNotification.ResendTimeDelay = CType(Value, Double)

                        Case "EMailEnableAcknowledge"

                            AlarmNotification.EMailEnableAcknowledge = CType(Value, Boolean)

                        ' The incoming server settings are stored independently of the outgoing
                        ' server settings.
                        Case "EMailIncomingMailServer"

                            AlarmNotification.EMailIncomingMailServer = CType(Value, String)

                        ' This uses the same Integer conversion as the outgoing port, so
                        ' 3000000000 overflows, throws, and leaves the stored port unchanged.
                        Case "EMailIncomingPortNumber"

                            AlarmNotification.EMailIncomingPortNumber = CType(Value, Integer)

                        Case "EMailIncomingUsername"

                            AlarmNotification.EMailIncomingUsername = CType(Value, String)

                        Case "EMailIncomingPassword"

                            AlarmNotification.EMailIncomingPassword = CType(Value, String)

                        ' The required response text is stored as given. No trimming is applied
                        ' here.
                        Case "EMailRequiredResponseToAcknowledge"

                            AlarmNotification.EMailRequiredResponseToAcknowledge = CType(Value, String)

                        Case "EMailAcknowledgeSecurityUserName"

                            AlarmNotification.EMailAcknowledgeSecurityUserName = CType(Value, String)

                        Case "EMailAcknowledgeSecurityPassword"

                            AlarmNotification.EMailAcknowledgeSecurityPassword = CType(Value, String)

                        ' This is the master Boolean for SMS. The SMS keys below are accepted
                        ' whatever its value.
                        Case "SMSAlarms"

                            AlarmNotification.SMSAlarms = CType(Value, Boolean)

                        Case "SMSProvider"

                            ' Only the two names listed are mapped. Any other text leaves
                            ' SMSProvider unchanged without an error. A Nothing value makes
                            ' ToString throw, which the inner handler logs.
                            Select Case Value.ToString

                                ' Matching is by string equality on Value.ToString, so a number or
                                ' an enum value whose text matches one of the two names also
                                ' works.
                                Case "Twilio" : AlarmNotification.SMSProvider = ClassOASProperties.NotificationProviderTypes.Twilio
                                Case "ClickSend" : AlarmNotification.SMSProvider = ClassOASProperties.NotificationProviderTypes.ClickSend

                            End Select

                        Case "SMSFromNumber"

                            Dim SMSNumber As String = CType(Value, String)
                            ' Only dashes and spaces are removed. For example, "12-34 56" becomes
                            ' "123456", while other characters such as parentheses or dots remain.
                            ' A Nothing value makes Replace throw, so the stored number stays as
                            ' it was. SMSToNumber, below, is stored exactly as given.
                            SMSNumber = SMSNumber.Replace("-", "").Replace(" ", "")
                            ' The stripped text is stored. An input of only dashes and spaces,
                            ' such as "- -", becomes "" and not Nothing.
                            AlarmNotification.SMSFromNumber = SMSNumber

                        Case "SMSToNumber"

                            AlarmNotification.SMSToNumber = CType(Value, String)

                        ' This switch and the tag name below select the recipient number from a
                        ' tag. They are stored independently of SMSToNumber.
                        Case "UseTagValueForSMSToNumber"

                            AlarmNotification.UseTagValueForSMSToNumber = CType(Value, Boolean)

                        Case "TagForSMSToNumber"

                            AlarmNotification.TagForSMSToNumber = CType(Value, String)

                        ' The account credentials are plain String conversions. Each key sets one
                        ' field.
                        Case "SMSAccountUsername"

                            AlarmNotification.SMSAccountUsername = CType(Value, String)

                        Case "SMSAccountAPIKey"

                            AlarmNotification.SMSAccountAPIKey = CType(Value, String)

                            ' Webhook Notifications

                        Case "WebhookAlarms"

                            AlarmNotification.WebhookAlarms = CType(Value, Boolean)

                        Case "WebhookTitle"

                            AlarmNotification.WebhookTitle = CType(Value, String)

                        Case "WebhookEndpoints"

                            AlarmNotification.WebhookEndpoints = CType(Value, String)

                        Case "WebhookDisableSendingMultiple"

                            AlarmNotification.WebhookDisableSendingMultiple = CType(Value, Boolean)

                        Case "WebhookDisableSendingTimePeriodMinutes"

                            AlarmNotification.WebhookDisableSendingTimePeriodMinutes = CType(Value, Integer)

                        Case "WebhookResend"

                            AlarmNotification.WebhookResend = CType(Value, Boolean)

                        Case "WebhookResendContinuously"

                            AlarmNotification.WebhookResendContinuously = CType(Value, Boolean)

                        Case "WebhookResendTimeDelay"

                            AlarmNotification.WebhookResendTimeDelay = CType(Value, Double)

                        Case "WebhookEnableAcknowledge"

                            AlarmNotification.WebhookEnableAcknowledge = CType(Value, Boolean)

                        Case "WebhookAckBaseUrl"

                            AlarmNotification.WebhookAckBaseUrl = CType(Value, String)

                        ' This is stored as text, like the other SMS account fields.
                        Case "SMSAccountSID"

                            AlarmNotification.SMSAccountSID = CType(Value, String)

                        Case "SMSAuthenticationToken"

                            AlarmNotification.SMSAuthenticationToken = CType(Value, String)

                        ' The SMS Include flags mirror the e-mail ones, but they are separate
                        ' properties. Setting an SMS flag does not change the matching e-mail
                        ' flag.
                        Case "SMSIncludeAlarmID"

                            AlarmNotification.SMSIncludeAlarmID = CType(Value, Boolean)

                        Case "SMSIncludeAlarmType"

                            AlarmNotification.SMSIncludeAlarmType = CType(Value, Boolean)

                        Case "SMSIncludeAlarmGroup"

                            AlarmNotification.SMSIncludeAlarmGroup = CType(Value, Boolean)

                        Case "SMSIncludeAlarmPriority"

                            AlarmNotification.SMSIncludeAlarmPriority = CType(Value, Boolean)

                        Case "SMSIncludeAlarmText"

                            AlarmNotification.SMSIncludeAlarmText = CType(Value, Boolean)

                        Case "SMSIncludeAlarmActiveStatus"

                            AlarmNotification.SMSIncludeAlarmActiveStatus = CType(Value, Boolean)

                        Case "SMSIncludeAlarmAcknowledgedStatus"

                            AlarmNotification.SMSIncludeAlarmAcknowledgedStatus = CType(Value, Boolean)

                        Case "SMSIncludeTimeDelay"

                            AlarmNotification.SMSIncludeTimeDelay = CType(Value, Boolean)

                        Case "SMSIncludeAlarmValue"

                            AlarmNotification.SMSIncludeAlarmValue = CType(Value, Boolean)

                        ' The SMS format strings are stored verbatim and are not validated here.
                        Case "SMSAlarmValueFormat"

                            AlarmNotification.SMSAlarmValueFormat = CType(Value, String)

                        Case "SMSIncludeClearedValue"

                            AlarmNotification.SMSIncludeClearedValue = CType(Value, Boolean)

                        Case "SMSClearedValueFormat"

                            AlarmNotification.SMSClearedValueFormat = CType(Value, String)

                        Case "SMSIncludeAlarmTime"

                            AlarmNotification.SMSIncludeAlarmTime = CType(Value, Boolean)

                        Case "SMSIncludeClearedTime"

                            AlarmNotification.SMSIncludeClearedTime = CType(Value, Boolean)

                        Case "SMSIncludeAcknowledgedTime"

                            AlarmNotification.SMSIncludeAcknowledgedTime = CType(Value, Boolean)

                        Case "SMSDateAndTimeFormat"

                            AlarmNotification.SMSDateAndTimeFormat = CType(Value, String)

                        Case "SMSIncludeAlarmLimit"

                            AlarmNotification.SMSIncludeAlarmLimit = CType(Value, Boolean)

                        Case "SMSAlarmLimitFormat"

                            AlarmNotification.SMSAlarmLimitFormat = CType(Value, String)

                        Case "SMSIncludeDocument"

                            AlarmNotification.SMSIncludeDocument = CType(Value, Boolean)

                        Case "SMSIncludeComment"

                            AlarmNotification.SMSIncludeComment = CType(Value, Boolean)

                        Case "SMSDisableSendingMultipleSMS"

                            AlarmNotification.SMSDisableSendingMultipleSMS = CType(Value, Boolean)

                        ' The minutes value goes through Integer conversion, with the same
                        ' rounding and overflow behavior as the other Integer keys.
                        Case "SMSDisableSendingTimePeriodMinutes"

                            AlarmNotification.SMSDisableSendingTimePeriodMinutes = CType(Value, Integer)

                        Case "SMSIncludeItemNames"

                            AlarmNotification.SMSIncludeItemNames = CType(Value, Boolean)

                        ' The SMS date offset is converted to Integer. Negative values are
                        ' accepted.
                        Case "SMSDateOffset"

                            AlarmNotification.SMSDateOffset = CType(Value, Integer)

                        ' The SMS resend flags are stored independently of the e-mail resend
                        ' flags.
                        Case "SMSResend"

                            AlarmNotification.SMSResend = CType(Value, Boolean)

                        Case "SMSResendContinuously"

                            AlarmNotification.SMSResendContinuously = CType(Value, Boolean)

                        ' The resend number is stored as given. Unlike SMSFromNumber, dashes and
                        ' spaces are kept.
                        Case "SMSResendToNumber"

                            AlarmNotification.SMSResendToNumber = CType(Value, String)

                        Case "UseTagValueForSMSResendToNumber"

                            AlarmNotification.UseTagValueForSMSResendToNumber = CType(Value, Boolean)

                        Case "TagForSMSResendToNumber"

                            AlarmNotification.TagForSMSResendToNumber = CType(Value, String)

                        ' The SMS resend filter flags are separate from both the main Include
                        ' flags and the e-mail resend flags.
                        Case "SMSResendIncludeActiveAlarm"

                            AlarmNotification.SMSResendIncludeActiveAlarm = CType(Value, Boolean)

                        Case "SMSResendIncludeNotActiveAlarm"

                            AlarmNotification.SMSResendIncludeNotActiveAlarm = CType(Value, Boolean)

                        Case "SMSResendIncludeActiveAckedAlarm"

                            AlarmNotification.SMSResendIncludeActiveAckedAlarm = CType(Value, Boolean)

                        Case "SMSResendIncludeNotActiveAckedAlarm"

                            AlarmNotification.SMSResendIncludeNotActiveAckedAlarm = CType(Value, Boolean)

                        ' The delay is converted to Double using the current culture.
                        Case "SMSResendTimeDelay"

                            AlarmNotification.SMSResendTimeDelay = CType(Value, Double)

                        ' This is the master Boolean for voice. The voice keys below are accepted
                        ' whatever its value.
                        Case "VoiceAlarms"

                            AlarmNotification.VoiceAlarms = CType(Value, Boolean)

                        Case "VoiceProvider"

                            ' Only the two names listed are mapped. Any other text leaves
                            ' VoiceProvider as it was, and a Nothing value throws and is logged.
                            Select Case Value.ToString

                                ' Matching works as for SMSProvider: the text of the value must
                                ' equal one of the two names.
                                Case "Twilio" : AlarmNotification.VoiceProvider = ClassOASProperties.NotificationProviderTypes.Twilio
                                Case "ClickSend" : AlarmNotification.VoiceProvider = ClassOASProperties.NotificationProviderTypes.ClickSend

                            End Select

                        Case "VoiceFromNumber"

                            Dim VoiceNumber As String = CType(Value, String)
                            ' The same stripping as SMSFromNumber: "12-34 56" becomes "123456". A
                            ' Nothing value throws and leaves VoiceFromNumber unchanged.
                            VoiceNumber = VoiceNumber.Replace("-", "").Replace(" ", "")
                            ' Only the cleaned number is stored. Whitespace other than a plain
                            ' space, such as a tab, is kept.
                            AlarmNotification.VoiceFromNumber = VoiceNumber

                        ' The number is stored exactly as given, with no stripping, unlike
                        ' VoiceFromNumber above.
                        Case "VoiceToNumber"

                            AlarmNotification.VoiceToNumber = CType(Value, String)

                        Case "UseTagValueForVoiceToNumber"

                            AlarmNotification.UseTagValueForVoiceToNumber = CType(Value, Boolean)

                        Case "TagForVoiceToNumber"

                            AlarmNotification.TagForVoiceToNumber = CType(Value, String)

                        ' The voice account fields are plain String conversions and are stored
                        ' separately from the SMS account fields.
                        Case "VoiceAccountUsername"

                            AlarmNotification.VoiceAccountUsername = CType(Value, String)

                        Case "VoiceAccountAPIKey"

                            AlarmNotification.VoiceAccountAPIKey = CType(Value, String)

                        Case "VoiceLanguage"

                            ' The text must match one of the listed language names to take effect.
                            ' An unmatched name keeps the current language and raises no error. A
                            ' Nothing value throws at ToString.
                            Select Case Value.ToString

                                ' Each label maps to the VoiceLanguages member with the same name,
                                ' so the accepted texts are exactly these member names.
                                Case "DefaultVoice" : AlarmNotification.VoiceLanguage = VoiceLanguages.DefaultVoice
                                Case "Catalan_Spain" : AlarmNotification.VoiceLanguage = VoiceLanguages.Catalan_Spain
                                Case "Chinese_Mandarin" : AlarmNotification.VoiceLanguage = VoiceLanguages.Chinese_Mandarin
                                Case "Chinese_Cantonese" : AlarmNotification.VoiceLanguage = VoiceLanguages.Chinese_Cantonese
                                Case "Chinese_Taiwanese_Mandarin" : AlarmNotification.VoiceLanguage = VoiceLanguages.Chinese_Taiwanese_Mandarin
                                Case "Danish_Denmark" : AlarmNotification.VoiceLanguage = VoiceLanguages.Danish_Denmark
                                Case "Dutch_Netherlands" : AlarmNotification.VoiceLanguage = VoiceLanguages.Dutch_Netherlands
                                Case "English_Australia" : AlarmNotification.VoiceLanguage = VoiceLanguages.English_Australia
                                Case "English_Canada" : AlarmNotification.VoiceLanguage = VoiceLanguages.English_Canada
                                Case "English_India" : AlarmNotification.VoiceLanguage = VoiceLanguages.English_India
                                Case "English_UK" : AlarmNotification.VoiceLanguage = VoiceLanguages.English_UK
                                Case "English_US" : AlarmNotification.VoiceLanguage = VoiceLanguages.English_US
                                Case "Finnish_Finland" : AlarmNotification.VoiceLanguage = VoiceLanguages.Finnish_Finland
                                Case "French_Canada" : AlarmNotification.VoiceLanguage = VoiceLanguages.French_Canada
                                Case "French_France" : AlarmNotification.VoiceLanguage = VoiceLanguages.French_France
                                Case "German_Germany" : AlarmNotification.VoiceLanguage = VoiceLanguages.German_Germany
                                Case "Italian_Italy" : AlarmNotification.VoiceLanguage = VoiceLanguages.Italian_Italy
                                Case "Japanese_Japan" : AlarmNotification.VoiceLanguage = VoiceLanguages.Japanese_Japan
                                Case "Korean_Korea" : AlarmNotification.VoiceLanguage = VoiceLanguages.Korean_Korea
                                Case "Norwegian_Norway" : AlarmNotification.VoiceLanguage = VoiceLanguages.Norwegian_Norway
                                Case "Polish_Poland" : AlarmNotification.VoiceLanguage = VoiceLanguages.Polish_Poland
                                Case "Portuguese_Brazil" : AlarmNotification.VoiceLanguage = VoiceLanguages.Portuguese_Brazil
                                Case "Portuguese_Portugal" : AlarmNotification.VoiceLanguage = VoiceLanguages.Portuguese_Portugal
                                Case "Russian_Russia" : AlarmNotification.VoiceLanguage = VoiceLanguages.Russian_Russia
                                Case "Spanish_Mexico" : AlarmNotification.VoiceLanguage = VoiceLanguages.Spanish_Mexico
                                Case "Spanish_Spain" : AlarmNotification.VoiceLanguage = VoiceLanguages.Spanish_Spain
                                Case "Swedish_Sweden" : AlarmNotification.VoiceLanguage = VoiceLanguages.Swedish_Sweden

                            End Select

                        ' This is stored as text, like the other voice account fields.
                        Case "VoiceAccountSID"

                            AlarmNotification.VoiceAccountSID = CType(Value, String)

                        Case "VoiceAuthenticationToken"

                            AlarmNotification.VoiceAuthenticationToken = CType(Value, String)

                        ' The voice Include flags mirror the SMS ones, but they are separate
                        ' properties.
                        Case "VoiceIncludeAlarmID"

                            AlarmNotification.VoiceIncludeAlarmID = CType(Value, Boolean)

                        Case "VoiceIncludeAlarmType"

                            AlarmNotification.VoiceIncludeAlarmType = CType(Value, Boolean)

                        Case "VoiceIncludeAlarmGroup"

                            AlarmNotification.VoiceIncludeAlarmGroup = CType(Value, Boolean)

                        Case "VoiceIncludeAlarmPriority"

                            AlarmNotification.VoiceIncludeAlarmPriority = CType(Value, Boolean)

                        Case "VoiceIncludeAlarmText"

                            AlarmNotification.VoiceIncludeAlarmText = CType(Value, Boolean)

                        Case "VoiceIncludeAlarmActiveStatus"

                            AlarmNotification.VoiceIncludeAlarmActiveStatus = CType(Value, Boolean)

                        Case "VoiceIncludeAlarmAcknowledgedStatus"

                            AlarmNotification.VoiceIncludeAlarmAcknowledgedStatus = CType(Value, Boolean)

                        Case "VoiceIncludeTimeDelay"

                            AlarmNotification.VoiceIncludeTimeDelay = CType(Value, Boolean)

                        Case "VoiceIncludeAlarmValue"

                            AlarmNotification.VoiceIncludeAlarmValue = CType(Value, Boolean)

                        ' The voice format strings are stored verbatim and are not validated here.
                        Case "VoiceAlarmValueFormat"

                            AlarmNotification.VoiceAlarmValueFormat = CType(Value, String)

                        Case "VoiceIncludeClearedValue"

                            AlarmNotification.VoiceIncludeClearedValue = CType(Value, Boolean)

                        Case "VoiceClearedValueFormat"

                            AlarmNotification.VoiceClearedValueFormat = CType(Value, String)

                        Case "VoiceIncludeAlarmTime"

                            AlarmNotification.VoiceIncludeAlarmTime = CType(Value, Boolean)

                        Case "VoiceIncludeClearedTime"

                            AlarmNotification.VoiceIncludeClearedTime = CType(Value, Boolean)

                        Case "VoiceIncludeAcknowledgedTime"

                            AlarmNotification.VoiceIncludeAcknowledgedTime = CType(Value, Boolean)

                        Case "VoiceDateAndTimeFormat"

                            AlarmNotification.VoiceDateAndTimeFormat = CType(Value, String)

                        Case "VoiceIncludeAlarmLimit"

                            AlarmNotification.VoiceIncludeAlarmLimit = CType(Value, Boolean)

                        Case "VoiceAlarmLimitFormat"

                            AlarmNotification.VoiceAlarmLimitFormat = CType(Value, String)

                        Case "VoiceIncludeDocument"

                            AlarmNotification.VoiceIncludeDocument = CType(Value, Boolean)

                        Case "VoiceIncludeComment"

                            AlarmNotification.VoiceIncludeComment = CType(Value, Boolean)

                        Case "VoiceDisableSendingMultipleVoice"

                            AlarmNotification.VoiceDisableSendingMultipleVoice = CType(Value, Boolean)

                        ' The minutes value goes through Integer conversion. Negative values and 0
                        ' are accepted.
                        Case "VoiceDisableSendingTimePeriodMinutes"

                            AlarmNotification.VoiceDisableSendingTimePeriodMinutes = CType(Value, Integer)

                        Case "VoiceIncludeItemNames"

                            AlarmNotification.VoiceIncludeItemNames = CType(Value, Boolean)

                        ' The voice date offset is converted to Integer, like the SMS and e-mail
                        ' offsets.
                        Case "VoiceDateOffset"

                            AlarmNotification.VoiceDateOffset = CType(Value, Integer)

                        ' The voice resend flags are stored independently of the SMS and e-mail
                        ' resend flags.
                        Case "VoiceResend"

                            AlarmNotification.VoiceResend = CType(Value, Boolean)

                        Case "VoiceResendContinuously"

                            AlarmNotification.VoiceResendContinuously = CType(Value, Boolean)

                        ' The resend number is stored as given, with no stripping of dashes or
                        ' spaces.
                        Case "VoiceResendToNumber"

                            AlarmNotification.VoiceResendToNumber = CType(Value, String)

                        Case "UseTagValueForVoiceResendToNumber"

                            AlarmNotification.UseTagValueForVoiceResendToNumber = CType(Value, Boolean)

                        Case "TagForVoiceResendToNumber"

                            AlarmNotification.TagForVoiceResendToNumber = CType(Value, String)

                        ' The voice resend filter flags are separate from every other group of
                        ' Include flags.
                        Case "VoiceResendIncludeActiveAlarm"

                            AlarmNotification.VoiceResendIncludeActiveAlarm = CType(Value, Boolean)

                        Case "VoiceResendIncludeNotActiveAlarm"

                            AlarmNotification.VoiceResendIncludeNotActiveAlarm = CType(Value, Boolean)

                        Case "VoiceResendIncludeActiveAckedAlarm"

                            AlarmNotification.VoiceResendIncludeActiveAckedAlarm = CType(Value, Boolean)

                        Case "VoiceResendIncludeNotActiveAckedAlarm"

                            AlarmNotification.VoiceResendIncludeNotActiveAckedAlarm = CType(Value, Boolean)

                        Case "VoiceResendTimeDelay"

                            ' The delay is converted to Double using the current culture. A
                            ' Nothing value gives 0.
                            AlarmNotification.VoiceResendTimeDelay = CType(Value, Double)

                        ' An unrecognised parameter name returns at once. The function sets
                        ' nothing and logs nothing.
                        Case Else

                            Return False

                    End Select

                Catch ex As Exception
                    ' Conversion failures end up here, for example text that is not a Boolean, a
                    ' number outside Integer range, or a Nothing value passed to ToString or
                    ' Replace. CType runs before the property is assigned, so the setting keeps
                    ' its earlier value. The function then returns bModified, which is False for
                    ' every case except "Name".
                    If OASLogs.m_LogErrors Then
                        ' Only the parameter name and the exception message are logged. The Value
                        ' that failed to convert is not written to the log.
                        OASLogs.LogError("SetAlarmNotification_Parameter_Value: ParameterType: " & ParameterType & "Exception: " & ex.Message)
                    End If
                End Try

                ' This is reached after a case completes normally and also after the inner handler
                ' has logged an error. Both paths report only the Name comparison.
                Return bModified

            Catch ex As Exception
                ' The inner handler catches every exception raised inside the Select. Execution
                ' reaches this point only when the inner handler itself throws, for example from
                ' the logging call. In that case the result is False whatever was assigned.
                If OASLogs.m_LogErrors Then
                    ' The "ModuleCommon" prefix separates this log entry from the per-parameter
                    ' entry written by the inner handler.
                    OASLogs.LogError("ModuleCommon: SetAlarmNotification_Parameter_Value: Main Exception: " & ex.Message)
                End If
                ' Returning False here discards any True that the Name comparison had already
                ' produced.
                Return False
            End Try

        End Function

End Class
