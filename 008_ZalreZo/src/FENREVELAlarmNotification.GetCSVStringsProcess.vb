''' <summary>
''' Information related to a Class Alarm Notification
''' </summary>
Partial Friend Class OASAlarmNotification


    ''' <summary>
    ''' performs a CSV Export of All Alarm Notification Groups
    ''' </summary>
    Friend Shared Function localGetCSVAlarmNotificationStringsProcess() As String()
        ' Every path ends by assigning to the function name. On success that is the data array. If
        ' no row was written or anything throws, it is a two-element "Error" array. Callers can
        ' therefore always test element 0 for the status.
        Try

            ' Element 0 holds the status and each later element holds one finished group row.
            ' Unlike the webhook endpoint export, no header row is produced here, and webhook
            ' endpoints get no rows of their own in this list.
            Dim strListOut As New List(Of String)

            ' This is added before any row, so the row for the i-th group written lands at index i
            ' + 1. If no row follows, this "Success" is discarded in favour of the error array
            ' further down.
            strListOut.Add("Success")

            ' This counts only rows actually appended, not entries in the collection. A collection
            ' whose values are all Nothing still ends with the report that there is nothing to
            ' export.
            Dim iCount As Integer = 0


            ' These are declared once and reassigned for each group. objTemp holds the current
            ' group and strOut its row text, which is reset before every row so nothing carries
            ' over from the previous group.
            Dim objTemp As ClassAlarmNotification
            Dim strOut As String

            ' strAlarmItem is the loop variable for both the alarm group list and the network node
            ' list. The other two hold each list's joined text.
            Dim strAlarmGroups As String
            Dim strAlarmItem As String
            Dim strNetworkNodes As String

            ' A SortedList orders entries by key with the default comparer. Rows therefore come
            ' out in sorted key order rather than in the dictionary's own enumeration order, and
            ' unchanged data exports in the same row order every time.
            Dim newArrayList As New SortedList

            ' The shared collection is locked only while its entries are copied. Other threads
            ' wait for the copy, not for the much longer field-by-field string building that
            ' follows.
            SyncLock AlarmNotifications.colNotifications

                ' Only the key and the value reference are copied. The loop afterwards reads each
                ' group object outside the lock, so a group changed by another thread during the
                ' export is read as it stands at that moment.
                For Each dictEntry In AlarmNotifications.colNotifications
                    newArrayList.Add(dictEntry.Key, dictEntry.Value)
                Next

            End SyncLock

            ' With an empty snapshot the loop is skipped, iCount stays 0, and the method returns
            ' the "no Alarm Notification Groups" error instead of a lone "Success".
            If newArrayList.Count > 0 Then

                ' The snapshot is walked by index, so rows follow the sorted key order. For
                ' example, keys "Boiler" and "Pump" give the Boiler row first, then the Pump row.
                For i As Integer = 0 To newArrayList.Count - 1

                    ' GetByIndex returns Object, and the value is converted to the group type
                    ' here. A value of another type would throw and end the whole export in the
                    ' Catch below.
                    objTemp = newArrayList.GetByIndex(i)

                    ' A Nothing entry produces no row and is not counted, so it neither appears in
                    ' the output nor helps pass the success check.
                    If objTemp IsNot Nothing Then
                        ' Fields are appended in a fixed order, separated by CSVDelimiter, with no
                        ' header row. Moving, inserting or removing any field shifts the position
                        ' of every field after it.
                        strOut = ""

                        ' Text values go through ModuleCommon_Status.FullConvertForExcel, the same
                        ' routine the endpoint export uses for its cells, so text cells in both
                        ' exports are prepared alike.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.Name)
                        ' Every field is followed by CSVDelimiter, including the last real one,
                        ' because the row is closed by the "Last Column" marker rather than by a
                        ' value.
                        strOut &= CSVDelimiter
                        ' Booleans are written as "1" for True and "0" for False, never as text
                        ' such as True or False. A group with NotificationActive set therefore
                        ' exports "1" in the second column.
                        If objTemp.NotificationActive Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' The flag and the tag name after it are separate columns. The tag text is
                        ' written even when the flag is "0", so a switched-off tag setting keeps
                        ' its value in the file.
                        If objTemp.UseTagValueToActivateNotification Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForActivateNotification)
                        strOut &= CSVDelimiter
                        ' A run of include flags starts here, each becoming one "1" or "0" column.
                        ' The run has the four active and acknowledged state flags, then the
                        ' System, OPC and TagClient flags, then HighHigh through ROC, then tag and
                        ' operator events.
                        If objTemp.IncludeActiveAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeNotActiveAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeActiveAckedAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeNotActiveAckedAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeSystemAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeOPCAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeTagClientAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeHighHighAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeHighAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeLowAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeLowLowAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeDigitalAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeROCAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' The tag and operator event flags close the include run, directly before
                        ' the two priority numbers.
                        If objTemp.IncludeTagEvents Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.IncludeOperatorEvents Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' MinPriority and MaxPriority use the custom format "0", which writes
                        ' plain digits with no group separators. A priority of 1000 is exported as
                        ' "1000", never "1,000", whatever the culture.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.MinPriority.ToString("0"))
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.MaxPriority.ToString("0"))
                        strOut &= CSVDelimiter
                        ' The alarm group list is flattened into one cell by joining with ";".
                        ' Items "Area1" and "Area2" give "Area1;Area2", and an empty list gives an
                        ' empty cell.
                        strAlarmGroups = ""
                        For Each strAlarmItem In objTemp.AlarmGroups
                            ' The separator depends on whether the text built so far is empty, not
                            ' on the item's index. A leading empty item therefore adds nothing and
                            ' the next item gets no ";" before it: "" then "B" gives "B", while
                            ' "A", "", "B" gives "A;;B".
                            If strAlarmGroups = "" Then
                                strAlarmGroups &= strAlarmItem
                            Else
                                strAlarmGroups &= ";" & strAlarmItem
                            End If
                        Next
                        ' The whole ";"-joined string passes through FullConvertForExcel as one
                        ' value, so the list fills exactly one column however many items it has.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(strAlarmGroups)
                        strOut &= CSVDelimiter
                        ' Network nodes use the same ";" join as the alarm groups and reuse
                        ' strAlarmItem as the loop variable. strNetworkNodes is reset first so no
                        ' alarm group text carries over.
                        strNetworkNodes = ""
                        For Each strAlarmItem In objTemp.NetworkNodes
                            If strNetworkNodes = "" Then
                                strNetworkNodes &= strAlarmItem
                            Else
                                strNetworkNodes &= ";" & strAlarmItem
                            End If
                        Next
                        strOut &= ModuleCommon_Status.FullConvertForExcel(strNetworkNodes)
                        strOut &= CSVDelimiter
                        ' The email block begins with its enable flag. After it come the addresses
                        ' with their use-tag flags and tag names, the resend settings, the server
                        ' and credential settings, the security flags, and the message content
                        ' flags.
                        If objTemp.EMailAlarms Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailFromAddress)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailToAddress)
                        strOut &= CSVDelimiter
                        ' The use-tag flag sits between the literal address and the tag name. The
                        ' resend address and the SMS and voice numbers repeat this same
                        ' three-column pattern.
                        If objTemp.UseTagValueForEMailToAddress Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForEMailToAddress)
                        strOut &= CSVDelimiter
                        ' EMailResend and EMailResendContinuously are separate columns followed by
                        ' the resend address triple. Each flag is written whatever the other one's
                        ' value is.
                        If objTemp.EMailResend Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailResendContinuously Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailResendToAddress)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForEMailResendToAddress Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForEMailResendToAddress)
                        strOut &= CSVDelimiter
                        ' These four resend include flags mirror the four state flags near the
                        ' start of the row, but they are separate settings with their own columns.
                        If objTemp.ResendIncludeActiveAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.ResendIncludeNotActiveAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.ResendIncludeActiveAckedAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.ResendIncludeNotActiveAckedAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' ResendTimeDelay uses plain ToString rather than ToString("0"), so it
                        ' gets the type's default formatting. The period values and the webhook
                        ' delays later in the row are written the same way.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.ResendTimeDelay.ToString)
                        strOut &= CSVDelimiter
                        ' The CC address, outgoing server, credentials flag, username, password
                        ' and port follow the resend delay, in that order.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailCCAddress)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailOutgoingMailServer)
                        strOut &= CSVDelimiter
                        If objTemp.EMailUseCredentials Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailUsername)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailPassword)
                        strOut &= CSVDelimiter
                        ' The outgoing port uses the "0" format like the priorities, so a port of
                        ' 587 is written as "587".
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailOutgoingPortNumber.ToString("0"))
                        strOut &= CSVDelimiter
                        If objTemp.AlternateMailConnection Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' EMailSSL, EmailSSL3, EmailTLS, EmailTLS11 and EmailTLS12 are exported as
                        ' independent columns. Any combination of them is written exactly as held.
                        If objTemp.EMailSSL Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EmailSSL3 Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EmailTLS Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EmailTLS11 Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EmailTLS12 Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' EmailSubject is written as text, and the flag after it is a separate
                        ' column, so the subject text is kept in the file even when that flag is
                        ' "1".
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EmailSubject)
                        strOut &= CSVDelimiter
                        If objTemp.EMailSubjectFromAlarmMessage Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' In the email block EMailIncludeItemNames comes right after the subject
                        ' columns. The SMS and voice blocks place their item-names flag near the
                        ' end, just before their date offset, so position-based code must follow
                        ' each block's own order.
                        If objTemp.EMailIncludeItemNames Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeAlarmID Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeAlarmType Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeAlarmGroup Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeAlarmPriority Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeAlarmText Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeAlarmActiveStatus Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeAlarmAcknowledgedStatus Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeTimeDelay Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' Each value-related include flag is followed by its own format text
                        ' column. The alarm value, cleared value and alarm limit each take one
                        ' flag column and one format column.
                        If objTemp.EMailIncludeAlarmValue Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailAlarmValueFormat)
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeClearedValue Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailClearedValueFormat)
                        strOut &= CSVDelimiter
                        ' In the email block the limit pair comes right after the cleared value
                        ' pair. The SMS and voice blocks put their limit pair after the date and
                        ' time format instead.
                        If objTemp.EMailIncludeAlarmLimit Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailAlarmLimitFormat)
                        strOut &= CSVDelimiter
                        ' The document and comment flags follow the limit pair, and the three time
                        ' flags come next.
                        If objTemp.EMailIncludeDocument Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeComment Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeAlarmTime Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeClearedTime Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.EMailIncludeAcknowledgedTime Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' The date and time format is written as text. The date offset after it is
                        ' a "0"-formatted number, so an offset of -5 is written "-5".
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailDateAndTimeFormat)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailDateOffset.ToString("0"))
                        strOut &= CSVDelimiter
                        ' The duplicate-suppression flag is followed by its period in minutes,
                        ' formatted with "0". The webhook block later writes its own period with
                        ' plain ToString instead.
                        If objTemp.EMailDisableSendingMultipleEMails Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailDisableSendingTimePeriodMinutes.ToString("0"))
                        strOut &= CSVDelimiter
                        ' The acknowledge flag comes before the incoming server settings and the
                        ' acknowledge response and security user columns. Those are written
                        ' whether the flag is "1" or "0".
                        If objTemp.EMailEnableAcknowledge Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailIncomingMailServer)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailIncomingPortNumber.ToString("0"))
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailIncomingUsername)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailIncomingPassword)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailRequiredResponseToAcknowledge)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailAcknowledgeSecurityUserName)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.EMailAcknowledgeSecurityPassword)
                        strOut &= CSVDelimiter
                        ' The SMS block starts here and follows much the same layout as the email
                        ' block. It uses numbers instead of addresses, adds provider and account
                        ' columns, and has no subject columns.
                        If objTemp.SMSAlarms Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' SMSProvider is appended with ToString only and is not passed through
                        ' FullConvertForExcel, unlike the text fields around it. VoiceProvider and
                        ' VoiceLanguage are written the same way.
                        strOut &= objTemp.SMSProvider.ToString
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSFromNumber)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSToNumber)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForSMSToNumber Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForSMSToNumber)
                        strOut &= CSVDelimiter
                        ' The four SMS account columns are username, API key, SID and
                        ' authentication token, in that order. The voice block inserts
                        ' VoiceLanguage between its API key and SID, so the two blocks are offset
                        ' by one column from there on.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSAccountUsername)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSAccountAPIKey)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSAccountSID)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSAuthenticationToken)
                        strOut &= CSVDelimiter
                        If objTemp.SMSResend Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSResendContinuously Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSResendToNumber)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForSMSResendToNumber Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForSMSResendToNumber)
                        strOut &= CSVDelimiter
                        ' These are the same four resend state flags as in the email block,
                        ' written under their SMS names.
                        If objTemp.SMSResendIncludeActiveAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSResendIncludeNotActiveAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSResendIncludeActiveAckedAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSResendIncludeNotActiveAckedAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' The SMS resend delay is "0"-formatted, unlike the email resend delay,
                        ' which is written with plain ToString.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSResendTimeDelay.ToString("0"))
                        strOut &= CSVDelimiter
                        ' The SMS content include flags follow the resend delay directly, since
                        ' SMS has no counterpart to the email subject columns.
                        If objTemp.SMSIncludeAlarmID Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAlarmType Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAlarmGroup Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAlarmPriority Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAlarmText Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAlarmActiveStatus Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAlarmAcknowledgedStatus Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeTimeDelay Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAlarmValue Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSAlarmValueFormat)
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeClearedValue Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSClearedValueFormat)
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAlarmTime Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeClearedTime Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAcknowledgedTime Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSDateAndTimeFormat)
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeAlarmLimit Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSAlarmLimitFormat)
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeDocument Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeComment Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' Duplicate suppression, its period, the item-names flag and the date
                        ' offset close the SMS block, in that order.
                        If objTemp.SMSDisableSendingMultipleSMS Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSDisableSendingTimePeriodMinutes.ToString("0"))
                        strOut &= CSVDelimiter
                        If objTemp.SMSIncludeItemNames Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.SMSDateOffset.ToString("0"))
                        strOut &= CSVDelimiter
                        ' The voice block mirrors the SMS block field for field, apart from the
                        ' extra VoiceLanguage column after the API key.
                        If objTemp.VoiceAlarms Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= objTemp.VoiceProvider.ToString
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceFromNumber)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceToNumber)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForVoiceToNumber Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForVoiceToNumber)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceAccountUsername)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceAccountAPIKey)
                        strOut &= CSVDelimiter
                        ' VoiceLanguage is written with plain ToString, not through
                        ' FullConvertForExcel, between the API key and SID columns.
                        strOut &= objTemp.VoiceLanguage.ToString
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceAccountSID)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceAuthenticationToken)
                        strOut &= CSVDelimiter
                        If objTemp.VoiceResend Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceResendContinuously Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceResendToNumber)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForVoiceResendToNumber Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForVoiceResendToNumber)
                        strOut &= CSVDelimiter
                        If objTemp.VoiceResendIncludeActiveAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceResendIncludeNotActiveAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceResendIncludeActiveAckedAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceResendIncludeNotActiveAckedAlarm Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceResendTimeDelay.ToString("0"))
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmID Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmType Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmGroup Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmPriority Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmText Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmActiveStatus Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmAcknowledgedStatus Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeTimeDelay Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmValue Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceAlarmValueFormat)
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeClearedValue Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceClearedValueFormat)
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmTime Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeClearedTime Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAcknowledgedTime Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceDateAndTimeFormat)
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeAlarmLimit Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceAlarmLimitFormat)
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeDocument Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeComment Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.VoiceDisableSendingMultipleVoice Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceDisableSendingTimePeriodMinutes.ToString("0"))
                        strOut &= CSVDelimiter
                        If objTemp.VoiceIncludeItemNames Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.VoiceDateOffset.ToString("0"))
                        strOut &= CSVDelimiter
                        ' From here the row holds pairs of a use-tag flag and a tag name. There
                        ' are five pairs for the alarm states, then five matching pairs for the
                        ' counts.
                        If objTemp.UseTagValueForActiveAlarms Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForActiveAlarms)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForActiveNotAckedAlarms Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForActiveNotAckedAlarms)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForActiveAckedAlarms Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForActiveAckedAlarms)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForNotActiveNotAckedAlarms Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForNotActiveNotAckedAlarms)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForNotActiveAckedAlarms Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForNotActiveAckedAlarms)
                        strOut &= CSVDelimiter
                        ' The count pairs repeat the five state pairs above in the same order,
                        ' each with "Count" in its property names.
                        If objTemp.UseTagValueForActiveAlarmsCount Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForActiveAlarmsCount)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForActiveNotAckedAlarmsCount Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForActiveNotAckedAlarmsCount)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForActiveAckedAlarmsCount Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForActiveAckedAlarmsCount)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForNotActiveNotAckedAlarmsCount Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForNotActiveNotAckedAlarmsCount)
                        strOut &= CSVDelimiter
                        If objTemp.UseTagValueForNotActiveAckedAlarmsCount Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForNotActiveAckedAlarmsCount)
                        strOut &= CSVDelimiter
                        ' The active-alarms-in-period settings take five columns: the flag, the
                        ' tag, the period with plain ToString, the store flag, and the folder
                        ' path.
                        If objTemp.UseTagValueForNumberOfActiveAlarmsInPeriod Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForNumberOfActiveAlarmsInPeriod)
                        strOut &= CSVDelimiter
                        ' The period goes through plain ToString and then FullConvertForExcel,
                        ' like the other numbers that do not use the "0" format.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TimePeriodForNumberOfActiveAlarms.ToString)
                        strOut &= CSVDelimiter
                        If objTemp.StoreNumberOfActiveAlarmsInPeriod Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.FolderPathForNumberOfActiveAlarmsInPeriod)
                        strOut &= CSVDelimiter
                        ' The still-active settings take three columns: flag, tag and period.
                        ' Unlike the in-period group before them, they have no store flag and no
                        ' folder.
                        If objTemp.UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TagForNumberOfAlarmsStillActiveMoreThanPeriod)
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.TimePeriodForNumberOfAlarmsStillActive.ToString)
                        strOut &= CSVDelimiter
                        ' Webhook settings end the row, but the webhook endpoints themselves are
                        ' not part of it. The endpoint CSV export writes them as their own rows,
                        ' keyed by group name.
                        If objTemp.WebhookAlarms Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.WebhookTitle)
                        strOut &= CSVDelimiter
                        If objTemp.WebhookDisableSendingMultiple Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' The webhook suppression period and resend delay use plain ToString. They
                        ' follow default formatting rather than the "0" pattern used for the
                        ' email, SMS and voice periods.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.WebhookDisableSendingTimePeriodMinutes.ToString)
                        strOut &= CSVDelimiter
                        If objTemp.WebhookResend Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        If objTemp.WebhookResendContinuously Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.WebhookResendTimeDelay.ToString)
                        strOut &= CSVDelimiter
                        If objTemp.WebhookEnableAcknowledge Then
                            strOut &= "1"
                        Else
                            strOut &= "0"
                        End If
                        strOut &= CSVDelimiter
                        ' WebhookAckBaseUrl is the last real field, and its delimiter is always
                        ' followed by the marker.
                        strOut &= ModuleCommon_Status.FullConvertForExcel(objTemp.WebhookAckBaseUrl)
                        strOut &= CSVDelimiter
                        ' Every row ends with the literal "Last Column", the same marker the
                        ' endpoint export puts at the end of its header and its rows. An empty
                        ' final real field therefore still has a delimiter and text after it.
                        strOut &= "Last Column"

                        ' The row is added and counted together, so iCount always equals the
                        ' number of group rows in the list.
                        strListOut.Add(strOut)
                        iCount += 1

                    End If

                Next

            End If

            ' Success needs at least one group row. A snapshot holding only Nothing values still
            ' takes the error branch, even though the list already starts with "Success".
            If iCount > 0 Then
                ' Assigning to the function name sets the return value without leaving the method.
                ' Execution continues to End Function with nothing else to run.
                localGetCSVAlarmNotificationStringsProcess = strListOut.ToArray
            Else
                ' A separate two-element array replaces the list, so the caller sees "Error" and a
                ' message rather than a bare "Success". The endpoint export, by contrast, returns
                ' "Success" alone when it has nothing to export.
                Dim lstError(1) As String
                lstError(0) = "Error"
                lstError(1) = "There are no Alarm Notification Groups to Export"
                localGetCSVAlarmNotificationStringsProcess = lstError
            End If


        Catch ex As Exception
            ' Logging depends on FENREVELLogs.m_LogErrors. With it off, only the generic message
            ' below reaches the caller and ex.Message is not kept anywhere.
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localGetCSVAlarmNotificationStrings: Main Exception: " & ex.Message)
            End If
            ' This array has the same two-element shape as the empty-export result, so callers can
            ' tell the two cases apart only by the message text.
            Dim lstError(1) As String
            lstError(0) = "Error"
            lstError(1) = "Error performing CSV Export for Alarm Notification Groups"
            ' Returning this array means a failure on any single group ends the whole export. The
            ' rows already built are discarded, and no partial list is returned.
            localGetCSVAlarmNotificationStringsProcess = lstError
        End Try
    End Function

End Class
