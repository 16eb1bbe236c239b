Option Explicit On

Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports OASModifyAttributes
Imports ToolboxVB
Imports Windows.Win32.Foundation

Partial Class OASNetwork


    ''' <summary>
    ''' Dispatches on ObjectName with one Select Case, and each Case checks permission and the shape
    ''' of Value, applies the change and returns. Because Value is Object, its expected runtime type
    ''' varies by case: a Boolean or number for simple options, a String for paths and names, a
    ''' String() for CSV imports and name lists, a Byte() for the compressed refresh requests, or an
    ''' Object() whose element positions each case reads. A Value of the wrong type usually fails in
    ''' CType or Convert, and the inner handler turns that into an Error result.
    ''' </summary>
    Friend Shared Function SecureSetOPCSystemsObject(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ObjectName As String, ByVal Value As Object) As String()
        ' Two-slot error result: element 0 is set to "Error" and element 1 to the message.
        ' GetTagNamesFromTagID re-dimensions this same variable to carry its list of names.
        Dim RetStr(1) As String
        Try
            ' One-slot result for cases that succeed without returning data, so a plain success
            ' array has length 1 while an error array has length 2; callers can tell the two apart
            ' by element 0.
            Dim RetStr2(0) As String
            ' Catches any exception raised inside a case, including InvalidCastException and
            ' IndexOutOfRangeException from a malformed Value, and converts it into an Error
            ' result that carries the exception message.
            Try
                'ObjectName can be:
                'o OverrideDataLogServerNames
                'o DataLogServerName
                'o LimitDiskBuffering
                'o Enable TimeOnAndCount File
                'o TimeOnAndCount FilePath

                'o Enable Retain Values File
                'o Retain Values FilePath
                'o Retain Values Frequency
                'o Enable Retain Totals
                'o Totals FilePath
                'o Retain Totals Frequency
                'o Enable Retain Trends File
                'o Retain Trends FilePath
                'o Retain Trends Frequency
                'o Enable Retain Alarms File
                'o Retain Alarms FilePath
                'o Retain Alarms Frequency

                'o LimitDiskBufferingTime
                'o LimitDiskBuffering
                'o LongestAllowedTrendTimeFrame
                'o TrendStepped
                'o TrendNumberOfSteps
                'o ClientPacketRate
                'o HistoryDateFormat and EnableHistoryDateFormat
                'o StoreDataLogBufferToDisk
                'o StoreDataLogBufferPath

                'o OEMCode
                'o LoadDefaultTagConfiguration
                'o TagConfigurationFilePath
                'o LoadDefaultDBConfiguration
                'o DBConfigurationFilePath
                'o LoadDefaultAlarmDBConfiguration
                'o AlarmDBConfigurationFilePath
                'o LoadDefaultReportConfiguration
                'o ReportConfigurationFilePath
                'o LoadDefaultRecipeConfiguration
                'o RecipeConfigurationFilePath
                'o LoadDefaultSecurityConfiguration
                'o SecurityConfigurationFilePath
                'o LoadDefaultUDPReceiveConfiguration
                'o UDPReceiveConfigurationFilePath
                'o LoadDefaultUDPBroadcastConfiguration
                'o UDPBroadcastConfigurationFilePath

                Select Case ObjectName
                    ' Looks up every tag name currently registered under one tag ID. The result is
                    ' "Success" followed by the names in sorted order, or an error pair when
                    ' access is refused, the ID is blank or the lookup throws.
                    Case "GetTagNamesFromTagID" 'Tag Manager

                        Dim RetMsg As String = ""
                        ' Uses the GetTagParameter permission, the same right that guards reading
                        ' tag parameters, because this case only reads tag data and changes
                        ' nothing.
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for obtaining Tag Parameters" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim TagID As String, i As Integer
                        ' Implicit conversion from Object: a numeric Value becomes its string form
                        ' and Nothing becomes a null String, which the blank check below then
                        ' catches.
                        TagID = Value

                        ' In Visual Basic a Nothing string compares equal to "", so a missing
                        ' Value is refused here as blank instead of failing later in ContainsKey.
                        If TagID = "" Then
                            RetStr(0) = "Error"
                            RetStr(1) = "TagID was blank"
                            Return RetStr
                        End If

                        Try
                            Dim TagNames As New List(Of String)
                            ' Both tag collections are locked, m_Tags first and m_TagIDs second,
                            ' so the ID index and the tag table are read as one consistent
                            ' snapshot; any other code that takes both locks must use the same
                            ' order or the two paths can deadlock.
                            SyncLock OASTags.m_Tags
                                SyncLock OASTags.m_TagIDs
                                    If OASTags.m_TagIDs.ContainsKey(TagID) Then
                                        ' Each m_TagIDs entry holds a dictionary whose keys are
                                        ' the tag names that were filed under that ID; only the
                                        ' keys are used here.
                                        Dim LocalContainsKey As Dictionary(Of String, Object) = CType(OASTags.m_TagIDs.Item(TagID), Dictionary(Of String, Object))
                                        Dim LocalTagName As String
                                        For Each LocalTagName In LocalContainsKey.Keys
                                            If OASTags.m_Tags.ContainsKey(LocalTagName) Then
                                                ' A name is kept only if the tag still exists and
                                                ' its current Value.TagID still equals the requested
                                                ' ID, so index entries left behind by a deleted or
                                                ' re-identified tag are filtered out rather than
                                                ' returned.
                                                If CType(OASTags.m_Tags.Item(LocalTagName), ClassTag).Value.TagID = TagID Then
                                                    TagNames.Add(LocalTagName)
                                                End If
                                            End If
                                        Next
                                    End If
                                End SyncLock
                            End SyncLock
                            ' Sorting gives callers a predictable alphabetical order regardless of
                            ' the dictionary's internal key order.
                            If TagNames.Count > 0 Then
                                TagNames.Sort()
                            End If
                            ' ReDim discards the two-slot error array and allocates Count + 1
                            ' slots: index 0 for the status and one per name. Example: matches
                            ' "Pump2" and "Pump1" give {"Success", "Pump1", "Pump2"}; no matches
                            ' give just {"Success"}.
                            ReDim RetStr(TagNames.Count)
                            RetStr(0) = "Success"
                            For i = 0 To TagNames.Count - 1
                                RetStr(i + 1) = TagNames.Item(i)
                            Next
                            Return RetStr
                        Catch ex As Exception
                            ' An exception here, for example an m_TagIDs value that is not a
                            ' dictionary or a tag whose Value is Nothing, is reported with its
                            ' message instead of reaching the outer handler.
                            RetStr(0) = "Error"
                            RetStr(1) = "Exception: " & ex.Message
                            Return RetStr
                        End Try

                    ' Sends a test e-mail notification. All four notification cases below check
                    ' the AddAlarmNotificationGroup permission rather than a test-specific one.
                    Case "SecureTestEMailAlarmNotification" 'Test E-Mail Alarm Notification
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ' Value is passed through uncast with False as the second argument, and
                        ' the helper's result array is returned unchanged.
                        Return OASAlarmNotification.localTestEMailAlarmNotification(Value, False)

                    ' Same permission and pass-through pattern as the e-mail test, for an SMS test
                    ' message.
                    Case "SecureTestSMSAlarmNotification" 'Test SMS Alarm Notification
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASAlarmNotification.localTestSMSAlarmNotification(Value, False)

                    ' Same pattern again, for a voice test call.
                    Case "SecureTestVoiceAlarmNotification" 'Test Voice Alarm Notification
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASAlarmNotification.localTestVoiceAlarmNotification(Value, False)

                    ' Checks a sender number for an alarm notification group. Value must be an
                    ' Object() of at least three elements: element 1 converts to Integer and
                    ' element 2 to String, and those two values are what localVerifyFromNumber
                    ' receives.
                    Case "VerifyFromNumber" 'Verify From Number in Alarm Notification Group
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim i0 As Integer, i1 As Integer, str0 As String
                        ' A missing Value is refused before the cast, with the same generic
                        ' verification message used for a short array.
                        If Value Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Error Verifying From Number for Alarm Notification Group"
                            Return RetStr
                        End If
                        Dim ObjArray() As Object = CType(Value, Object())
                        ' Fewer than three elements would index out of range in the reads below,
                        ' so short arrays are refused up front.
                        If ObjArray.GetLength(0) < 3 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Error Verifying From Number for Alarm Notification Group"
                            Return RetStr
                        End If
                        ' Element 0 is converted too, so a first element that does not convert to
                        ' Integer still ends the call through the exception handler.
                        i0 = CType(ObjArray(0), Integer)
                        i1 = CType(ObjArray(1), Integer)
                        str0 = CType(ObjArray(2), String)
                        Return OASAlarmNotification.localVerifyFromNumber(i1, str0)
                    ' Turns UDP receiving on or off. Convert.ToBoolean accepts a Boolean, a number
                    ' (zero is False) or the strings "True"/"False" in any case; Nothing gives
                    ' False, and other strings throw into the exception handler.
                    Case "EnableUDPReceive" 'Enable UDP Receive
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetUDPBroadcastParameters", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting UDP Receive Parameters" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASUDPReceive.m_UDPReceive.EnableReceive = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Creates alarms from an Object() payload; CType of Nothing yields Nothing, so
                    ' a missing Value reaches the helper as Nothing rather than failing here.
                    Case "AddAlarms" 'Add Alarms
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmsProgrammatically", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding Alarms Programmatically" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASAlarms.localAddAlarmsProgrammatically(CType(Value, Object()))

                    ' Sets the receive watchdog rate as a Double, stored exactly as converted with
                    ' no range applied in this case.
                    Case "UDPReceiveWatchdogRate" 'Enable UDP Receive Watchdog Rate
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetUDPBroadcastParameters", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting UDP Broadcast Parameters" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim WatchdogRate As Double
                        WatchdogRate = Convert.ToDouble(Value)
                        OASUDPReceive.m_UDPReceive.WatchdogRate = WatchdogRate

                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Adds one UDP receive port; despite the case name, only a port number is
                    ' used. Value layout: element 0 is a format marker that must be 1, element 1
                    ' is the port, and element 2 must exist for the size check.
                    Case "AddUDPReceiveIPAddress" 'Add UDP Receive Port Number
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddUDPBroadcastIPAddress", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding UDP Receive Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim PortNumber As Integer

                        Dim ObjArray() As Object
                        ' CType on Nothing yields Nothing, which the next check turns into an
                        ' error; a Value of any other non-array type throws InvalidCastException
                        ' instead.
                        ObjArray = CType(Value, Object())
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array for Adding UDP Receive Port Number"
                            Return RetStr
                        End If
                        ' At least three elements are required even though only the first two are
                        ' read.
                        If ObjArray.GetLength(0) < 3 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array Size for Adding UDP Receive Port Number"
                            Return RetStr
                        End If
                        ' When the marker is not 1, PortNumber keeps its default of 0 and that is
                        ' the value handed to AddPortNumber.
                        If CType(ObjArray(0), Integer) = 1 Then
                            PortNumber = CType(ObjArray(1), Integer)
                        End If

                        ' The array returned by AddPortNumber is passed straight back, so its
                        ' success or error text comes from the receive object.
                        Return OASUDPReceive.m_UDPReceive.AddPortNumber(PortNumber)


                    ' Bulk form of the previous case: element 1 must be an Integer() of ports, all
                    ' added through one AddPortNumbers call.
                    Case "AddUDPReceiveIPAddresses" 'Add UDP Receive Port Numbers
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddUDPBroadcastIPAddress", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding UDP Receive Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim PortNumbers() As Integer

                        Dim ObjArray() As Object
                        ObjArray = CType(Value, Object())
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array for Adding UDP Receive Port Number"
                            Return RetStr
                        End If
                        If ObjArray.GetLength(0) < 3 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array Size for Adding UDP Receive Port Number"
                            Return RetStr
                        End If
                        If CType(ObjArray(0), Integer) = 1 Then
                            ' If the marker is not 1, PortNumbers stays Nothing and AddPortNumbers
                            ' receives Nothing.
                            PortNumbers = CType(ObjArray(1), Integer())
                        End If

                        Return OASUDPReceive.m_UDPReceive.AddPortNumbers(PortNumbers)

                    ' Imports receive ports from CSV lines. Value must be a String() holding at
                    ' least one line; the permission is the one used for adding single ports.
                    Case "UDPReceiveCSVImport" 'UDP Receive CSV Import
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddUDPBroadcastIPAddress", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding UDP Receive Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim CSVArray() As String

                        CSVArray = CType(Value, String())
                        If CSVArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid CSV Import Array for Adding UDP Receive Port Number"
                            Return RetStr
                        End If
                        ' GetLength(0) of a zero-length array is 0, so an empty import is refused
                        ' before reaching the CSV parser.
                        If CSVArray.GetLength(0) < 1 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid CSV Array Size for Adding UDP Receive Port Number"
                            Return RetStr
                        End If

                        Return OASUDPReceive.m_UDPReceive.CSVImportPortNumbers(CSVArray)

                    ' Removes one receive port using the same three-element layout as the add
                    ' case, and records an audit event only when removal succeeded.
                    Case "RemoveUDPReceiveIPAddress" 'Remove UDP Receive Port Number
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteUDPBroadcastIPAddress", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Deleting UDP Receive Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim PortNumber As Integer

                        Dim ObjArray() As Object
                        ObjArray = CType(Value, Object())
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array for Deleting UDP Receive Port Number"
                            Return RetStr
                        End If
                        If ObjArray.GetLength(0) < 3 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array Size for Deleting UDP Receive Port Number"
                            Return RetStr
                        End If
                        If CType(ObjArray(0), Integer) = 1 Then
                            PortNumber = CType(ObjArray(1), Integer)
                        End If

                        Dim delResult As String()
                        ' The removal runs before any audit work, and its result is exactly what
                        ' the caller gets back.
                        delResult = OASUDPReceive.m_UDPReceive.RemovePortNumber(PortNumber)
                        ' Audit emission sits in its own empty Try so a failure while emitting
                        ' cannot replace or lose the removal result.
                        Try
                            ' The event fires only when the first element is "Success"; the
                            ' Nothing and length tests keep an empty or missing result from
                            ' throwing. The port is listed as text, so port 5000 is recorded as
                            ' {"5000"}.
                            If delResult IsNot Nothing AndAlso delResult.Length > 0 AndAlso delResult(0) = "Success" Then
                                OASConfig.EmitDeleteAttempt(SecUserName, True, "UDP Receive", New String() {PortNumber.ToString()})
                            End If
                        Catch
                        End Try
                        Return delResult

                    ' Clears every receive port. No Value is read; one audit event always names "*
                    ' (all ports)" as the target, and Success is returned once
                    ' RemoveAllPortNumbers returns.
                    Case "RemoveAllUDPReceiveIPAddresses" 'Remove All UDP Receive Port Numbers
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteUDPBroadcastIPAddress", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Deleting UDP Receive Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If


                        OASUDPReceive.m_UDPReceive.RemoveAllPortNumbers()

                        Try
                            OASConfig.EmitDeleteAttempt(SecUserName, True, "UDP Receive", New String() {"* (all ports)"})
                        Catch
                        End Try
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Loads the receive configuration named by Value; the LoadUDPBroadcast
                    ' permission covers both receive and broadcast loads.
                    Case "LoadUDPReceiveConfiguration" 'Load UDP Receive Configuration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadUDPBroadcast", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Loading UDP Receive Configuration File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ' The helper gets Value uncast plus False, and its result is returned
                        ' as-is.
                        Return OASUDPReceive.localLoadUDPReceiveConfiguration(Value, False)

                    ' Saves the receive configuration; Value is passed uncast under the
                    ' SaveUDPBroadcast permission.
                    Case "SaveUDPReceiveConfiguration" 'Save UDP Receive Configuration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveUDPBroadcast", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving UDP Receive Configuration File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASUDPReceive.localSaveUDPReceiveConfiguration(Value)

                    ' Turns UDP broadcasting on or off, converting Value the same way as
                    ' EnableUDPReceive.
                    Case "EnableUDPBroadcast" 'Enable UDP Broadcast
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetUDPBroadcastParameters", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting UDP Broadcast Parameters" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASUDPBroadcast.m_UDPBroadcast.EnableBroadcast = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Broadcast rate as a Double, stored as converted with no range applied here.
                    Case "UDPBroadcastRate" 'Enable UDP Broadcast Rate
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetUDPBroadcastParameters", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting UDP Broadcast Parameters" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim BroadcastRate As Double
                        BroadcastRate = Convert.ToDouble(Value)
                        OASUDPBroadcast.m_UDPBroadcast.BroadcastRate = BroadcastRate

                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Only the SetUDPBroadcastParameters permission is checked; Value is neither
                    ' read nor stored, so an authorised caller always gets Success.
                    Case "UDPServerRemotingPort" 'UDP Server Remoting Port
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetUDPBroadcastParameters", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting UDP Broadcast Parameters" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Adds one broadcast target. Value layout: element 0 marker (must be 1),
                    ' element 1 IP address or host, element 2 port. The credentials are passed on
                    ' to localAddUDPBroadcastIPAddress together with the address and port rather
                    ' than checked in this case.
                    Case "AddUDPBroadcastIPAddress" 'Add UDP Broadcast IP Address and Port Number
                        Dim IPAddress As String
                        Dim PortNumber As Integer

                        Dim ObjArray() As Object
                        ObjArray = CType(Value, Object())
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array for Adding UDP Broadcast IP Address and Port Number"
                            Return RetStr
                        End If
                        If ObjArray.GetLength(0) < 3 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array Size for Adding UDP Broadcast IP Address and Port Number"
                            Return RetStr
                        End If
                        ' With any marker other than 1, IPAddress stays Nothing and PortNumber
                        ' stays 0, and those are what the helper receives.
                        If CType(ObjArray(0), Integer) = 1 Then
                            IPAddress = CType(ObjArray(1), String)
                            PortNumber = CType(ObjArray(2), Integer)
                        End If

                        Return OASUDPBroadcast.localAddUDPBroadcastIPAddress(SecUserName, SecPasswordEncrypted, IPAddress, PortNumber)

                    ' Bulk add: element 1 is a String() of addresses and element 2 an Integer() of
                    ' ports, handed to AddIPAddresses as two parallel arrays.
                    Case "AddUDPBroadcastIPAddresses" 'Add UDP Broadcast IP Addresses and Port Numbers
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddUDPBroadcastIPAddress", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding UDP Broadcast IP Address and Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim IPAddresses() As String
                        Dim PortNumbers() As Integer

                        Dim ObjArray() As Object
                        ObjArray = CType(Value, Object())
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array for Adding UDP Broadcast IP Address and Port Number"
                            Return RetStr
                        End If
                        If ObjArray.GetLength(0) < 3 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array Size for Adding UDP Broadcast IP Address and Port Number"
                            Return RetStr
                        End If
                        ' Both arrays are assigned only when the marker is 1; otherwise both are
                        ' passed as Nothing.
                        If CType(ObjArray(0), Integer) = 1 Then
                            IPAddresses = CType(ObjArray(1), String())
                            PortNumbers = CType(ObjArray(2), Integer())
                        End If

                        Return OASUDPBroadcast.m_UDPBroadcast.AddIPAddresses(IPAddresses, PortNumbers)

                    ' Imports broadcast targets from CSV lines; Value must be a String() with at
                    ' least one line.
                    Case "UDPBroadcastCSVImport" 'UDP Broadcast CSV Import
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddUDPBroadcastIPAddress", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding UDP Broadcast IP Address and Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim CSVArray() As String

                        CSVArray = CType(Value, String())
                        If CSVArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid CSV Import Array for Adding UDP Broadcast IP Address and Port Number"
                            Return RetStr
                        End If
                        If CSVArray.GetLength(0) < 1 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid CSV Array Size for Adding UDP Broadcast IP Address and Port Number"
                            Return RetStr
                        End If

                        Return OASUDPBroadcast.m_UDPBroadcast.CSVImportIPAddresses(CSVArray)

                    ' Removes one broadcast target, using the same three-element layout as the
                    ' single add case.
                    Case "RemoveUDPBroadcastIPAddress" 'Remove UDP Broadcast IP Address and Port Number
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteUDPBroadcastIPAddress", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Deleting UDP Broadcast IP Address and Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim IPAddress As String
                        Dim PortNumber As Integer

                        Dim ObjArray() As Object
                        ObjArray = CType(Value, Object())
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array for Deleting UDP Broadcast IP Address and Port Number"
                            Return RetStr
                        End If
                        If ObjArray.GetLength(0) < 3 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Object Array Size for Deleting UDP Broadcast IP Address and Port Number"
                            Return RetStr
                        End If
                        If CType(ObjArray(0), Integer) = 1 Then
                            IPAddress = CType(ObjArray(1), String)
                            PortNumber = CType(ObjArray(2), Integer)
                        End If

                        Dim retClientResult As String()
                        ' The result is kept in a variable so it can be both checked for the audit
                        ' event and returned unchanged.
                        retClientResult = OASUDPBroadcast.m_UDPBroadcast.RemoveIPAddress(IPAddress, PortNumber)
                        Try
                            ' The audit target is the address and port joined with a colon, so
                            ' port 5000 on host A is recorded as "A:5000"; it fires only on a
                            ' "Success" result.
                            If retClientResult IsNot Nothing AndAlso retClientResult.Length > 0 AndAlso retClientResult(0) = "Success" Then
                                OASConfig.EmitDeleteAttempt(SecUserName, True, "UDP Broadcast", New String() {IPAddress & ":" & PortNumber.ToString()})
                            End If
                        Catch
                        End Try
                        Return retClientResult

                    ' Removes every broadcast target and records one audit event targeting "* (all
                    ' clients)"; Success is returned after RemoveAllIPAddresses completes.
                    Case "RemoveAllUDPBroadcastIPAddresses" 'Remove All UDP Broadcast IP Addresses and Port Numbers
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteUDPBroadcastIPAddress", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Deleting UDP Broadcast IP Address and Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        OASUDPBroadcast.m_UDPBroadcast.RemoveAllIPAddresses()

                        Try
                            OASConfig.EmitDeleteAttempt(SecUserName, True, "UDP Broadcast", New String() {"* (all clients)"})
                        Catch
                        End Try
                        RetStr2(0) = "Success"
                        Return RetStr2


                    ' Loads the broadcast configuration; Value is passed uncast to the helper.
                    Case "LoadUDPBroadcastConfiguration" 'Load UDP Broadcast Configuration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadUDPBroadcast", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Loading UDP Broadcast Configuration File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASUDPBroadcast.localLoadUDPBroadcastConfiguration(Value)

                    ' Saves the broadcast configuration; unlike the receive save, Value is
                    ' converted to String before being handed to the helper.
                    Case "SaveUDPBroadcastConfiguration" 'Save UDP Broadcast Configuration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveUDPBroadcast", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving UDP Broadcast Configuration File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASUDPBroadcast.localSaveUDPBroadcastConfiguration(CType(Value, String))

                    ' Adds one data-logging field to a group. The Object() payload carries its
                    ' arguments at fixed positions 3 to 7, so the array needs at least eight
                    ' elements; positions 0 to 2 are not read here.
                    Case "AddDataLoggingField" 'Add Data Log Field
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Data Logging Group Parameter" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ObjArray() As Object = CType(Value, Object())
                        ' Positions: 3 group name, 4 table, 5 field, 6 record type as Integer, 7
                        ' tag. A shorter array throws IndexOutOfRangeException, which the handler
                        ' reports as an error.
                        Dim GroupName As String = CType(ObjArray(3), String)
                        Dim Table As String = CType(ObjArray(4), String)
                        Dim Field As String = CType(ObjArray(5), String)
                        Dim RecordType As Integer = CType(ObjArray(6), Integer)
                        Dim Tag As String = CType(ObjArray(7), String)
                        Return OASDataLog.localAddDataLoggingField(GroupName, Table, Field, RecordType, Tag, False)

                    ' Bulk variant: positions 3 to 6 hold parallel arrays of group names, tables,
                    ' fields and record types, while position 7 is a single String of tags rather
                    ' than an array.
                    Case "AddDataLoggingFields" 'Add Data Log Fields
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Data Logging Group Parameter" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ObjArray() As Object = CType(Value, Object())
                        Dim GroupNames() As String = CType(ObjArray(3), String())
                        Dim Tables() As String = CType(ObjArray(4), String())
                        Dim Fields() As String = CType(ObjArray(5), String())
                        Dim RecordTypes() As Integer = CType(ObjArray(6), Integer())
                        Dim Tags As String = CType(ObjArray(7), String)
                        Return OASDataLog.localAddDataLoggingFields(GroupNames, Tables, Fields, RecordTypes, Tags, False)

                    ' Adds one tag alias to a logging group; positions 3, 4 and 5 hold the group
                    ' name, the tag and the alias.
                    Case "AddDataLoggingTagAlias" 'Add Data Log Tag Alias
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Data Logging Group Parameter" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ObjArray() As Object = CType(Value, Object())
                        Dim GroupName As String = CType(ObjArray(3), String)
                        Dim Tag As String = CType(ObjArray(4), String)
                        Dim Alias1 As String = CType(ObjArray(5), String)
                        Return OASDataLog.localAddDataLoggingTagAlias(GroupName, Tag, Alias1, False)

                    ' Bulk alias add: position 3 is a String() of group names, 4 a String() of
                    ' aliases, and 5 a single String of tags.
                    Case "AddDataLoggingTagAliases" 'Add Data Log Tag Aliases
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Data Logging Group Parameter" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ObjArray() As Object = CType(Value, Object())
                        Dim GroupNames() As String = CType(ObjArray(3), String())
                        Dim Aliases() As String = CType(ObjArray(4), String())
                        Dim Tags As String = CType(ObjArray(5), String)
                        Return OASDataLog.localAddDataLoggingTagAliases(GroupNames, Aliases, Tags, False)

                    ' Adds a Live Data Cloud host server. The add-attempt audit event is emitted
                    ' before the helper runs, so it is recorded whether or not the add later
                    ' succeeds.
                    Case "AddRemoteSCADAHostServer" 'Add Remote SCADA Host Server
                        Dim aar As Object() = CType(Value, Object())
                        Dim serverNameForEvents As String = ""
                        Try
                            ' Element 1 names the server for the event; when the array is missing
                            ' or shorter than two elements the event carries an empty name instead
                            ' of failing.
                            If aar IsNot Nothing AndAlso aar.Length >= 2 Then serverNameForEvents = CType(aar(1), String)
                            OASConfig.EmitAddAttempt(SecUserName, True, "Live Data Cloud Servers", New String() {serverNameForEvents})
                        Catch
                        End Try
                        ' The credentials and the whole array are forwarded to
                        ' localAddRemoteSCADAHostServer, whose result is returned.
                        Return OASLDC.localAddRemoteSCADAHostServer(SecUserName, SecPasswordEncrypted, aar)

                    ' Same pattern for an alarm-and-event OPC server: audit first with element 1
                    ' as the name, then localAddAEOPCServer with the credentials and the full
                    ' array.
                    Case "AddAEOPCServer" 'Add AE OPC Server
                        Dim aeAr As Object() = CType(Value, Object())
                        Dim serverNodeNameForEvents As String = ""
                        Try
                            If aeAr IsNot Nothing AndAlso aeAr.Length >= 2 Then serverNodeNameForEvents = CType(aeAr(1), String)
                            OASConfig.EmitAddAttempt(SecUserName, True, "Alarm And Event OPC Servers", New String() {serverNodeNameForEvents})
                        Catch
                        End Try
                        Return OASAEOPC.localAddAEOPCServer(SecUserName, SecPasswordEncrypted, aeAr)

                    ' Deletes one host server named by element 1 of the Object() payload; the
                    ' credentials are forwarded to the helper.
                    Case "DeleteRemoteSCADAHostServer" 'Delete Remote SCADA Host Server
                        Dim ObjArray() As Object
                        ' Implicit conversion from Object to Object(); a Value of another type
                        ' throws InvalidCastException, reported by the handler.
                        ObjArray = Value
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Object Array is null"
                            Return RetStr
                        End If
                        Dim ServerNodeName As String = CType(ObjArray(1), String)
                        Dim delHostResult As String()
                        delHostResult = OASLDC.localDeleteRemoteSCADAHostServer(SecUserName, SecPasswordEncrypted, ServerNodeName)
                        Try
                            ' The delete audit event names the server and fires only on a
                            ' "Success" result, inside its own empty Try.
                            If delHostResult IsNot Nothing AndAlso delHostResult.Length > 0 AndAlso delHostResult(0) = "Success" Then
                                OASConfig.EmitDeleteAttempt(SecUserName, True, "Live Data Cloud Servers", New String() {ServerNodeName})
                            End If
                        Catch
                        End Try
                        Return delHostResult

                    ' Deletes one AE OPC server; element 1 is the server node name passed to
                    ' localDeleteAEOPCServer along with the credentials.
                    Case "DeleteAEOPCServer" 'Delete AE OPC Server
                        Dim ObjArray() As Object
                        ObjArray = Value
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Object Array is null"
                            Return RetStr
                        End If
                        Dim rowid As Integer = CType(ObjArray(0), Integer)
                        Dim ServerNodeName As String = CType(ObjArray(1), String)
                        ServerNodeName = CType(ObjArray(1), String)
                        Dim delAEResult As String()
                        delAEResult = OASAEOPC.localDeleteAEOPCServer(SecUserName, SecPasswordEncrypted, ServerNodeName)
                        Try
                            ' As with host servers, the audit event is emitted only after a
                            ' successful delete.
                            If delAEResult IsNot Nothing AndAlso delAEResult.Length > 0 AndAlso delAEResult(0) = "Success" Then
                                OASConfig.EmitDeleteAttempt(SecUserName, True, "Alarm And Event OPC Servers", New String() {ServerNodeName})
                            End If
                        Catch
                        End Try
                        Return delAEResult

                    ' Stops and removes every host server under the SetRemoteSCADAHostServers
                    ' permission. Each server's Kill runs while the collection lock is held, and
                    ' only then is the collection cleared.
                    Case "DeleteAllRemoteSCADAHostServer" 'Delete All Remote SCADA Host Server
                        Dim RetMsg = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Live Data Cloud Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim delCount As Integer = 0
                        SyncLock OASLDC.RemoteSCADAHostServers
                            ' The count is taken before Clear so the audit text can report it:
                            ' three servers removed gives "* (3 servers)".
                            delCount = OASLDC.RemoteSCADAHostServers.Count
                            For Each oldHostServer As ClassRemoteSCADAHostServer In OASLDC.RemoteSCADAHostServers.Values
                                ' Kill runs on each entry before the collection drops its
                                ' reference to it.
                                oldHostServer.Kill()
                            Next
                            OASLDC.RemoteSCADAHostServers.Clear()
                        End SyncLock
                        Try
                            OASConfig.EmitDeleteAttempt(SecUserName, True, "Live Data Cloud Servers", New String() {"* (" & delCount.ToString() & " servers)"})
                        Catch
                        End Try
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Removes every AE OPC server; BrowseOPCServers is the permission shared by
                    ' all AE OPC configuration cases in this method.
                    Case "DeleteAllAEOPCServer" 'Delete All AE OPC Server
                        Dim RetMsg = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Browsing or Deleting AE OPC Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim delCount As Integer = 0
                        SyncLock AEOPCServers
                            delCount = AEOPCServers.Count
                            AEOPCServers.Clear()
                        End SyncLock
                        ' Called after the lock is released, so the outgoing server list is
                        ' rebuilt from the now-empty collection.
                        OASAEOPC.UpdateAEOPCServerListToSend()
                        Try
                            OASConfig.EmitDeleteAttempt(SecUserName, True, "Alarm And Event OPC Servers", New String() {"* (" & delCount.ToString() & " servers)"})
                        Catch
                        End Try
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Edits one existing host server. Value layout: 0 row id, 1 the existing key
                    ' (DashKey), 2 EnableHosting, 3 server node name, 4 hosting name. Keys have
                    ' the form "Server: <node> Hosting Name: <hosting>".
                    Case "RemoteSCADAHostServer" 'Remote SCADA Host Server = Add
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Live Data Cloud Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim ObjArray() As Object
                        Dim ServerNodeName As String, DashKey As String
                        Dim HostServer As ClassRemoteSCADAHostServer
                        Dim ChangedKey As Boolean
                        Dim RemoteSCADAHostingName As String
                        Dim EnableHosting As Boolean
                        ' All validation and the edit run under the collection lock, so no other
                        ' thread can add a conflicting server between the duplicate scan and the
                        ' update.
                        SyncLock OASLDC.RemoteSCADAHostServers
                            ObjArray = CType(Value, Object())
                            If ObjArray Is Nothing Then
                                RetStr(0) = "Error"
                                RetStr(1) = "Object Array is null"
                                Return RetStr
                            End If
                            Dim rowid As Integer
                            rowid = CType(ObjArray(0), Integer)
                            DashKey = CType(ObjArray(1), String)
                            EnableHosting = CType(ObjArray(2), Boolean)
                            ServerNodeName = CType(ObjArray(3), String)
                            RemoteSCADAHostingName = CType(ObjArray(4), String)
                            ' Both names must be non-empty; a Nothing name compares equal to ""
                            ' and is refused too.
                            If ServerNodeName = "" Then
                                RetStr(0) = "Error"
                                RetStr(1) = "Server Name is blank"
                                Return RetStr
                            End If
                            If RemoteSCADAHostingName = "" Then
                                RetStr(0) = "Error"
                                RetStr(1) = "Hosting Name is blank"
                                Return RetStr
                            End If
                            ' A period is refused in the hosting name.
                            If RemoteSCADAHostingName.Contains(".") Then
                                RetStr(0) = "Error"
                                RetStr(1) = "Hosting Name cannot contain a period."
                                Return RetStr
                            End If

                            ' Scans every other entry, those whose rebuilt key differs from
                            ' DashKey, and refuses the edit if any of them already uses the same
                            ' server node name.
                            For Each HostServer In OASLDC.RemoteSCADAHostServers.Values
                                ' The key is rebuilt from each entry's current properties rather
                                ' than read from the dictionary, so it matches DashKey only for
                                ' the entry being edited.
                                If "Server: " & HostServer.ServerNodeName & " Hosting Name: " & HostServer.RemoteSCADAHostingName <> DashKey Then
                                    If HostServer.ServerNodeName = ServerNodeName Then
                                        RetStr(0) = "Error"
                                        RetStr(1) = "Server " & ServerNodeName & " is already setup for hosting from this service"
                                        Return RetStr
                                    End If
                                End If
                            Next
                            ' Editing requires DashKey to exist; an unknown key returns the error
                            ' below with nothing changed.
                            If OASLDC.RemoteSCADAHostServers.ContainsKey(DashKey) Then
                                ChangedKey = False
                                ' Changing either name changes the key. Example: DashKey "Server:
                                ' A Hosting Name: H1" edited to hosting name H2 gives "Server: A
                                ' Hosting Name: H2", so the old instance is killed, removed and
                                ' replaced by a fresh one.
                                If DashKey <> "Server: " & ServerNodeName & " Hosting Name: " & RemoteSCADAHostingName Then
                                    'Hosting Name Changed
                                    HostServer = CType(OASLDC.RemoteSCADAHostServers.Item(DashKey), ClassRemoteSCADAHostServer)
                                    HostServer.Kill()
                                    ' A fresh instance is created rather than renaming the killed
                                    ' one.
                                    HostServer = New ClassRemoteSCADAHostServer
                                    OASLDC.RemoteSCADAHostServers.Remove(DashKey)
                                    ChangedKey = True
                                Else
                                    ' With the key unchanged, the existing instance is updated in
                                    ' place and is not killed.
                                    HostServer = CType(OASLDC.RemoteSCADAHostServers.Item(DashKey), ClassRemoteSCADAHostServer)
                                End If
                                HostServer.ServerNodeName = ServerNodeName
                                HostServer.RemoteSCADAHostingName = RemoteSCADAHostingName
                                HostServer.EnableHosting = EnableHosting
                                ' The new key cannot collide with another entry: the scan above
                                ' refused any other entry with the same node name, and the key
                                ' embeds that name.
                                If ChangedKey = True Then
                                    OASLDC.RemoteSCADAHostServers.Add("Server: " & ServerNodeName & " Hosting Name: " & RemoteSCADAHostingName, HostServer)
                                End If
                            Else
                                RetStr(0) = "Error"
                                RetStr(1) = "Server and Hosting Name does not exist"
                                Return RetStr

                            End If
                        End SyncLock
                        RetStr2(0) = "Success"
                        Return RetStr2


                    ' Applies one AE OPC server record, with element 0 as the record format and
                    ' element 1 as the server name. OASAEOPC.SecureSetAEOPCServer does the work,
                    ' receiving the credentials, Nothing as its third argument, the whole array
                    ' and False.
                    Case "AEOPCServer" 'AEOPCServers - Basic Server Name
                        Dim ObjArray() As Object = CType(Value, Object())
                        Dim RecordFormat As Integer = CType(ObjArray(0), Integer)
                        Dim ServerName As String = CType(ObjArray(1), String)
                        Return OASAEOPC.SecureSetAEOPCServer(SecUserName, SecPasswordEncrypted, Nothing, ObjArray, ServerName, False, RecordFormat)


                    ' Replaces the whole host-server list. Value layout: 0 record format, 1 server
                    ' count N, then N triples from element 2: EnableHosting, node name, hosting
                    ' name.
                    Case "RemoteSCADAHostServers" 'Remote SCADA Host Servers - Set Only
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Live Data Cloud Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim TempStr As String = ""
                        Dim EnableHosting As Boolean
                        Dim ServerNodeName As String, RemoteSCADAHostingName As String
                        Dim HostServer As ClassRemoteSCADAHostServer

                        Dim ObjArray() As Object
                        ' The list is rebuilt entirely under the collection lock.
                        SyncLock OASLDC.RemoteSCADAHostServers
                            ObjArray = CType(Value, Object())
                            If ObjArray Is Nothing Then
                                RetStr(0) = "Error"
                                RetStr(1) = "Object Array is null"
                                Return RetStr
                            End If
                            Dim RecordCount As Integer = CType(ObjArray(0), Integer)
                            ' Every existing server is killed and the collection cleared before
                            ' the new list is read, so the old list is gone even if a later
                            ' element fails to convert.
                            For Each HostServer In OASLDC.RemoteSCADAHostServers.Values
                                HostServer.Kill()
                            Next
                            OASLDC.RemoteSCADAHostServers.Clear()
                            Dim i As Integer

                            ' A record format below 1 leaves the list empty and still reports
                            ' Success.
                            If RecordCount >= 1 Then
                                ' Triple i starts at 2 + i * 3. Example: with N = 2 the first
                                ' server uses elements 2, 3, 4 and the second uses 5, 6, 7.
                                For i = 0 To CType(ObjArray(1), Integer) - 1
                                    EnableHosting = CType(ObjArray(2 + i * 3), Boolean)
                                    ServerNodeName = CType(ObjArray(2 + i * 3 + 1), String)
                                    RemoteSCADAHostingName = CType(ObjArray(2 + i * 3 + 2), String)
                                    ' A hosting name containing a period skips that server instead
                                    ' of aborting; the message is kept and, after the loop, turns
                                    ' the result into an Error even though the other servers were
                                    ' added.
                                    If RemoteSCADAHostingName.Contains(".") Then
                                        TempStr = "Hosting Name cannot contain a period."
                                    Else
                                        HostServer = New ClassRemoteSCADAHostServer
                                        HostServer.ServerNodeName = ServerNodeName
                                        HostServer.RemoteSCADAHostingName = RemoteSCADAHostingName
                                        HostServer.EnableHosting = EnableHosting
                                        OASLDC.RemoteSCADAHostServers.Add("Server: " & ServerNodeName & " Hosting Name: " & RemoteSCADAHostingName, HostServer)
                                    End If
                                Next
                            End If
                        End SyncLock
                        ' TempStr holds only the last rejection message, so several rejected names
                        ' still produce a single message.
                        If TempStr <> "" Then
                            RetStr(0) = "Error"
                            RetStr(1) = TempStr
                            Return RetStr
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2


                    ' Replaces the alarm-and-event OPC server list from a versioned flat Object()
                    ' payload. Element 0 is a format level (RecordCount), element 1 the number of
                    ' servers, and each server occupies a fixed-width run of elements from index 2
                    ' whose width grows with the format level.
                    Case "AEOPCServers" 'AEOPCServers - Set Only
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting AE OPC Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim TempStr As String = ""
                        Dim ObjArray() As Object
                        Dim ch As Integer
                        Dim RecordCount As Integer

                        Dim Server As String
                        Dim FieldCount As Integer
                        Dim TempAttributesToLog() As String
                        Dim IncludeBlankConditionsAndSubConditionsInAlarmID As Boolean
                        Dim OPCServer As ClassAEOPCServer
                        Dim i As Integer
                        Dim ClassicOPC As Boolean

                        Dim OPCUAServerURL As String
                        Dim OPCUAEndPoint As String
                        Dim OPCUAUseSecurity As Boolean
                        Dim OPCUADomainNameSecurityOverride As String

                        Dim AlarmGroupSourceString As String
                        Dim AlarmGroupStaticName As String
                        Dim AlarmGroupSource As ClassAEOPCServer.AlarmGroupSources
                        Dim AlarmTypeString As String
                        Dim AlarmType As ClassAEOPCServer.AlarmTypes
                        Dim IncludeSourceNameInAlarmText As Boolean
                        Dim IncludeConditionNameInAlarmText As Boolean
                        Dim IncludeMessageInAlarmText As Boolean
                        Dim IncludeCurrentStateInAlarmText As Boolean
                        Dim IncludeSourceNameInDocument As Boolean
                        Dim IncludeConditionNameInDocument As Boolean

                        Dim OPCAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes
                        Dim AuthenticationString As String
                        Dim OPCUAUsername As String
                        Dim OPCUAPassword As String
                        Dim OPCUAPFXCertificateFilePath As String
                        Dim OPCUAPFXCertificatePassword As String

                        Dim OPCUAIncludeEvents As Boolean
                        Dim AllowInvalidCertificate As Boolean

                        ' Parsing and every edit run under the AEOPCServers lock; the outgoing
                        ' list is refreshed only after the lock is released.
                        SyncLock AEOPCServers
                            ObjArray = CType(Value, Object())
                            If ObjArray Is Nothing Then
                                RetStr(0) = "Error"
                                RetStr(1) = "Object Array is null"
                                Return RetStr
                            End If
                            RecordCount = CType(ObjArray(0), Integer)
                            ' The collection is cleared first, so the result reflects only this
                            ' payload; a format level below 2 leaves it empty and still reports
                            ' Success.
                            AEOPCServers.Clear()
                            FieldCount = CType(ObjArray(1), Integer)
                            If RecordCount >= 2 Then 'Greater than setting OPC Server and AD Alarm Group
                                ' Format levels 4 and above share one parser, and ch is the stride
                                ' between server records: 4→7, 5→10, 6→14, 7→17, 8→18, 9→19,
                                ' 10→20, 11→22, 12 and above→25.
                                If RecordCount >= 4 Then '4.5 and greater
                                    ch = 7
                                    If RecordCount >= 5 Then
                                        ch = 10
                                    End If
                                    If RecordCount >= 6 Then
                                        ch = 14
                                    End If
                                    If RecordCount >= 7 Then
                                        ch = 17
                                    End If
                                    If RecordCount >= 8 Then
                                        ch = 18
                                    End If
                                    If RecordCount >= 9 Then
                                        ch = 19
                                    End If
                                    If RecordCount >= 10 Then
                                        ch = 20
                                    End If
                                    If RecordCount >= 11 Then
                                        ch = 22
                                    End If
                                    If RecordCount >= 12 Then
                                        ch = 25
                                    End If
                                    ' Server i begins at 2 + i * ch. Example: at level 12 (ch 25)
                                    ' server 0 starts at 2 and server 1 at 27, so server 1's
                                    ' authentication string sits at 27 + 22 = 49.
                                    For i = 0 To FieldCount - 1
                                        ' Offsets 0 to 6 exist at every level from 4: name,
                                        ' attribute list, include-blank flag, classic flag, OPC UA
                                        ' URL, security flag and domain-name override.
                                        Server = CType(ObjArray(2 + i * ch), String)
                                        TempAttributesToLog = CType(ObjArray(2 + i * ch + 1), String())
                                        IncludeBlankConditionsAndSubConditionsInAlarmID = CType(ObjArray(2 + i * ch + 2), Boolean)
                                        ClassicOPC = CType(ObjArray(2 + i * ch + 3), Boolean)

                                        OPCUAServerURL = CType(ObjArray(2 + i * ch + 4), String)
                                        ' The endpoint is reset here and filled from offset 18
                                        ' only at level 9 or higher.
                                        OPCUAEndPoint = ""
                                        OPCUAUseSecurity = CType(ObjArray(2 + i * ch + 5), Boolean)
                                        OPCUADomainNameSecurityOverride = CType(ObjArray(2 + i * ch + 6), String)

                                        ' Defaults for every field a lower format level does not
                                        ' carry; they are reset on each iteration so one server's
                                        ' values cannot leak into the next.
                                        AlarmGroupStaticName = "OPC Alarm And Event"
                                        AlarmGroupSourceString = "AlarmSource"
                                        AlarmGroupSource = ClassAEOPCServer.AlarmGroupSources.StaticName
                                        AlarmTypeString = "Digital"
                                        AlarmType = ClassAEOPCServer.AlarmTypes.Digital
                                        IncludeSourceNameInAlarmText = True
                                        IncludeConditionNameInAlarmText = True
                                        IncludeMessageInAlarmText = True
                                        IncludeCurrentStateInAlarmText = True
                                        IncludeSourceNameInDocument = False
                                        IncludeConditionNameInDocument = False
                                        OPCAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous ' 4.8 only has anonymous and username
                                        OPCUAUsername = ""
                                        OPCUAPassword = ""
                                        OPCUAPFXCertificateFilePath = ""
                                        OPCUAPFXCertificatePassword = ""
                                        OPCUAIncludeEvents = False
                                        AllowInvalidCertificate = False
                                        ' Level 5 adds offsets 7 to 9: static group name, group
                                        ' source and alarm type as strings. An unrecognised string
                                        ' leaves the default (StaticName source, Digital type) in
                                        ' place.
                                        If RecordCount >= 5 Then
                                            AlarmGroupStaticName = CType(ObjArray(2 + i * ch + 7), String)
                                            AlarmGroupSourceString = CType(ObjArray(2 + i * ch + 8), String)
                                            Select Case AlarmGroupSourceString
                                                Case "AlarmSource"
                                                    AlarmGroupSource = ClassAEOPCServer.AlarmGroupSources.AlarmSource
                                                Case "StaticName"
                                                    AlarmGroupSource = ClassAEOPCServer.AlarmGroupSources.StaticName
                                            End Select
                                            AlarmTypeString = CType(ObjArray(2 + i * ch + 9), String)
                                            Select Case AlarmTypeString
                                                Case "Digital"
                                                    AlarmType = ClassAEOPCServer.AlarmTypes.Digital
                                                Case "OPC"
                                                    AlarmType = ClassAEOPCServer.AlarmTypes.OPC
                                                Case "ROC"
                                                    AlarmType = ClassAEOPCServer.AlarmTypes.ROC
                                                Case "System"
                                                    AlarmType = ClassAEOPCServer.AlarmTypes.System
                                            End Select
                                        End If
                                        ' Level 6 adds the four alarm-text flags at offsets 10 to
                                        ' 13.
                                        If RecordCount >= 6 Then
                                            IncludeSourceNameInAlarmText = CType(ObjArray(2 + i * ch + 10), Boolean)
                                            IncludeConditionNameInAlarmText = CType(ObjArray(2 + i * ch + 11), Boolean)
                                            IncludeMessageInAlarmText = CType(ObjArray(2 + i * ch + 12), Boolean)
                                            IncludeCurrentStateInAlarmText = CType(ObjArray(2 + i * ch + 13), Boolean)
                                        End If
                                        ' Level 7 adds the user name and password at 15 and 16;
                                        ' how the authentication type is chosen depends on whether
                                        ' the level reaches 12.
                                        If RecordCount >= 7 Then
                                            ' Level 12 replaces the Boolean at offset 14 with a
                                            ' named type at 22 ("Anonymous", "Username" or
                                            ' "Certificate") plus the certificate path and
                                            ' password at 23 and 24; an unknown name keeps
                                            ' Anonymous.
                                            If RecordCount >= 12 Then
                                                AuthenticationString = CType(ObjArray(2 + i * ch + 22), String)
                                                Select Case AuthenticationString
                                                    Case "Anonymous"
                                                        OPCAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
                                                    Case "Username"
                                                        OPCAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
                                                    Case "Certificate"
                                                        OPCAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Certificate
                                                End Select
                                                OPCUAPFXCertificateFilePath = CType(ObjArray(2 + i * ch + 23), String)
                                                OPCUAPFXCertificatePassword = CType(ObjArray(2 + i * ch + 24), String)
                                            Else
                                                ' Levels 7 to 11: True at offset 14 means user-name
                                                ' authentication, anything else anonymous.
                                                If CType(ObjArray(2 + i * ch + 14), Boolean) = True Then
                                                    OPCAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
                                                Else
                                                    OPCAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
                                                End If
                                            End If
                                            OPCUAUsername = CType(ObjArray(2 + i * ch + 15), String)
                                            OPCUAPassword = CType(ObjArray(2 + i * ch + 16), String)
                                        End If
                                        ' Levels 8, 9, 10 and 11 each add fields: include-events
                                        ' at 17, endpoint at 18, allow-invalid-certificate at 19,
                                        ' and the two document flags at 20 and 21.
                                        If RecordCount >= 8 Then
                                            OPCUAIncludeEvents = CType(ObjArray(2 + i * ch + 17), Boolean)
                                        End If
                                        If RecordCount >= 9 Then
                                            OPCUAEndPoint = CType(ObjArray(2 + i * ch + 18), String)
                                        End If
                                        If RecordCount >= 10 Then
                                            AllowInvalidCertificate = CType(ObjArray(2 + i * ch + 19), Boolean)
                                        End If
                                        If RecordCount >= 11 Then
                                            IncludeSourceNameInDocument = CType(ObjArray(2 + i * ch + 20), Boolean)
                                            IncludeConditionNameInDocument = CType(ObjArray(2 + i * ch + 21), Boolean)
                                        End If

                                        ' Keys are upper-cased, so names differing only in case
                                        ' share one entry. Since the collection was just cleared,
                                        ' an existing key can only come from an earlier record in
                                        ' this same payload, whose settings this later record
                                        ' overwrites.
                                        If AEOPCServers.ContainsKey(Server.ToUpper) Then
                                            OPCServer = CType(AEOPCServers.Item(Server.ToUpper), ClassAEOPCServer)
                                            OPCServer.AttributesToLog = TempAttributesToLog
                                            OPCServer.IncludeBlankConditionsAndSubConditionsInAlarmID = IncludeBlankConditionsAndSubConditionsInAlarmID
                                            OPCServer.ClassicOPC = ClassicOPC
                                            OPCServer.OPCUAServerURL = OPCUAServerURL
                                            OPCServer.OPCUAUseSecurity = OPCUAUseSecurity
                                            OPCServer.OPCUADomainNameSecurityOverride = OPCUADomainNameSecurityOverride
                                            OPCServer.OPCUAAuthenticationType = OPCAuthenticationType
                                            OPCServer.OPCUAUsername = OPCUAUsername
                                            OPCServer.OPCUAPassword = OPCUAPassword
                                            OPCServer.OPCUAPFXCertificateFilePath = OPCUAPFXCertificateFilePath
                                            OPCServer.OPCUAPFXCertificatePassword = OPCUAPFXCertificatePassword
                                            OPCServer.AlarmGroupStaticName = AlarmGroupStaticName
                                            OPCServer.AlarmGroupSource = AlarmGroupSource
                                            OPCServer.AlarmType = AlarmType
                                            OPCServer.IncludeSourceNameInAlarmText = IncludeSourceNameInAlarmText
                                            OPCServer.IncludeConditionNameInAlarmText = IncludeConditionNameInAlarmText
                                            OPCServer.IncludeMessageInAlarmText = IncludeMessageInAlarmText
                                            OPCServer.IncludeCurrentStateInAlarmText = IncludeCurrentStateInAlarmText
                                            OPCServer.IncludeSourceNameInDocument = IncludeSourceNameInDocument
                                            OPCServer.IncludeConditionNameInDocument = IncludeConditionNameInDocument
                                            OPCServer.OPCUAIncludeEvents = OPCUAIncludeEvents
                                            OPCServer.OPCUAEndPoint = OPCUAEndPoint
                                            OPCServer.AllowInvalidCertificate = AllowInvalidCertificate

                                        Else
                                            ' New servers are built from the parsed fields plus
                                            ' fixed trailing arguments, and TurnOnTimer is called
                                            ' before the instance is stored under its upper-cased
                                            ' name.
                                            OPCServer = New ClassAEOPCServer(Server, Nothing, IncludeBlankConditionsAndSubConditionsInAlarmID, ClassicOPC, OPCUAServerURL, OPCUAUseSecurity, OPCUADomainNameSecurityOverride, OPCAuthenticationType, OPCUAUsername, OPCUAPassword, OPCUAPFXCertificateFilePath, OPCUAPFXCertificatePassword, AlarmGroupStaticName, CType(AlarmGroupSource, Integer), CType(AlarmType, Integer), IncludeSourceNameInAlarmText, IncludeConditionNameInAlarmText, IncludeMessageInAlarmText, IncludeCurrentStateInAlarmText, OPCUAIncludeEvents, OPCUAEndPoint, AllowInvalidCertificate, IncludeSourceNameInDocument, IncludeConditionNameInDocument, False, ClassOASProperties.OPCUAIDTypes.Numeric, "2253", 0)
                                            OPCServer.TurnOnTimer()
                                            AEOPCServers.Add(Server.ToUpper, OPCServer)
                                        End If
                                    Next
                                ElseIf RecordCount >= 3 Then '4.4 to 4.49
                                    ' Level 3 records are three elements wide: name, attribute
                                    ' list and include-blank flag. Classic OPC is forced on, and
                                    ' new entries get fixed defaults for all OPC UA and alarm-text
                                    ' settings.
                                    For i = 0 To FieldCount - 1
                                        Server = CType(ObjArray(2 + i * 3), String)
                                        TempAttributesToLog = CType(ObjArray(2 + i * 3 + 1), String())
                                        IncludeBlankConditionsAndSubConditionsInAlarmID = CType(ObjArray(2 + i * 3 + 2), Boolean)

                                        If AEOPCServers.ContainsKey(Server.ToUpper) Then
                                            OPCServer = CType(AEOPCServers.Item(Server.ToUpper), ClassAEOPCServer)
                                            OPCServer.AttributesToLog = TempAttributesToLog
                                            OPCServer.IncludeBlankConditionsAndSubConditionsInAlarmID = IncludeBlankConditionsAndSubConditionsInAlarmID
                                            OPCServer.ClassicOPC = True

                                        Else
                                            OPCServer = New ClassAEOPCServer(Server, TempAttributesToLog, IncludeBlankConditionsAndSubConditionsInAlarmID, True, "", False, "", ClassOASProperties.OPCUAAuthenticationTypes.Anonymous, "", "", "", "", "OPC Alarm And Event", 0, 0, True, True, True, True, False, "", False, False, False, False, ClassOASProperties.OPCUAIDTypes.Numeric, "2253", 0)
                                            OPCServer.TurnOnTimer()
                                            AEOPCServers.Add(Server.ToUpper, OPCServer)

                                        End If
                                    Next
                                ElseIf RecordCount >= 2 Then 'Server list without attributes only - clients 4.3 or less started sending this
                                    ' Level 2 records are two elements wide, name and attribute
                                    ' list; new entries get True for the include-blank flag as
                                    ' well as the fixed defaults.
                                    For i = 0 To FieldCount - 1
                                        Server = CType(ObjArray(2 + i * 2), String)
                                        TempAttributesToLog = CType(ObjArray(2 + i * 2 + 1), String())
                                        If AEOPCServers.ContainsKey(Server.ToUpper) Then
                                            OPCServer = CType(AEOPCServers.Item(Server.ToUpper), ClassAEOPCServer)
                                            OPCServer.AttributesToLog = TempAttributesToLog
                                            OPCServer.ClassicOPC = True
                                        Else
                                            OPCServer = New ClassAEOPCServer(Server, TempAttributesToLog, True, True, "", False, "", ClassOASProperties.OPCUAAuthenticationTypes.Anonymous, "", "", "", "", "OPC Alarm And Event", 0, 0, True, True, True, True, False, "", False, False, False, False, ClassOASProperties.OPCUAIDTypes.Numeric, "2253", 0)
                                            OPCServer.TurnOnTimer()
                                            AEOPCServers.Add(Server.ToUpper, OPCServer)

                                        End If
                                    Next
                                Else 'No Longer Sending Server List
                                    For i = 0 To FieldCount - 1
                                        Server = CType(ObjArray(2 + i), String)
                                        If Not AEOPCServers.ContainsKey(Server.ToUpper) Then
                                            OPCServer = New ClassAEOPCServer(Server, Nothing, True, True, "", False, "", ClassOASProperties.OPCUAAuthenticationTypes.Anonymous, "", "", "", "", "OPC Alarm And Event", 0, 0, True, True, True, True, False, "", False, False, False, False, ClassOASProperties.OPCUAIDTypes.Numeric, "2253", 0)
                                            OPCServer.TurnOnTimer()
                                            AEOPCServers.Add(Server.ToUpper, OPCServer)

                                        End If
                                    Next
                                End If

                            End If
                        End SyncLock
                        ' Publishes the rebuilt list after the lock is released.
                        OASAEOPC.UpdateAEOPCServerListToSend()
                        If TempStr <> "" Then
                            RetStr(0) = "Error"
                            RetStr(1) = TempStr
                            Return RetStr
                        Else
                            RetStr2(0) = "Success"
                            Return RetStr2
                        End If

                    ' Imports host servers from CSV lines; Value must be a String() with at least
                    ' one line, under the AddRemoteSCADAHostServers permission.
                    Case "RemoteSCADAHostServersCSVImport" 'Remote SCADA Host Servers - CSV Import
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Adding Remote SCADA Host Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim CSVArray() As String

                        CSVArray = CType(Value, String())
                        If CSVArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid CSV Import Array for Adding Remote SCADA Host Servers"
                            Return RetStr
                        End If
                        If CSVArray.GetLength(0) < 1 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid CSV Array Size for Adding Remote SCADA Host Servers"
                            Return RetStr
                        End If

                        Return OASLDC.localCSVImportRemoteSCADAHostServers(CSVArray)

                    ' Imports AE OPC servers from CSV lines under the BrowseOPCServers permission,
                    ' with the same non-empty String() requirement.
                    Case "AEOPCServersCSVImport" 'AE OPC Servers - CSV Import
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Browsing or Adding AE OPC Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        Dim CSVArray() As String

                        CSVArray = CType(Value, String())
                        If CSVArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid CSV Import Array for Adding AE OPC Servers"
                            Return RetStr
                        End If
                        If CSVArray.GetLength(0) < 1 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid CSV Array Size for Adding AE OPC Servers"
                            Return RetStr
                        End If

                        Return OASAEOPC.localCSVImportAEOPCServers(CSVArray)

                    ' Loads the host-server configuration; Value goes uncast to the helper along
                    ' with False.
                    Case "LoadRemoteSCADAHostServersConfiguration" 'Load Remote SCADA Host Servers Configuration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Loading Remote SCADA Host Servers Configuration File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASLDC.localLoadRemoteSCADAHostServersConfiguration(Value, False)

                    ' Loads the AE OPC server configuration from Value under BrowseOPCServers.
                    Case "LoadAEOPCServersConfiguration" 'Load AE OPC Servers Configuration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Browsing or Loading AE OPC Servers Configuration File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASAEOPC.localLoadAEOPCServersConfiguration(Value)

                    ' Saves the host-server configuration to the location given by Value.
                    Case "SaveRemoteSCADAHostServersConfiguration" 'Save Remote SCADA Host Servers Configuration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving Remote SCADA Host Servers Configuration File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASLDC.localSaveRemoteSCADAHostServersConfiguration(Value)

                    ' Saves the AE OPC server configuration under BrowseOPCServers; the helper's
                    ' result is returned.
                    Case "SaveAEOPCServersConfiguration" 'Save AE OPC Servers Configuration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Browsing or Saving AE OPC Servers Configuration File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASAEOPC.localSaveAEOPCServersConfiguration(Value)

                    ' Always answers with an Error naming the product from OEMSettings; no
                    ' permission check runs and nothing changes.
                    Case "ReadOPCItems"
                        'This function is deprecated since classic OPC isn't supported on Linux
                        RetStr(0) = "Error"
                        RetStr(1) = "Cross-Platform " & OEMSettings.OEM_Short_Product_Name & " Engine does not support Classic OPC"
                        Return RetStr

                    ' Same fixed refusal for writes.
                    Case "WriteOPCItems"
                        'This function is deprecated since classic OPC isn't supported on Linux
                        RetStr(0) = "Error"
                        RetStr(1) = "Cross-Platform " & OEMSettings.OEM_Short_Product_Name & " Engine does not support Classic OPC"
                        Return RetStr

                    ' Retired trend settings: this case and the next two always return an Error
                    ' with guidance text and change nothing.
                    Case "DeleteTrendAllowedTimeFrameAndSampleRates" 'DeleteTrendAllowedTimeFrameAndSampleRates - no longer supported
                        RetStr(0) = "Error"
                        RetStr(1) = "Use Longest Allowed Trend Time Frame under Configure-Options-Trending"
                        Return RetStr

                    Case "AddTrendAllowedTimeFrameAndSampleRates" 'AddTrendAllowedTimeFrameAndSampleRates - no longer supported
                        RetStr(0) = "Error"
                        RetStr(1) = "This version of OPCSystems.NET now uses Longest Time Frame, Allowed Time Frame And Sample Rates are no longer applicable."
                        Return RetStr

                    Case "TrendAllowedTimeFrameAndSampleRates" 'TrendAllowedTimeFrameAndSampleRates - no longer supported
                        RetStr(0) = "Error"
                        RetStr(1) = "This version of OPCSystems.NET now uses Longest Time Frame, Allowed Time Frame And Sample Rates are no longer applicable."
                        Return RetStr

                    ' Applies driver interface properties from an Object() payload; the helper
                    ' receives the constants 1 and "" in its other two arguments.
                    Case "SetDriverInterfaceProperties"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDriverParameter", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Driver Parameters" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASDrivers.localSetDriverInterfaceProperties(CType(Value, Object()), 1, "")

                    ' Deletes a driver interface named by Value, a String. Two checks must pass:
                    ' the general DeleteDriver permission and CheckIfDriverOKToUpdate for that
                    ' specific driver.
                    Case "RemoveDriverInterface"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteDriver", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Deleting Driver" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ' RetMsg is handed to this check as well, but the error text for this
                        ' failure does not append it.
                        If OASSecurity.Securities.CheckIfDriverOKToUpdate(SecUserName, SecPasswordEncrypted, CType(Value, String), RetMsg) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Deleting Driver"
                            Return RetStr
                        End If
                        Dim delDriverResult As String()
                        delDriverResult = OASDrivers.localRemoveDriverInterface(CType(Value, String))
                        ' When transaction logging for configuration is on, a successful delete is
                        ' written to the transaction log with the driver and user names.
                        If OASLogs.m_LogTransactionsConfig AndAlso delDriverResult IsNot Nothing AndAlso delDriverResult(0) = "Success" Then OASLogs.LogTransaction("Driver Interface: " & Value.ToString() & " deleted by User: " & SecUserName)
                        Try
                            ' The audit event also fires only on success, inside its own empty
                            ' Try.
                            If delDriverResult IsNot Nothing AndAlso delDriverResult.Length > 0 AndAlso delDriverResult(0) = "Success" Then
                                OASConfig.EmitDeleteAttempt(SecUserName, True, "Drivers", New String() {CType(Value, String)})
                            End If
                        Catch
                        End Try
                        Return delDriverResult

                    ' Stores one named custom object. Access is granted when CheckIfValidUser
                    ' accepts the credentials; only when it does not is the SaveOptions permission
                    ' consulted, because AndAlso skips the second call.
                    Case "CustomObjectSetValue"
                        Dim RetMsg As String = ""
                        If OASSecurity.Securities.CheckIfValidUser(SecUserName, SecPasswordEncrypted) = False AndAlso OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Custom Objects" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim keyName As String
                        Dim val As Object
                        Dim obj As Object()
                        ' The read-modify-write of the collection runs under its lock; a Return
                        ' inside SyncLock still releases it.
                        SyncLock OASCustomObjects.m_colCustomObjects
                            obj = CType(Value, Object())
                            If obj Is Nothing Then
                                RetStr(0) = "Error"
                                RetStr(1) = "Object Array is null"
                                Return RetStr
                            End If
                            ' Value layout: 0 format marker (at least 1), 1 key name, 2 the value
                            ' itself, stored uncast. A marker below 1 stores nothing yet still
                            ' saves and reports Success.
                            If CType(obj(0), Integer) >= 1 Then
                                keyName = CType(obj(1), String)
                                val = obj(2)
                                ' Upsert: an existing key has its value replaced, a new key is
                                ' added.
                                If OASCustomObjects.m_colCustomObjects.ContainsKey(keyName) Then
                                    OASCustomObjects.m_colCustomObjects.Item(keyName) = val
                                Else
                                    OASCustomObjects.m_colCustomObjects.Add(keyName, val)
                                End If
                            End If
                        End SyncLock
                        ' Saved after the lock is released, on every path that gets past the
                        ' checks.
                        OASCustomObjects.localSaveCustomObjects()
                        RetStr2(0) = "Success"
                        Return RetStr2


                    ' Removes all custom objects and saves the empty collection, using the same
                    ' either-or access rule as the setter.
                    Case "CustomObjectClear"
                        Dim RetMsg As String = ""
                        If OASSecurity.Securities.CheckIfValidUser(SecUserName, SecPasswordEncrypted) = False AndAlso OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Clearing Custom Objects" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        SyncLock OASCustomObjects.m_colCustomObjects
                            OASCustomObjects.m_colCustomObjects.Clear()
                        End SyncLock
                        OASCustomObjects.localSaveCustomObjects()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Lists custom object names with no credential check. Keys "A" and "B" give
                    ' {"Success", "A", "B"} in the collection's own key order.
                    Case "CustomObjectGetNames"
                        Dim retarr() As String
                        SyncLock OASCustomObjects.m_colCustomObjects
                            ' Count + 1 slots: slot 0 for the status, the rest filled by CopyTo
                            ' starting at index 1.
                            ReDim retarr(OASCustomObjects.m_colCustomObjects.Count)
                            retarr(0) = "Success"
                            OASCustomObjects.m_colCustomObjects.Keys.CopyTo(retarr, 1)
                            ' Returning inside SyncLock releases the lock on the way out, so the
                            ' array is complete before the lock is released.
                            Return retarr
                        End SyncLock


                    ' Deletes the custom object whose key is Value, a String; a missing key is
                    ' reported as an error and nothing is saved.
                    Case "CustomObjectDeleteValue"
                        Dim RetMsg As String = ""
                        If OASSecurity.Securities.CheckIfValidUser(SecUserName, SecPasswordEncrypted) = False AndAlso OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Deleting Custom Objects" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim key As String
                        SyncLock OASCustomObjects.m_colCustomObjects
                            key = CType(Value, String)
                            If OASCustomObjects.m_colCustomObjects.ContainsKey(key) Then
                                OASCustomObjects.m_colCustomObjects.Remove(key)
                            Else
                                RetStr(0) = "Error"
                                RetStr(1) = "Custom Object does not exist"
                                Return RetStr
                            End If
                        End SyncLock
                        ' Saved only after a removal actually happened.
                        OASCustomObjects.localSaveCustomObjects()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Queues a client tag-data refresh request, wrapping the caller's credentials
                    ' with Value. Nothing is queued while the runtime is stopped, yet Success is
                    ' still returned.
                    Case "RefreshClientTagData"
                        If RuntimeStarted = True Then
                            OASClientTags.m_RefreshClientTagDataQueue.Enqueue(New ClassSetObjectWithUser(SecUserName, SecPasswordEncrypted, Value, False))
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Compressed form: Value is a Byte() that ClassAppCommandTranslator.FromBinary
                    ' turns back into an Object() before queuing.
                    Case "RefreshClientTagDataCompressed"
                        If RuntimeStarted = True Then
                            Dim values() As Object
                            ' Decode or cast failures are swallowed, so a bad payload is dropped
                            ' silently and the caller still gets Success.
                            Try
                                values = ClassAppCommandTranslator.FromBinary(CType(Value, Byte()))

                                ' When the decoded array has a seventh element, index 6 is forced
                                ' to 1 before queuing.
                                If values.GetLength(0) > 6 Then
                                    values(6) = 1
                                End If
                                OASClientTags.m_RefreshClientTagDataQueue.Enqueue(New ClassSetObjectWithUser(SecUserName, SecPasswordEncrypted, values, False))
                            Catch
                            End Try
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Collects a client's refresh request sent as several chunks and queues one
                    ' merged request when a chunk carrying the acknowledge-all flag arrives.
                    ' Chunks are grouped per user and per GUID, and a chunk with a new GUID
                    ' discards that user's pending chunks under every other GUID.
                    Case "RefreshClientTagDataCompressedIncremental"
                        If RuntimeStarted = True Then
                            Try

                                Dim values() As Object

                                values = ClassAppCommandTranslator.FromBinary(CType(Value, Byte()))

                                ' At least eight decoded elements are required. Layout: 0 format
                                ' code, 1 GUID, 2 user, 3 action (0 add, anything else delete), 4
                                ' tag names, 5 indexes; the acknowledge-all flag is element 8 for
                                ' code 3 and above, otherwise element 7.
                                If values IsNot Nothing AndAlso values.GetLength(0) >= 8 Then
                                    Dim code As Integer = CType(values(0), Integer)
                                    Dim guid As String = CType(values(1), String)
                                    Dim user As String = CType(values(2), String)
                                    Dim ackAll As Boolean
                                    If code >= 3 Then
                                        ackAll = CType(values(8), Boolean)
                                    Else
                                        ackAll = CType(values(7), Boolean)
                                    End If
                                    Dim itemsToRemove As New List(Of Object)
                                    ' The per-user dictionaries are created and pruned under this
                                    ' lock; each per-GUID buffer is a ConcurrentQueue.
                                    SyncLock m_IncrementalRefreshClientTagDataHashtable
                                        Dim userGUIDDic As Dictionary(Of String, Object)

                                        ' The first chunk from a user creates that user's GUID
                                        ' dictionary.
                                        If m_IncrementalRefreshClientTagDataHashtable.ContainsKey(user) Then
                                            userGUIDDic = CType(m_IncrementalRefreshClientTagDataHashtable(user), Dictionary(Of String, Object))
                                        Else
                                            userGUIDDic = New Dictionary(Of String, Object)
                                            m_IncrementalRefreshClientTagDataHashtable.Add(user, userGUIDDic)
                                        End If

                                        Dim QueueByGUID As ConcurrentQueue(Of Object)
                                        ' The first chunk for a GUID creates its queue.
                                        If userGUIDDic.ContainsKey(guid) Then
                                            QueueByGUID = CType(userGUIDDic(guid), ConcurrentQueue(Of Object))
                                        Else
                                            QueueByGUID = New ConcurrentQueue(Of Object)
                                            userGUIDDic.Add(guid, QueueByGUID)
                                        End If
                                        ' The current chunk is queued before any merge, so the
                                        ' acknowledge-all chunk's own tags are part of the merged
                                        ' result.
                                        QueueByGUID.Enqueue(values)

                                        ' Other GUIDs are collected first and removed in a second
                                        ' loop, rather than during the enumeration.
                                        For Each userGUID As KeyValuePair(Of String, Object) In userGUIDDic
                                            If userGUID.Key <> guid Then
                                                itemsToRemove.Add(userGUID.Key)
                                            End If
                                        Next
                                        For Each removeKey As String In itemsToRemove
                                            userGUIDDic.Remove(removeKey)
                                        Next
                                        ' Without acknowledge-all, the chunk simply waits in the
                                        ' queue for a later merge.
                                        If ackAll = True Then
                                            ' Format code 3 and above: the merged request has
                                            ' eight slots: 0 code, 1 user, 2 primary tag list, 3
                                            ' indexes, 4 deleted tags, and 5 to 7 copied from
                                            ' decoded elements 6, 7 and 10.
                                            If code > 2 Then
                                                Dim tagData As Object() = New Object(7) {}

                                                tagData(0) = values(0)
                                                tagData(1) = values(2)
                                                tagData(5) = values(6)
                                                tagData(6) = values(7)
                                                tagData(7) = values(10)
                                                Dim tagListAdd As New List(Of String)
                                                Dim indexListAdd As New List(Of Integer)
                                                Dim tagListDelete As New List(Of String)

                                                ' CopyWithoutRemove, decoded element 9, decides
                                                ' which list becomes slot 2 and whether delete
                                                ' chunks also contribute indexes.
                                                Dim CopyWithoutRemove As Boolean = CType(values(9), Boolean)
                                                ' Drains the queue in arrival order, appending add
                                                ' chunks' tags and indexes to the add lists and
                                                ' delete chunks' tags to the delete list.
                                                Do While QueueByGUID.Count > 0
                                                    Dim dequeued As Object = Nothing
                                                    QueueByGUID.TryDequeue(dequeued)
                                                    Dim deqObj As Object() = CType(dequeued, Object())
                                                    Dim action As Integer = CType(deqObj(3), Integer)
                                                    Dim tagArr As String() = CType(deqObj(4), String())
                                                    If action = 0 Then
                                                        Dim indexArr As Integer() = CType(deqObj(5), Integer())

                                                        For Each t As String In tagArr
                                                            tagListAdd.Add(t)
                                                        Next
                                                        For Each i As Integer In indexArr
                                                            indexListAdd.Add(i)
                                                        Next
                                                    Else
                                                        For Each t As String In tagArr
                                                            tagListDelete.Add(t)
                                                        Next

                                                        ' With CopyWithoutRemove set, delete chunks also
                                                        ' contribute their indexes from element 5.
                                                        If CopyWithoutRemove = True Then

                                                            Dim indexArr As Integer() = CType(deqObj(5), Integer())

                                                            For Each i As Integer In indexArr
                                                                indexListAdd.Add(i)

                                                            Next

                                                        End If
                                                    End If

                                                Loop
                                                ' Example: chunks add {A, B} with indexes {0, 1}
                                                ' then add {C} with index {2}, CopyWithoutRemove
                                                ' False: slot 2 = {A, B, C}, slot 3 = {0, 1, 2},
                                                ' slot 4 = {}.
                                                If CopyWithoutRemove = True Then
                                                    tagData(2) = tagListDelete.ToArray
                                                Else
                                                    tagData(2) = tagListAdd.ToArray
                                                End If
                                                tagData(3) = indexListAdd.ToArray
                                                tagData(4) = tagListDelete.ToArray
                                                ' The merged request enters the same refresh queue
                                                ' as the uncompressed case.
                                                OASClientTags.m_RefreshClientTagDataQueue.Enqueue(New ClassSetObjectWithUser(SecUserName, SecPasswordEncrypted, tagData, False))
                                            Else
                                                ' Format codes below 3: six slots: 0 code, 1 user, 2
                                                ' primary list, 3 deleted tags, 4 and 5 copied from
                                                ' decoded elements 5 and 6; indexes are not
                                                ' collected.
                                                Dim tagData As Object() = New Object(5) {}
                                                tagData(0) = values(0)
                                                tagData(1) = values(2)
                                                tagData(4) = values(5)
                                                tagData(5) = values(6)
                                                Dim tagListAdd As New List(Of String)
                                                Dim tagListDelete As New List(Of String)
                                                ' Decoded element 8 picks slot 2: the deleted-tag
                                                ' list when True, the added-tag list otherwise.
                                                Dim ackAllOnly As Boolean = CType(values(8), Boolean)
                                                Do While QueueByGUID.Count > 0
                                                    Dim dequeued As Object = Nothing
                                                    QueueByGUID.TryDequeue(dequeued)
                                                    Dim deqObj As Object() = CType(dequeued, Object())
                                                    Dim action As Integer = CType(deqObj(3), Integer)
                                                    Dim tagArr As String() = CType(deqObj(4), String())
                                                    ' Only tag names are merged in this format; element
                                                    ' 5 of each chunk is not read.
                                                    If action = 0 Then
                                                        For Each t As String In tagArr
                                                            tagListAdd.Add(t)
                                                        Next
                                                    Else
                                                        For Each t As String In tagArr
                                                            tagListDelete.Add(t)
                                                        Next
                                                    End If
                                                Loop
                                                If ackAllOnly = True Then
                                                    tagData(2) = tagListDelete.ToArray
                                                Else
                                                    tagData(2) = tagListAdd.ToArray
                                                End If
                                                tagData(3) = tagListDelete.ToArray
                                                OASClientTags.m_RefreshClientTagDataQueue.Enqueue(New ClassSetObjectWithUser(SecUserName, SecPasswordEncrypted, tagData, False))
                                            End If
                                        End If

                                    End SyncLock
                                End If

                            Catch
                            End Try
                        End If
                        ' Success is returned in every outcome, including a stopped runtime or a
                        ' payload that failed silently.
                        RetStr2(0) = "Success"
                        Return RetStr2


                    ' Refresh request where all tags share settings. After decoding, element 2 is
                    ' copied into element 4 when the format number in element 0 is 3.0 or higher,
                    ' otherwise into element 3.
                    Case "RefreshClientTagDataAllTagsSameCompressed"

                        If RuntimeStarted = True Then
                            Dim values() As Object
                            Try
                                values = ClassAppCommandTranslator.FromBinary(CType(Value, Byte()))
                                ' Example: element 0 = 3 with element 2 = X puts X into element 4;
                                ' element 0 = 2 puts X into element 3.
                                If CType(values(0), Double) >= 3.0 Then
                                    values(4) = values(2)
                                Else
                                    values(3) = values(2)
                                End If
                                ' As in the other compressed case, index 6 is forced to 1 when
                                ' present.
                                If values.GetLength(0) > 6 Then
                                    values(6) = 1
                                End If
                                OASClientTags.m_RefreshClientTagDataQueue.Enqueue(New ClassSetObjectWithUser(SecUserName, SecPasswordEncrypted, values, False))
                            Catch
                            End Try
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Uncompressed variant: Value is already an Object(), the same element 2 copy
                    ' applies, and index 6 is left unchanged.
                    Case "RefreshClientTagDataAllTagsSameByte"
                        If RuntimeStarted = True Then
                            Dim values() As Object
                            Try
                                values = CType(Value, Object())
                                If CType(values(0), Double) >= 3.0 Then
                                    values(4) = values(2)
                                Else
                                    values(3) = values(2)
                                End If
                                OASClientTags.m_RefreshClientTagDataQueue.Enqueue(New ClassSetObjectWithUser(SecUserName, SecPasswordEncrypted, values, False))
                            Catch
                            End Try
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Sets the maximum data-logging record count with a floor of 100, so a request
                    ' for 50 stores 100; SendMaximumDataLoggingRecords marks the new limit for
                    ' sending.
                    Case "MaximumDataLoggingRecords"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsMaximumDataLoggingRecords", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Maximum Data Logging Records" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        MaximumDataLoggingRecords = Convert.ToInt32(Value)
                        If MaximumDataLoggingRecords < 100 Then
                            MaximumDataLoggingRecords = 100
                        End If
                        RetStr2(0) = "Success"
                        SendMaximumDataLoggingRecords = True
                        Return RetStr2

                    ' Same floor of 100 and send flag for the alarm-logging record limit.
                    Case "MaximumAlarmLoggingRecords"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsMaximumAlarmLoggingRecords", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Maximum Alarm Logging Records" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        MaximumAlarmLoggingRecords = Convert.ToInt32(Value)
                        If MaximumAlarmLoggingRecords < 100 Then
                            MaximumAlarmLoggingRecords = 100
                        End If
                        SendMaximumAlarmLoggingRecords = True
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean option; the SetOptionsRetainAllRealtimeAlarms permission also guards
                    ' KeepAlarmsWhenDisabled and UpdateAlarmStatusWithoutAlarmTimeDelay.
                    Case "RetainAllRealtimeAlarms"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsRetainAllRealtimeAlarms", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Retain All Real-Time Alarms" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        RetainAllRealtimeAlarms = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean option under the retain-alarms permission.
                    Case "KeepAlarmsWhenDisabled"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsRetainAllRealtimeAlarms", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Keep Alarms When Disabled" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        KeepAlarmsWhenDisabled = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Hours stored as Integer with negatives raised to 0; Convert.ToInt32 rounds a
                    ' fractional number to the nearest integer, halves to even.
                    Case "RemoveOldAlarmsHours"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsRemoveOldAlarmsHours", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Remove Old Alarms Hours" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        RemoveOldAlarmsHours = Convert.ToInt32(Value)
                        If RemoveOldAlarmsHours < 0 Then
                            RemoveOldAlarmsHours = 0
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean option guarded by the OPC server watchdog-rate permission, as is its
                    ' time delay below.
                    Case "ReadValuesAfterWrite" 'ReadValuesAfterWrite
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionOPCServerWatchDogRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting ReadValuesAfterWrite" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ReadValuesAfterWrite = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Delay as Integer with negatives stored as 0;
                    ' NeedToSendReadValuesAfterWriteTimeDelay marks it for sending.
                    Case "ReadValuesAfterWriteTimeDelay" 'ReadValuesAfterWriteTimeDelay
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionOPCServerWatchDogRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting ReadValuesAfterWrite" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ReadValuesAfterWriteTimeDelay = Convert.ToInt32(Value)
                        If ReadValuesAfterWriteTimeDelay < 0 Then
                            ReadValuesAfterWriteTimeDelay = 0
                        End If
                        NeedToSendReadValuesAfterWriteTimeDelay = True
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Delay as Integer with negatives raised to 0, stored without any send flag.
                    Case "DelayForAlarmLoggingAndNotification"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsDelayForAlarmLoggingAndNotification", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Delay for Alarm Logging and Alarm Notification" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        DelayForAlarmLoggingAndNotification = Convert.ToInt32(Value)
                        If DelayForAlarmLoggingAndNotification < 0 Then
                            DelayForAlarmLoggingAndNotification = 0
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Same clamp to 0 as the previous case, under the same permission.
                    Case "DelayToProcessAlarmsOnStartup"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsDelayForAlarmLoggingAndNotification", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Delay To Process Alarms On Startup" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        DelayToProcessAlarmsOnStartup = Convert.ToInt32(Value)
                        If DelayToProcessAlarmsOnStartup < 0 Then
                            DelayToProcessAlarmsOnStartup = 0
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Always refused with an upgrade message; nothing changes.
                    Case "LicenseInfo"

                        RetStr(0) = "Error"
                        RetStr(1) = "Invalid version for licensing application, upgrade Configure " & OEMSettings.OEM_Short_Product_Name & " application."
                        Return RetStr

                    ' Licensing request forwarded with the credentials and Value to OASLicense,
                    ' which produces the result.
                    Case "LicenseInfo02"
                        Return OASLicense.localSetLicenseInfo2(SecUserName, SecPasswordEncrypted, Value)

                    ' Answers with the same upgrade error as LicenseInfo and changes nothing.
                    Case "H3n2Sh4Xew2t3SDGhwih3t48"
                        RetStr(0) = "Error"
                        RetStr(1) = "Invalid version for licensing application, upgrade Configure " & OEMSettings.OEM_Short_Product_Name & " application."
                        Return RetStr

                    ' Forwarded to OASLicense with the credentials and Value.
                    Case "MaintenanceUpdate"
                        Return OASLicense.localMaintenanceUpdate(SecUserName, SecPasswordEncrypted, Value)
                    ' Runs the chart history request and returns Success whatever the call
                    ' produced.
                    Case "HistoryChartDataWithCustomFields"
                        OASTrends.HistoryChartDataWithCustomFields(SecUserName, SecPasswordEncrypted, Value, False)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' The three alarm-history cases differ only in the fourth argument, 0, 1 or 2,
                    ' and each returns Success after the call.
                    Case "HistoryAlarmDataWithCustomFields"
                        OASAlarms.HistoryAlarmDataWithCustomFields(SecUserName, SecPasswordEncrypted, Value, 0, False, False, False, False)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    Case "HistoryAlarmDataWithCustomFieldsAndUser"
                        OASAlarms.HistoryAlarmDataWithCustomFields(SecUserName, SecPasswordEncrypted, Value, 1, False, False, False, False)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    Case "HistoryAlarmDataWithCustomFieldsAndUserAndFilter"
                        OASAlarms.HistoryAlarmDataWithCustomFields(SecUserName, SecPasswordEncrypted, Value, 2, False, False, False, False)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Boolean alarm option under its own permission.
                    Case "ClearHiAndLoAlarms"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsClearHiAndLoAlarms", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Clear Hi and Lo Alarms" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ClearHiAndLoAlarms = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' WriteWhenBad, IncludeQualityWithWrites and IgnoreOPCQualityFlags all use the
                    ' SetOptionsWriteWhenBad permission and store a Boolean.
                    Case "WriteWhenBad"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsWriteWhenBad", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Write Taget when Bad Quality" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        WriteWhenBad = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "IncludeQualityWithWrites"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsWriteWhenBad", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Write Taget when Bad Quality" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        IncludeQualityWithWrites = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "IgnoreOPCQualityFlags"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsWriteWhenBad", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Write Taget when Bad Quality" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        IgnoreOPCQualityFlags = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Value is converted to String and passed to ModuleCommon_Utils.UpdateOEMCode;
                    ' nothing else is stored here.
                    Case "OEMCode"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsOEMCode", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting OEM Code" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ModuleCommon_Utils.UpdateOEMCode(Convert.ToString(Value))
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Each of the four disk-buffering cases stores its value and raises both
                    ' LimitDiskBufferingSet and SendLimitDiskBufferingAndTime, marking the
                    ' buffering settings as set and due for sending.
                    Case "LimitDiskBuffering"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsLimitDiskBuffering", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Limit Disk Buffering" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        LimitDiskBuffering = Convert.ToBoolean(Value)
                        LimitDiskBufferingSet = True
                        SendLimitDiskBufferingAndTime = True
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' String setting; Convert.ToString turns Nothing into an empty string.
                    Case "BufferingDataSourceName"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsLimitDiskBuffering", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Limit Disk Buffering" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        BufferingDataSourceName = Convert.ToString(Value)
                        LimitDiskBufferingSet = True
                        SendLimitDiskBufferingAndTime = True
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "BufferingDatabaseName"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsLimitDiskBuffering", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Limit Disk Buffering" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        BufferingDatabaseName = Convert.ToString(Value)
                        LimitDiskBufferingSet = True
                        SendLimitDiskBufferingAndTime = True
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "DeleteBufferingIndexFiles"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsLimitDiskBuffering", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Limit Disk Buffering" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        DeleteBufferingIndexFiles = Convert.ToBoolean(Value)
                        LimitDiskBufferingSet = True
                        SendLimitDiskBufferingAndTime = True
                        RetStr2(0) = "Success"
                        Return RetStr2


                    ' Checks the SaveOptions permission and that Value is an Object() of at least
                    ' four elements; nothing from it is stored.
                    Case "WCFPortNumberEnableRemotingWCFFast"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ObjArray() As Object = CType(Value, Object())
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Values Array was empty"
                            Return RetStr
                        End If
                        If ObjArray.GetLength(0) < 4 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Values Array length was invalid"
                            Return RetStr
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Same shape check as the previous case, with nothing stored.
                    Case "WCFPortNumberEnableSecondPortWCFFast2"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ObjArray() As Object = CType(Value, Object())
                        If ObjArray Is Nothing Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Values Array was empty"
                            Return RetStr
                        End If
                        If ObjArray.GetLength(0) < 4 Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Values Array length was invalid"
                            Return RetStr
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean option guarded by the SetOptionAutoRuntime permission.
                    Case "EnableClassicTCP" 'EnableClassicTCP
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionAutoRuntime", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Enable Classic TCP" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        EnableClassicTCP = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Accepted with Success and no check or change, as is EnableRemoting.
                    Case "EnableWCF" 'EnableWCF - Remove legacy code for C++ client
                        RetStr2(0) = "Success"
                        Return RetStr2
                    Case "EnableRemoting" 'EnableRemoting - Remove legacy code for C++ client
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Permission check only; the port in Value is not stored.
                    Case "WCFPortNumber" 'WCFPortNumber
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting WCF Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Sets the main TCP port. The old and new values are compared and
                    ' NeedTCPRestart is raised only when they differ; the port file and the
                    ' options are written on every authorised call.
                    Case "TCPPortNumber" 'TCPPortNumber
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting TCP Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ChangedPort As Integer
                        ChangedPort = TCPPortNumber
                        TCPPortNumber = Convert.ToInt32(Value)
                        ' Example: old 100, new 200 raises the restart flag; sending 100 again
                        ' leaves it untouched.
                        If ChangedPort <> TCPPortNumber Then
                            'Restart the TCP Port
                            NeedTCPRestart = True
                        End If
                        ' Both writes happen even when the port is unchanged.
                        WriteTCPPortNumberToFile()
                        OASOptions.localSaveOptions()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Backup port: same change detection, raising NeedBackupRestart, then an
                    ' options save; no port file is written.
                    Case "BackupPortNumber"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting TCP Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ChangedPort As Integer
                        ChangedPort = BackupPortNumber
                        BackupPortNumber = Convert.ToInt32(Value)
                        If ChangedPort <> BackupPortNumber Then
                            'Restart the TCP Port
                            NeedBackupRestart = True
                        End If
                        OASOptions.localSaveOptions()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Permission check only; nothing is stored.
                    Case "WCFFast" 'WCFFast
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting WCF Fast Communications" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Accepted with Success and no check.
                    Case "ClientEnableRemoting" 'WCCClientEnableRemoting - Legacy Code for .NET Framework Code
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Permission check only; nothing is stored.
                    Case "ClientWCFPortNumber" 'ClientWCFPortNumber
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting WCF Port Number" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Changes the service account name. The comparison runs before assignment, so
                    ' the refreshes below happen only when the name really changed.
                    Case "ServiceUserName" 'Service UserName
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsServiceUserName", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Service User Name" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim Name As String = Convert.ToString(Value)
                        Dim Sendit As Boolean = False
                        If ModuleCommon.ServiceUserName <> Name Then
                            Sendit = True
                        End If
                        ModuleCommon.ServiceUserName = Name
                        RetStr2(0) = "Success"
                        ' On a change, remote logging groups, remote route groups and all clients
                        ' are refreshed, and the MQTT server's user is updated when that server
                        ' exists.
                        If Sendit Then
                            OASDataLog.DBs.RefreshAllRemoteLoggingGroups(False)
                            OASDataRoute.DataRoutes.RefreshAllRemoteRouteGroups(False)
                            OASClientTags.RefreshAllClients()
                            If OASMQTT.m_Server IsNot Nothing Then OASMQTT.m_Server.UpdateUser()
                        End If
                        Return RetStr2
                    ' Same change detection and refresh sequence as ServiceUserName, for the
                    ' encrypted service password.
                    Case "EncryptedServicePassword" 'Service Password
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsEncryptedServicePassword", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Service Password" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim Pass As String = Convert.ToString(Value)
                        Dim Sendit As Boolean = False
                        If ModuleCommon.EncryptedServicePassword <> Pass Then
                            Sendit = True
                        End If
                        ModuleCommon.EncryptedServicePassword = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        If Sendit Then
                            OASDataLog.DBs.RefreshAllRemoteLoggingGroups(False)
                            OASDataRoute.DataRoutes.RefreshAllRemoteRouteGroups(False)
                            OASClientTags.RefreshAllClients()
                            If OASMQTT.m_Server IsNot Nothing Then OASMQTT.m_Server.UpdateUser()
                        End If
                        Return RetStr2

                    ' Stored as Double with values below 1 raised to 1, then marked as set and due
                    ' for sending with the other buffering settings.
                    Case "LimitDiskBufferingTime"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsLimitDiskBufferingTime", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Limit Disk Buffering Time" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        LimitDiskBufferingTime = Convert.ToDouble(Value)
                        If LimitDiskBufferingTime < 1 Then
                            LimitDiskBufferingTime = 1
                        End If
                        LimitDiskBufferingTimeSet = True
                        SendLimitDiskBufferingAndTime = True
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Stored as Double with no bounds.
                    Case "LongestAllowedTrendTimeFrame"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAllowedTimeFrameSampleRates", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Longest Allowed Trend Time Frame" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        LongestAllowedTrendTimeFrame = Convert.ToDouble(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Boolean trend option under the time-frame permission.
                    Case "TrendStepped"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAllowedTimeFrameSampleRates", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Enable Stepped Trend" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        TrendStepped = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Integer with a floor of 1.
                    Case "TrendNumberOfSteps"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAllowedTimeFrameSampleRates", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Number of Trend Steps" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        TrendNumberOfSteps = Convert.ToInt32(Value)
                        If TrendNumberOfSteps < 1 Then
                            TrendNumberOfSteps = 1
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Integer with a floor of 30: a request for 10 stores 30.
                    Case "ClientPacketRate"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsClientPacketRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Client Packet Rate" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ClientPacketRate = Convert.ToInt32(Value)
                        If ClientPacketRate < 30 Then
                            ClientPacketRate = 30
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Integer with negatives stored as 0.
                    Case "WebsocketUpdateRate"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsClientPacketRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Websocket Update Rate" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        WebsocketUpdateRate = Convert.ToInt32(Value)
                        If WebsocketUpdateRate < 0 Then
                            WebsocketUpdateRate = 0
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' CType on Object converts a Boolean or a "True"/"False" string; other input
                    ' ends in the exception handler.
                    Case "EnableHistoryDateFormat"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        EnableHistoryDateFormat = CType(Value, Boolean)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Stored as a String.
                    Case "HistoryDateFormat"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        HistoryDateFormat = CType(Value, String)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Stored as Integer without bounds.
                    Case "MaxDBConnections"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        MaxDBConnections = CType(Value, Integer)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Sets OverrideDataLogServerNames and, when it changed, raises both
                    ' SendAllDBConnParameters flags.
                    Case "OverrideDataLogServerNames"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ChangedDataLogServer As Boolean = False
                        ' Change is detected by comparing string forms: CStr of the stored Boolean
                        ' ("True" or "False") against CStr of Value, so True sent over a stored
                        ' False counts as a change.
                        If CStr(ModuleCommon.OverrideDataLogServerNames) <> CStr(Value) Then
                            ChangedDataLogServer = True
                        End If
                        ModuleCommon.OverrideDataLogServerNames = CType(Value, Boolean)
                        If ChangedDataLogServer Then
                            ModuleCommon.SendAllDBConnParameters_45 = True
                            ModuleCommon.SendAllDBConnParameters_Local = True
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Same change detection on the server name; an unchanged name raises no flags.
                    Case "DataLogServerName"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ChangedDataLogServer As Boolean = False
                        If ModuleCommon.DataLogServerName <> CType(Value, String) Then
                            ChangedDataLogServer = True
                        End If
                        ModuleCommon.DataLogServerName = CType(Value, String)
                        If ChangedDataLogServer Then
                            ModuleCommon.SendAllDBConnParameters_45 = True
                            ModuleCommon.SendAllDBConnParameters_Local = True
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Permission check only; nothing is stored.
                    Case "ClientMaximumValuesPerPacket"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsClientPacketRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Maximum Values Per Client Packet" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean on OASLDC.
                    Case "DisableRemoteSCADAHosting"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Live Data Cloud Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLDC.DisableRemoteSCADAHosting = CType(Value, Boolean)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Rebuilds the allowed hosting-name set from a String(). Each name is
                    ' upper-cased for both key and value, so "Plant" and "PLANT" collapse into one
                    ' entry.
                    Case "AllowedRemoteSCADAHostingNames"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Live Data Cloud Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim HostNames() As String
                        HostNames = CType(Value, String())
                        Dim hostName As String
                        ' Cleared and refilled under the set's lock, so threads that take the lock
                        ' never see a half-built set.
                        SyncLock OASLDC.AllowedRemoteSCADAHostingNames
                            OASLDC.AllowedRemoteSCADAHostingNames.Clear()
                            For Each hostName In HostNames
                                If OASLDC.AllowedRemoteSCADAHostingNames.ContainsKey(hostName.ToUpper) = False Then
                                    OASLDC.AllowedRemoteSCADAHostingNames.Add(hostName.ToUpper, hostName.ToUpper)
                                End If
                            Next
                        End SyncLock
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Replaces the node names to acknowledge. Nothing clears it to a zero-length
                    ' array; otherwise names are de-duplicated ignoring case, keeping the first
                    ' spelling.
                    Case "RemoteServicesToAck"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Live Data Cloud Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim NodeNames() As String
                        NodeNames = CType(Value, String())
                        If NodeNames Is Nothing Then
                            ' ReDim to -1 creates an empty array rather than leaving Nothing.
                            ReDim NetworkNodesToAckRedudantServices(-1)
                        Else
                            Dim newList As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                            Dim nodeName As String
                            For Each nodeName In NodeNames
                                ' Example: {"a", "A", "b"} yields {"a", "b"}.
                                If Not newList.ContainsKey(nodeName.ToUpper) Then
                                    newList.Add(nodeName.ToUpper, nodeName)
                                End If
                            Next

                            ' Sized to the distinct count and filled from the dictionary values,
                            ' which hold the original spellings.
                            ReDim NetworkNodesToAckRedudantServices(newList.Count - 1)
                            newList.Values.CopyTo(NetworkNodesToAckRedudantServices, 0)
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Replaces the browse node list and rewrites NetworkNodes.txt when the list
                    ' changed. Value is a String() or Nothing.
                    Case "BrowseNetworkNodes"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRemoteSCADAHostServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Live Data Cloud Servers" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim NodeNames() As String
                        NodeNames = CType(Value, String())

                        Dim currentNodes As New Dictionary(Of String, Object)
                        Dim nodeName As String
                        ' Snapshot of the current non-blank names, keyed exactly as stored, taken
                        ' before the list is replaced.
                        For Each nodeName In BrowseNetworkNodes
                            If nodeName <> "" AndAlso Not currentNodes.ContainsKey(nodeName) Then
                                currentNodes.Add(nodeName, nodeName)
                            End If
                        Next

                        Dim newNodes As Dictionary(Of String, Object)
                        If NodeNames Is Nothing Then
                            ' Nothing empties the list.
                            ReDim BrowseNetworkNodes(-1)
                        Else

                            newNodes = New Dictionary(Of String, Object)
                            For Each nodeName In NodeNames
                                ' Blank names and "localhost" in any case are dropped; the rest
                                ' are de-duplicated ignoring case, keeping the first spelling.
                                If nodeName <> "" And nodeName.ToLower <> "localhost" Then
                                    If Not newNodes.ContainsKey(nodeName.ToUpper) Then
                                        newNodes.Add(nodeName.ToUpper, nodeName)
                                    End If
                                End If
                            Next
                            ReDim BrowseNetworkNodes(newNodes.Count - 1)
                            newNodes.Values.CopyTo(BrowseNetworkNodes, 0)
                        End If
                        Dim Changed As Boolean
                        Try
                            Changed = False
                            ' Changed when the counts differ or a new name is missing from the
                            ' snapshot. The lookup is case-sensitive: stored "PC1" replaced by
                            ' "pc1" counts as a change and rewrites the file.
                            If BrowseNetworkNodes.GetLength(0) <> currentNodes.Count Then
                                Changed = True
                            Else
                                For Each nodeName In BrowseNetworkNodes
                                    If nodeName <> "" AndAlso Not currentNodes.ContainsKey(nodeName) Then
                                        Changed = True
                                    End If
                                Next
                            End If
                            If Changed Then
                                'Save New List

                                Dim sWriter As StreamWriter = Nothing
                                Try
                                    ' Opened with append False, so the file under baseDir is
                                    ' overwritten with one name per line.
                                    sWriter = New StreamWriter(OASSystem.baseDir & "NetworkNodes.txt", False)
                                    For Each nodeName In BrowseNetworkNodes
                                        If nodeName <> "" Then
                                            sWriter.WriteLine(nodeName)
                                        End If
                                    Next
                                    sWriter.Close()
                                Catch ex As Exception
                                    ' On a write error the writer is closed if it was opened and
                                    ' the error is dropped; the call still returns Success.
                                    Try
                                        If sWriter IsNot Nothing Then
                                            sWriter.Close()
                                        End If
                                    Catch

                                    End Try
                                End Try

                            End If
                        Catch ex As Exception
                        End Try
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Permission check only; nothing is stored.
                    Case "ClientMaximumTagsPerRequest"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsClientPacketRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Maximum Tags Per Client Request" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Clamped to 5..30: 2 stores 5, 45 stores 30, 10 stores 10.
                    Case "ClientWatchDogRate"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsClientPacketRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Client Watchdog Rate" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ClientWatchDogRate = Convert.ToInt32(Value)
                        If ClientWatchDogRate < 5 Then
                            ClientWatchDogRate = 5
                        End If
                        If ClientWatchDogRate > 30 Then
                            ClientWatchDogRate = 30
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Permission check only; nothing is stored.
                    Case "ClientPostOnlyLatestValue"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsClientPacketRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Client Post Only Latest Value" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean; setting it to False also raises CheckForAlarmUpdateWithDelay.
                    Case "UpdateAlarmStatusWithoutAlarmTimeDelay"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsRetainAllRealtimeAlarms", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Update Alarm Status Without Alarm Time Delay" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        UpdateAlarmStatusWithoutAlarmTimeDelay = Convert.ToBoolean(Value)
                        If UpdateAlarmStatusWithoutAlarmTimeDelay = False Then
                            CheckForAlarmUpdateWithDelay = True
                        End If

                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "IncludeOPCErrorsInAlarms"
                        ' Value is overwritten with False before anything else, so the stored flag
                        ' always ends False whatever the caller sent.
                        Value = False
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsIncludeOPCErrorsInAlarms", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Include OPC Errors In Alarms" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim clearAlarms As Boolean = False
                        Dim tempIncOPCErrorsInAlarms As Boolean = Convert.ToBoolean(Value)
                        ' Alarms are queued for clearing only on a True-to-False transition.
                        If tempIncOPCErrorsInAlarms = False Then
                            If IncludeOPCErrorsInAlarms = True Then
                                clearAlarms = True
                            End If
                        End If
                        IncludeOPCErrorsInAlarms = tempIncOPCErrorsInAlarms
                        If clearAlarms Then

                            ' Queues the "OPC" alarm type for clearing once; the ContainsKey guard
                            ' keeps a repeat call from adding it twice.
                            SyncLock OASAlarms.m_ClearAlarmsWithSpecificTypeList
                                If Not OASAlarms.m_ClearAlarmsWithSpecificTypeList.ContainsKey("OPC") Then
                                    OASAlarms.m_ClearAlarmsWithSpecificTypeList.Add("OPC", "OPC")
                                End If
                            End SyncLock
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean option under the include-OPC-errors permission.
                    Case "ClassicRSLinxFix"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsIncludeOPCErrorsInAlarms", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Classic RSLinx Fix" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ClassicRSLinxFix = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean option.
                    Case "IncludeOPCErrorsInErrorLog"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsIncludeOPCErrorsInErrorLog", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Include OPC Errors In Error Log" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        IncludeOPCErrorsInErrorLog = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "IncludeTagErrorsInAlarms"
                        ' Same pattern as IncludeOPCErrorsInAlarms: Value forced to False, and a
                        ' True-to-False transition queues the "Tag Client" alarm type for clearing
                        ' once.
                        Value = False
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsIncludeTagErrorsInAlarms", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Include Tag Errors In Alarms" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim clearAlarms As Boolean = False
                        Dim tempIncTagErrorsInAlarms As Boolean = Convert.ToBoolean(Value)
                        If tempIncTagErrorsInAlarms = False Then
                            If IncludeTagErrorsInAlarms = True Then
                                clearAlarms = True
                            End If
                        End If
                        IncludeTagErrorsInAlarms = tempIncTagErrorsInAlarms
                        If clearAlarms Then
                            SyncLock OASAlarms.m_ClearAlarmsWithSpecificTypeList
                                If Not OASAlarms.m_ClearAlarmsWithSpecificTypeList.ContainsKey("Tag Client") Then
                                    OASAlarms.m_ClearAlarmsWithSpecificTypeList.Add("Tag Client", "Tag Client")
                                End If
                            End SyncLock
                        End If

                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean option.
                    Case "IncludeTagErrorsInErrorLog"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsIncludeTagErrorsInErrorLog", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Include Tag Errors In Error Log" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        IncludeTagErrorsInErrorLog = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Error-log cleanup: this flag and the day count below are stored on OASLogs,
                    ' the day count without bounds.
                    Case "DeleteLogErrors"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsDeleteLogErrors", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Delete Log Errors" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLogs.DeleteLogErrors = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "DeleteLogErrorsDays"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsDeleteLogErrorsDays", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Delete Log Errors Days" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLogs.DeleteLogErrorsDays = Convert.ToInt32(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Same pair of settings for the OPC error log.
                    Case "DeleteLogOPCErrors"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsDeleteLogErrors", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Delete Log Errors" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLogs.DeleteLogOPCErrors = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    Case "DeleteLogOPCErrorsDays"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsDeleteLogErrorsDays", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Delete Log Errors Days" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLogs.DeleteLogOPCErrorsDays = Convert.ToInt32(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Same pair for the transaction log under the log-transactions permission.
                    Case "DeleteLogTransactions"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLogTransactions", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Delete Log Errors" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        DeleteLogTransactions = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    Case "DeleteLogTransactionsDays"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLogTransactions", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Delete Log Errors Days" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        DeleteLogTransactionsDays = Convert.ToInt32(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2


                    ' Turns the retained-values file on or off, then calls
                    ' CheckIfRetainValuesDirectoryExists for the current path.
                    Case "EnableRetainValuesFile" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASRetainValues.EnableRetainValuesFile = Convert.ToBoolean(Value)
                        OASRetainValues.CheckIfRetainValuesDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Same pattern for retained shelves.
                    Case "EnableRetainShelvesFile"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASRetainShelves.EnableRetainShelvesFile = Convert.ToBoolean(Value)
                        OASRetainShelves.CheckIfDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Sets the retained-values file path. A path ending in the platform separator
                    ' is treated as a folder and gets a default name: with "/" as separator,
                    ' "/data/" becomes "/data/" & OEM_Short_Product_Name & ".RealTimeValues".
                    Case "RetainValuesFilePath" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsRetainAlarmsFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Retain Alarms File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASRetainValues.RetainValuesFilePath = Convert.ToString(Value)
                        If OASRetainValues.RetainValuesFilePath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                            OASRetainValues.RetainValuesFilePath &= OEMSettings.OEM_Short_Product_Name & ".RealTimeValues"
                        End If
                        OASRetainValues.CheckIfRetainValuesDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Sets the retain interval in hours; RetainValuesFrequencyOld holds the new
                    ' value, and negatives become 0.
                    Case "RetainValuesFrequency" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ChangedFrequency As Boolean = False
                        Dim RetainValuesFrequencyOld As Integer = Convert.ToInt32(Value)
                        If RetainValuesFrequencyOld < 0 Then
                            RetainValuesFrequencyOld = 0
                        End If

                        ' Change is detected before assignment, so the schedule is reset only when
                        ' the interval actually changes.
                        If RetainValuesFrequencyOld <> OASRetainValues.RetainValuesFrequency Then
                            ChangedFrequency = True
                        End If
                        OASRetainValues.RetainValuesFrequency = RetainValuesFrequencyOld
                        If ChangedFrequency = True Then
                            If OASRetainValues.RetainValuesFrequency > 0 Then
                                ' With a positive interval, the last-run time comes from
                                ' GetBaseDate with the current UTC time and the interval in
                                ' milliseconds: 2 hours gives 7,200,000. The product is Integer,
                                ' so intervals above 596 hours overflow into the exception
                                ' handler.
                                OASRetainValues.m_RetainValuesFrequencyLastTime = GetBaseDate(DateTime.UtcNow, OASRetainValues.RetainValuesFrequency * 3600 * 1000)
                            End If
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Enables the time-on and count file and checks its directory.
                    Case "EnableTimeOnAndCountFile" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsEnableTimeOnAndCountFile", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Eanble Time On and Counts File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASTimeOnAndCounts.EnableTimeOnAndCountFile = Convert.ToBoolean(Value)
                        OASTimeOnAndCounts.CheckIfRetainTimeOnAndCountDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Folder paths get the default name ending in ".TimesAndCounts", as in
                    ' RetainValuesFilePath.
                    Case "TimeOnAndCountFilePath" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsTimeOnAndCountFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Time On and Counts File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASTimeOnAndCounts.TimeOnAndCountFilePath = Convert.ToString(Value)
                        If OASTimeOnAndCounts.TimeOnAndCountFilePath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                            OASTimeOnAndCounts.TimeOnAndCountFilePath &= OEMSettings.OEM_Short_Product_Name & ".TimesAndCounts"
                        End If
                        OASTimeOnAndCounts.CheckIfRetainTimeOnAndCountDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Same hour-based handling as RetainValuesFrequency, resetting
                    ' m_RetainTimeOnAndCountFrequencyLastTime when the interval changes to a
                    ' positive value.
                    Case "RetainTimeOnAndCountFrequency" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ChangedRetainTimeOnAndCountFrequency As Boolean = False
                        Dim RetainTimeOnAndCountFrequencyOld As Integer = Convert.ToInt32(Value)
                        If RetainTimeOnAndCountFrequencyOld < 0 Then
                            RetainTimeOnAndCountFrequencyOld = 0
                        End If

                        If RetainTimeOnAndCountFrequencyOld <> OASTimeOnAndCounts.RetainTimeOnAndCountFrequency Then
                            ChangedRetainTimeOnAndCountFrequency = True
                        End If
                        OASTimeOnAndCounts.RetainTimeOnAndCountFrequency = RetainTimeOnAndCountFrequencyOld
                        If ChangedRetainTimeOnAndCountFrequency = True Then
                            If OASTimeOnAndCounts.RetainTimeOnAndCountFrequency > 0 Then
                                OASTimeOnAndCounts.m_RetainTimeOnAndCountFrequencyLastTime = GetBaseDate(DateTime.UtcNow, OASTimeOnAndCounts.RetainTimeOnAndCountFrequency * 3600 * 1000)
                            End If
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Enables retained totals and checks their directory.
                    Case "EnableRetainTotals" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASTotals.EnableRetainTotals = Convert.ToBoolean(Value)
                        OASTotals.CheckIfRetainTotalsDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Folder paths get the ".Totals" default file name.
                    Case "TotalsFilePath" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASTotals.TotalsFilePath = Convert.ToString(Value)
                        If OASTotals.TotalsFilePath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                            OASTotals.TotalsFilePath &= OEMSettings.OEM_Short_Product_Name & ".Totals"
                        End If
                        OASTotals.CheckIfRetainTotalsDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Hour interval for totals, with the same clamp, change detection and
                    ' last-time reset.
                    Case "RetainTotalsFrequency" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ChangedRetainTotalsFrequency As Boolean = False
                        Dim RetainTotalsFrequencyOld As Integer = Convert.ToInt32(Value)
                        If RetainTotalsFrequencyOld < 0 Then
                            RetainTotalsFrequencyOld = 0
                        End If

                        If RetainTotalsFrequencyOld <> OASTotals.RetainTotalsFrequency Then
                            ChangedRetainTotalsFrequency = True
                        End If
                        OASTotals.RetainTotalsFrequency = RetainTotalsFrequencyOld
                        If ChangedRetainTotalsFrequency = True Then
                            If OASTotals.RetainTotalsFrequency > 0 Then
                                OASTotals.m_RetainTotalsFrequencyLastTime = GetBaseDate(DateTime.UtcNow, OASTotals.RetainTotalsFrequency * 3600 * 1000)
                            End If
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Enables the retained trends file and checks its directory.
                    Case "EnableRetainTrendsFile" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsEnableRetainTrendsFile", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Enable Retain Trends File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASTrends.EnableRetainTrendsFile = Convert.ToBoolean(Value)
                        OASTrends.CheckIfRetainTrendsDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Folder paths get the ".RealTimeTrends" default file name.
                    Case "RetainTrendsFilePath" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsRetainTrendsFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Retain Trends File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASTrends.RetainTrendsFilePath = Convert.ToString(Value)
                        If OASTrends.RetainTrendsFilePath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                            OASTrends.RetainTrendsFilePath &= OEMSettings.OEM_Short_Product_Name & ".RealTimeTrends"
                        End If
                        OASTrends.CheckIfRetainTrendsDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Hour interval for trends, handled like the other retain intervals.
                    Case "RetainTrendsFrequency" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ChangedRetainTrendsFrequency As Boolean = False
                        Dim RetainTrendsFrequencyOld As Integer = Convert.ToInt32(Value)
                        If RetainTrendsFrequencyOld < 0 Then
                            RetainTrendsFrequencyOld = 0
                        End If

                        If RetainTrendsFrequencyOld <> OASTrends.RetainTrendsFrequency Then
                            ChangedRetainTrendsFrequency = True
                        End If
                        OASTrends.RetainTrendsFrequency = RetainTrendsFrequencyOld
                        If ChangedRetainTrendsFrequency = True Then
                            If OASTrends.RetainTrendsFrequency > 0 Then
                                OASTrends.m_RetainTrendsFrequencyLastTime = GetBaseDate(DateTime.UtcNow, OASTrends.RetainTrendsFrequency * 3600 * 1000)
                            End If
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Enables the retained alarms file and checks its directory.
                    Case "EnableRetainAlarmsFile" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsEnableRetainAlarmsFile", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Enable Retain Alarms File" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASAlarms.EnableRetainAlarmsFile = Convert.ToBoolean(Value)
                        OASAlarms.CheckIfRetainAlarmsDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Folder paths get the ".RealTimeAlarms" default file name.
                    Case "RetainAlarmsFilePath" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsRetainAlarmsFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Retain Alarms File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASAlarms.RetainAlarmsFilePath = Convert.ToString(Value)
                        If OASAlarms.RetainAlarmsFilePath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                            OASAlarms.RetainAlarmsFilePath &= OEMSettings.OEM_Short_Product_Name & ".RealTimeAlarms"
                        End If
                        OASAlarms.CheckIfRetainAlarmsDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Hour interval for alarms, handled like the other retain intervals.
                    Case "RetainAlarmsFrequency" 'From Edit Options
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ChangedRetainAlarmsFrequency As Boolean = False
                        Dim RetainAlarmsFrequencyOld As Integer = Convert.ToInt32(Value)
                        If RetainAlarmsFrequencyOld < 0 Then
                            RetainAlarmsFrequencyOld = 0
                        End If

                        If RetainAlarmsFrequencyOld <> OASAlarms.RetainAlarmsFrequency Then
                            ChangedRetainAlarmsFrequency = True
                        End If
                        OASAlarms.RetainAlarmsFrequency = RetainAlarmsFrequencyOld
                        If ChangedRetainAlarmsFrequency = True Then
                            If OASAlarms.RetainAlarmsFrequency > 0 Then
                                OASAlarms.m_RetainAlarmsFrequencyLastTime = GetBaseDate(DateTime.UtcNow, OASAlarms.RetainAlarmsFrequency * 3600 * 1000)
                            End If
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Stores the buffer-to-disk flag, marks it set and due for the database
                    ' service, and checks the buffer directory.
                    Case "StoreDataLogBufferToDisk" 'StoreDataLogBufferToDisk
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsStoreDataLogBufferToDisk", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Store Data Log Buffer to Disk" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASStoreAndForward.StoreDataLogBufferToDisk = Convert.ToBoolean(Value)
                        StoreDataLogBufferToDiskSet = True
                        SendDataLogBufferToDiskAndPathToDatabaseService = True
                        OASStoreAndForward.CheckIfBufferDirectoryExists()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Sets the buffer path and derives StoreDataLogBufferPathToUse, the path
                    ' actually used.
                    Case "StoreDataLogBufferPath" 'StoreDataLogBufferPath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionsStoreDataLogBufferPath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Store Data Log Buffer Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASStoreAndForward.StoreDataLogBufferPath = Convert.ToString(Value)
                        ' A single leading backslash, not a UNC "\\" prefix, means relative to
                        ' baseDir: the backslash is dropped and the remaining separators converted
                        ' to the platform's.
                        If OASStoreAndForward.StoreDataLogBufferPath.StartsWith("\") AndAlso (Not OASStoreAndForward.StoreDataLogBufferPath.StartsWith("\\")) Then
                            ' Example with "/" as separator: "\Buffer\Data" becomes baseDir &
                            ' "Buffer/Data"; with "\" forward slashes are converted instead.
                            If System.IO.Path.DirectorySeparatorChar = "\" Then
                                OASStoreAndForward.StoreDataLogBufferPathToUse = OASSystem.baseDir & OASStoreAndForward.StoreDataLogBufferPath.Remove(0, 1).Replace("/", System.IO.Path.DirectorySeparatorChar)
                            Else
                                OASStoreAndForward.StoreDataLogBufferPathToUse = OASSystem.baseDir & OASStoreAndForward.StoreDataLogBufferPath.Remove(0, 1).Replace("\", System.IO.Path.DirectorySeparatorChar)
                            End If
                        Else
                            ' Absolute and UNC paths are used unchanged.
                            OASStoreAndForward.StoreDataLogBufferPathToUse = OASStoreAndForward.StoreDataLogBufferPath
                        End If
                        StoreDataLogBufferPathSet = True
                        SendDataLogBufferToDiskAndPathToDatabaseService = True
                        OASStoreAndForward.CheckIfBufferDirectoryExists()
                        RetStr2(0) = "Success"

                        Return RetStr2

                    ' Boolean on OASTags.
                    Case "LoadDefaultTagConfiguration" 'LoadDefaultTagConfiguration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLoadDefaultTagConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default Tag Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASTags.m_LoadDefaultTagConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "TagConfigurationFilePath" 'TagConfigurationFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionTagConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default Tag Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASTags.m_TagConfigurationFilePath = Convert.ToString(Value)
                        ' The literal "ConfigFiles" is stored as an empty path.
                        If OASTags.m_TagConfigurationFilePath = "ConfigFiles" Then
                            OASTags.m_TagConfigurationFilePath = ""
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Permission check only; the path is not stored.
                    Case "UDIFilePath" 'UDIFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionTagConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting UDI File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' This and the following Load-default and file-path cases each store a Boolean
                    ' or a String on the owning module after a permission check, with no further
                    ' processing.
                    Case "LoadDefaultDBConfiguration" 'LoadDefaultDBConfiguration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLoadDefaultDBConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default Data Log Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASDataLog.m_LoadDefaultDBConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "DBConfigurationFilePath" 'DBConfigurationFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionDBConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default Data Log Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASDataLog.m_DBConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "LoadDefaultAlarmDBConfiguration" 'LoadDefaultAlarmDBConfiguration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLoadDefaultAlarmDBConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default Alarm Log Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASAlarmLog.m_LoadDefaultAlarmDBConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "AlarmDBConfigurationFilePath" 'AlarmDBConfigurationFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionAlarmDBConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default Alarm Log Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASAlarmLog.m_AlarmDBConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "LoadDefaultAlarmNotificationConfiguration" 'LoadDefaultAlarmNotificationConfiguration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLoadDefaultAlarmNotificationConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default Alarm Notificiation Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASAlarmNotification.m_LoadDefaultAlarmNotificationConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "AlarmNotificationConfigurationFilePath" 'AlarmNotificationConfigurationFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionAlarmNotificationConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default Alarm Notification Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASAlarmNotification.m_AlarmNotificationConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "LoadDefaultReportConfiguration" 'LoadDefaultReportConfiguration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLoadDefaultReportConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default Report Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASReports.m_LoadDefaultReportConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "ReportConfigurationFilePath" 'ReportConfigurationFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionReportConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default Report Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASReports.m_ReportConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "LoadDefaultRecipeConfiguration" 'LoadDefaultRecipeConfiguration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLoadDefaultRecipeConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default Recipe Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASRecipes.m_LoadDefaultRecipeConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "RecipeConfigurationFilePath" 'RecipeConfigurationFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionRecipeConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default Recipe Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASRecipes.m_RecipeConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "LoadDefaultDataRouteConfiguration" 'LoadDefaultDataRouteConfiguration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASDataRoute.m_LoadDefaultDataRouteConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "DataRouteConfigurationFilePath" 'DataRouteConfigurationFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASDataRoute.m_DataRouteConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Refused as a legacy call, as is the next case; nothing changes.
                    Case "LoadDefaultSecurityConfiguration" 'LoadDefaultSecurityConfiguration
                        RetStr(0) = "Error"
                        RetStr(1) = "Legacy call is no longer supported."
                        Return RetStr

                    Case "SecurityConfigurationFilePath" 'SecurityConfigurationFilePath
                        RetStr(0) = "Error"
                        RetStr(1) = "Legacy call is no longer supported."
                        Return RetStr


                    Case "LoadDefaultUDPReceiveConfiguration" 'LoadDefaultUDPReceiveConfiguration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLoadDefaultUDPBroadcastConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default UDP Receive Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASUDPReceive.m_LoadDefaultUDPReceiveConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "UDPReceiveConfigurationFilePath" 'UDPReceiveConfigurationFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionUDPBroadcastConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default UDP Receive Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASUDPReceive.m_UDPReceiveConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2


                    Case "LoadDefaultUDPBroadcastConfiguration" 'LoadDefaultUDPBroadcastConfiguration
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLoadDefaultUDPBroadcastConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default UDP Broadcast Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASUDPBroadcast.m_LoadDefaultUDPBroadcastConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "UDPBroadcastConfigurationFilePath" 'UDPBroadcastConfigurationFilePath
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionUDPBroadcastConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default UDP Broadcast Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "LoadDefaultRemoteSCADAServersConfiguration"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLoadDefaultRemoteSCADAHostServersConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default Remote SCADA Host Servers Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLDC.m_LoadDefaultRemoteSCADAHostServersConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "LoadDefaultAEOPCServersConfiguration"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Load Default AE OPC Servers Configuration" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASAEOPC.m_LoadDefaultAEOPCServersConfiguration = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "RemoteSCADAHostServersConfigurationFilePath"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionRemoteSCADAHostServersConfigurationFilePath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default Remote SCADA Host Servers Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLDC.m_RemoteSCADAHostServersConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "AEOPCServersConfigurationFilePath"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default AE OPC Servers Configuration File Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASAEOPC.m_AEOPCServersConfigurationFilePath = Convert.ToString(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean on OASRuntime under SetOptions.
                    Case "AutoRuntime"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Auto Runtime" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        OASRuntime.m_AutoRuntime = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Integer delay stored without bounds.
                    Case "StartRuntimeDelay"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionStartRuntimeDelay", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Start Runtime Delay" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASRuntime.m_StartRuntimeDelay = Convert.ToInt32(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2
                    ' Watchdog rate: negatives become 0, values 1 to 9 become 10, and 0 or any
                    ' value of 10 or more is kept. Example: 5 stores 10, 0 stores 0.
                    Case "OPCServerWatchDogRate" 'OPCServerWatchDogRate
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionOPCServerWatchDogRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting OPC Server Watchdog Rate" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim TempRate As Integer
                        TempRate = Convert.ToInt32(Value)
                        If TempRate < 0 Then
                            TempRate = 0
                        End If
                        If TempRate > 0 And TempRate < 10 Then
                            TempRate = 10
                        End If
                        OPCServerWatchDogRate = TempRate
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean; shares its permission with TimeStampIsUTC.
                    Case "TimeStampFromOPC" 'TimeStampFromOPC
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionTimeStampFromOPC", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Time Stamp from OPC" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        TimeStampFromOPC = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "TimeStampIsUTC" 'TimeStampIsUTC
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionTimeStampFromOPC", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting TimeStamps as UTC" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        TimeStampIsUTC = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean error-logging switch; it also controls the LogError call in this
                    ' method's outer handler.
                    Case "LogErrors"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLogErrors", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Log Errors" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLogs.m_LogErrors = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Normalises the error log path. A leading "\\" marks a network path; every
                    ' "\\" pair collapses to "\", one backslash is restored at the front of
                    ' network paths, and "//" pairs collapse to "/".
                    Case "LogErrorsPath"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLogErrorsPath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Log Errors Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLogs.m_LogErrorsPath = Convert.ToString(Value)
                        Dim IsLANPath As Boolean = False
                        If OASLogs.m_LogErrorsPath.StartsWith("\\") = True Then
                            IsLANPath = True
                        End If
                        ' Example: "\\server\\logs" becomes "\server\logs" here, then
                        ' "\\server\logs" once the prefix is restored.
                        OASLogs.m_LogErrorsPath = OASLogs.m_LogErrorsPath.Replace("\\", "\")
                        If IsLANPath = True Then
                            OASLogs.m_LogErrorsPath = "\" & OASLogs.m_LogErrorsPath
                        End If
                        OASLogs.m_LogErrorsPath = OASLogs.m_LogErrorsPath.Replace("//", "/")
                        ' SendLogErrorsPath marks the new path for sending.
                        OASLogs.SendLogErrorsPath = True
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean; uses the same permission as LogErrors.
                    Case "LogOPCErrors"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLogErrors", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Log Errors" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLogs.m_LogOPCErrors = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Same normalisation as LogErrorsPath, but no send flag is raised.
                    Case "LogOPCErrorsPath"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLogErrorsPath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Log Errors Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASLogs.m_LogOPCErrorsPath = Convert.ToString(Value)
                        Dim IsLANPath As Boolean = False
                        If OASLogs.m_LogOPCErrorsPath.StartsWith("\\") = True Then
                            IsLANPath = True
                        End If
                        OASLogs.m_LogOPCErrorsPath = OASLogs.m_LogOPCErrorsPath.Replace("\\", "\")
                        If IsLANPath = True Then
                            OASLogs.m_LogOPCErrorsPath = "\" & OASLogs.m_LogOPCErrorsPath
                        End If
                        OASLogs.m_LogOPCErrorsPath = OASLogs.m_LogOPCErrorsPath.Replace("//", "/")
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "LogTransactions"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLogTransactions", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Log Transactions" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        ' One Boolean sets each transaction-logging category flag listed,
                        ' including m_LogTransactionsConfig, which controls the driver-removal
                        ' entry written earlier.
                        Dim val As Boolean = Convert.ToBoolean(Value)
                        OASLogs.m_LogTransactionsDriverInterface = val
                        OASLogs.m_LogTransactionsOPC = val
                        OASLogs.m_LogTransactionsOPCUA = val
                        OASLogs.m_LogTransactionsOPCUABrowse = val
                        OASLogs.m_LogTransactionsOPCUAE = val
                        OASLogs.m_LogTransactionsABandSiemens = val
                        OASLogs.m_LogTransactionsDatabase = val
                        OASLogs.m_LogTransactionsCANBus = val
                        OASLogs.m_LogTransactionsDataRoute = val
                        OASLogs.m_LogTransactionsAWS = val
                        OASLogs.m_LogTransactionsAzureIoT = val
                        OASLogs.m_LogTransactionsMTConnect = val
                        OASLogs.m_LogTransactionsBACnet = val
                        OASLogs.m_LogTransactionsGPIO = val
                        OASLogs.m_LogTransactionsRESTAPI = val
                        OASLogs.m_LogTransactionsAlarmLog = val
                        OASLogs.m_LogTransactionsReports = val
                        OASLogs.m_LogTransactionsAlarmNotification = val
                        OASLogs.m_LogTransactionsAlarming = val
                        OASLogs.m_LogTransactionsTrending = val
                        OASLogs.m_LogTransactionsTagConfig = val
                        OASLogs.m_LogTransactionsOptionsConfig = val
                        OASLogs.m_LogTransactionsSystemStartup = val
                        OASLogs.m_LogTransactionsSystemRuntime = val
                        OASLogs.m_LogTransactionsUDP = val
                        OASLogs.m_LogTransactionsMQTT = val
                        OASLogs.m_LogTransactionsKafka = val
                        OASLogs.m_LogTransactionsSnowflake = val
                        OASLogs.m_LogTransactionsNorbeTecGateway = val
                        OASLogs.m_LogTransactionsoBIX = val
                        OASLogs.m_LogTransactionsoBIXServer = val
                        OASLogs.m_LogTransactionsConfig = val
                        OASLogs.m_LogTransactionsReadDB = val
                        OASLogs.m_LogTransactionsModbus = val

                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Same path normalisation as LogErrorsPath, then SendLogTransactionsPath is
                    ' raised.
                    Case "LogTransactionsPath"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLogTransactionsPath", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Log Transactions Path" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        m_LogTransactionsPath = Convert.ToString(Value)
                        Dim IsLANPath As Boolean = False
                        If m_LogTransactionsPath.StartsWith("\\") = True Then
                            IsLANPath = True
                        End If
                        m_LogTransactionsPath = m_LogTransactionsPath.Replace("\\", "\")
                        If IsLANPath = True Then
                            m_LogTransactionsPath = "\" & m_LogTransactionsPath
                        End If
                        m_LogTransactionsPath = m_LogTransactionsPath.Replace("//", "/")
                        SendLogTransactionsPath = True
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean under the log-transactions permission.
                    Case "LogRecipes"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionLogTransactions", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Log Transactions" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        m_LogRecipes = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2


                    ' Persists the current options through OASOptions.localSaveOptions.
                    Case "SaveOptions"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Saving Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASOptions.localSaveOptions()
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Reloads options; the helper's result is returned.
                    Case "LoadOptions"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadOptions", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Loading Options" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASOptions.localLoadOptions()

                    Case "StartRuntime"
                        ' Developer and two-hour demo licenses are refused before the permission
                        ' check and must use StartRuntimeWithConfirmationCode.
                        If OASLicense.DeveloperLicense Or OASLicense.Demo2Hour Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Runtime cannot be started without a confirmation code in developer and 2 hour demo mode."
                            Return RetStr
                        End If

                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "StartRuntime", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Starting Runtime" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASRuntime.localStartRuntime()

                    ' Permission first; then, only under developer or demo licensing, Value must
                    ' be an Object() whose element 1 is the confirmation code. Other licenses
                    ' start normally and ignore Value.
                    Case "StartRuntimeWithConfirmationCode"

                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "StartRuntime", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Starting Runtime" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        If OASLicense.DeveloperLicense Or OASLicense.Demo2Hour Then

                            If Value Is Nothing Then
                                RetStr(0) = "Error"
                                RetStr(1) = "Confirmation code array value is null."
                                Return RetStr
                            End If

                            Dim values() As Object = CType(Value, Object())
                            Dim stringLength As Integer = CType(values(0), Integer)
                            ' Element 1 carries the confirmation code as Integer.
                            Dim ConfirmationCode As Integer = CType(values(1), Integer)

                            Return OASRuntime.localStartRuntimeWithConfirmationCode(ConfirmationCode)
                        Else
                            Return OASRuntime.localStartRuntime()
                        End If

                    ' Stops the runtime and returns the helper's result.
                    Case "StopRuntime"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "StopRuntime", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Stopping Runtime" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Return OASRuntime.localStopRuntime()

                    ' Checks read access to tags. Value: 0 marker (at least 1), 1 previous user
                    ' name, 2 message text, 3 String() of tags; below 1 the empty defaults and
                    ' Nothing are passed. The credentials go to the helper.
                    Case "CheckTagAccessRead"
                        Dim RetMsg As String = ""
                        Dim PrevUserName As String = ""
                        Dim TagAccessArray() As String
                        Dim obj As Object() = CType(Value, Object())
                        If CType(obj(0), Integer) >= 1 Then
                            PrevUserName = CType(obj(1), String)
                            RetMsg = CType(obj(2), String)
                            TagAccessArray = CType(obj(3), String())
                        End If
                        Return OASSecurity.localCheckTagAccessRead(SecUserName, SecPasswordEncrypted, PrevUserName, RetMsg, TagAccessArray, False)

                    ' Write-access counterpart with the same layout; this helper takes no trailing
                    ' flag.
                    Case "CheckTagAccessWrite"
                        Dim RetMsg As String = ""
                        Dim PrevUserName As String = ""
                        Dim TagAccessArray() As String
                        Dim obj As Object() = CType(Value, Object())
                        If CType(obj(0), Integer) >= 1 Then
                            PrevUserName = CType(obj(1), String)
                            RetMsg = CType(obj(2), String)
                            TagAccessArray = CType(obj(3), String())
                        End If
                        Return OASSecurity.localCheckTagAccessWrite(SecUserName, SecPasswordEncrypted, PrevUserName, RetMsg, TagAccessArray)

                    ' Boolean guarded by the watchdog-rate permission.
                    Case "WaitForDeviceReadAndWriteCallbacks"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptionOPCServerWatchDogRate", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Wait For Device Read and Write Callback" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        WaitForDeviceReadAndWriteCallbacks = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean guarded by the GetOptionLoadDefaultDBConfiguration permission.
                    Case "BufferLoggingDataOnRemoteServiceShutdown"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptionLoadDefaultDBConfiguration", RetMsg, False) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Default Data Logging Configuration for BufferLoggingDataOnRemoteServiceShutdown" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        BufferLoggingDataOnRemoteServiceShutdown = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' This and the next three file-data-source cases return Success without a
                    ' check or a change.
                    Case "FileDataSourcePath"
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "FileDataSourceFileName"
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "FileDataSourceAlwaysGoodQuality"
                        RetStr2(0) = "Success"
                        Return RetStr2

                    Case "FileDataSourceCreateFileIfDoesNotExist"
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' String stored on OASFileDataSource under SaveOptions.
                    Case "FileDataSourceAlarmGroup"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Option - Save Options disabled for user" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        OASFileDataSource.FileDataSourceAlarmGroup = CType(Value, String)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Boolean option under SaveOptions, as are the next two.
                    Case "SaveTagConfigurationOnWriteToValues"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Option - Save Options disabled for user" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        SaveTagConfigurationOnWriteToValues = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2


                    Case "RemoveCRLFFromAlarms"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Option - Save Options disabled for user" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        RemoveCRLFFromAlarms = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2


                    Case "EnableAllWritesAsOperatorEvents"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Option - Save Options disabled for user" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If

                        EnableAllWritesAsOperatorEvents = Convert.ToBoolean(Value)
                        RetStr2(0) = "Success"
                        Return RetStr2

                    ' Process affinity. Value: 0 option number, then enable flag and mask pairs
                    ' for the main process (1, 2), data (3, 4) and database (5, 6); masks are
                    ' Long.
                    Case "ProcessAffinity"
                        Dim RetMsg As String = ""
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveOptions", RetMsg, True) = False Then
                            RetStr(0) = "Error"
                            RetStr(1) = "Invalid Security Access for Setting Option - Save Options disabled for user" & vbCrLf & vbCrLf & RetMsg
                            Return RetStr
                        End If
                        Dim ObjArray() As Object = CType(Value, Object())
                        Dim OptionNum As Integer = CType(ObjArray(0), Integer)
                        SetProcessAffinity = CType(ObjArray(1), Boolean)
                        ProcessAffinityMask = CType(ObjArray(2), Long)
                        SetProcessAffinityData = CType(ObjArray(3), Boolean)
                        ProcessAffinityMaskData = CType(ObjArray(4), Long)
                        SetProcessAffinityDatabase = CType(ObjArray(5), Boolean)
                        ProcessAffinityMaskDatabase = CType(ObjArray(6), Long)
                        ' All three update flags are raised only when the main flag or mask
                        ' differs from m_PrevSetProcessorAffinity or m_PrevAffinityMask. Example:
                        ' changing only the data mask stores it but raises no flag.
                        If SetProcessAffinity <> m_PrevSetProcessorAffinity Or ProcessAffinityMask <> m_PrevAffinityMask Then
                            NeedsToUpdateProcessAffinity = True
                            NeedsToUpdateProcessAffinityData = True
                            NeedsToUpdateProcessAffinityDatabase = True
                        End If
                        RetStr2(0) = "Success"
                        Return RetStr2


                    ' Unknown names are refused with a generic error.
                    Case Else

                        RetStr(0) = "Error"
                        RetStr(1) = "Invalid Parameter Name for Set OPC Systems Object"
                        Return RetStr
                End Select

            Catch ex As Exception
                ' The exception message reaches the caller prefixed with "Cannot Set Object:
                ' Exception: ".
                RetStr(0) = "Error"
                RetStr(1) = "Cannot Set Object: Exception: " & ex.Message
                Return RetStr
            End Try
            ' Reached only when a case ends without its own Return.
            RetStr(0) = "Error"
            RetStr(1) = "Invalid Parameter Name for Set OPC Systems Object"
            Return RetStr

        Catch ex As Exception
            ' Only exceptions raised outside the inner Try reach here; they are logged when
            ' m_LogErrors is on, and the caller gets a fixed message.
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ModuleCommon: SecureSetOPCSystemsObject: Main Exception: " & ex.Message)
            End If
            RetStr(0) = "Error"
            RetStr(1) = "Error obtaining value"
            Return RetStr
        End Try

    End Function


End Class
