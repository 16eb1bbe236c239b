' Dispatches one configuration request, named by ConfigType and by a method name carried inside
' the request bytes, to the subsystem that owns that configuration, and answers in whichever of
' two wire formats the caller chose. The request is first unpacked either as a Config_Sub_Values
' envelope, whose PackedValueFromRequest holds a second method-specific protobuf body, or as a
' legacy Object() from ClassByteConvert, whose slot 2 holds the payload. Audit Options requests
' leave at once for HandleAuditOptionsRequest, and everything else goes through a MethodName
' switch with a ConfigType switch nested inside it. SetProperties, AddItem, DeleteItem and Remove
' emit an audit event before the operation runs, and three set branches then pass the outcome to
' ConfirmOrDropDeferredAdd. A request that no branch answers ends as "Request Name Not Found", and
' any exception becomes an error answer in the matching format.
Imports System.IO
Imports BrateRa
Imports BrilaRel
Imports ProtoBuf

Partial Class OASConfig
    ''' <summary>
    ''' Handles one configuration request and answers in the wire format it arrived in. With
    ''' UseProtobuf, the answer is always a Config_Values_Result: Success is set only when the
    ''' operation succeeded, and ErrorString carries the reason otherwise. Without it, the answer is
    ''' an Object() status pair or, in many branches, whatever the delegated call returns, passed
    ''' through unchanged. Exceptions from the body are caught, logged when error logging is on, and
    ''' returned as an error answer.
    ''' </summary>
    Private Shared Function localConfigValuesCore(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigType As String, ByVal PackedValueFromRequest() As Byte, ByVal ConvertPropertiesVersion As Integer, ByVal FromConfigApp As Boolean, ByVal UseProtobuf As Boolean) As Object
        ' Dispatch Config get/set/add/delete through either the existing object[] wire format (UseProtobuf = false)
        ' or the Protobuf.net format (UseProtobuf = true).

        Dim AC_Result As Config_Values_Result = Nothing
        ' Holds the decoded legacy request and stays Nothing in protobuf mode. Legacy branches
        ' read the method payload from slot 2. For set, add and delete requests that slot is
        ' itself an Object() of name, item names, values and, for some config types, an Adding
        ' flag.
        Dim AC_OAG As Object() = Nothing
        ' Holds the protobuf envelope and stays Nothing in legacy mode. Its PackedValueFromRequest
        ' is the nested body that each protobuf branch decodes into its own type, such as String,
        ' Long(), Config_SetProperties or Config_Values_System_Errors.
        Dim AC_SubValues As Config_Sub_Values = Nothing

        ' Legacy answers are a two-slot array. Slot 0 holds "Success" or "Error", and slot 1 holds
        ' the payload or the message. It is allocated before the Try body runs, so the outer Catch
        ' can always fill it. Only the SecEnableNames branch widens it, to three slots.
        Dim RReturn(1) As Object

        ' The Try also covers request unpacking. A truncated or mistyped request in either format
        ' therefore ends as an error answer in the matching format, not as an exception thrown to
        ' the caller.
        Try
            ' ConfigVersion is read in both modes. Only GetDefaultProperties (for Tags, Drivers,
            ' Security and Users) and the protobuf Users set consult it afterwards.
            Dim ConfigVersion As Integer
            ' MethodName selects the top-level case. A value that matches none of them skips the
            ' whole Select and reaches the "Request Name Not Found" answer at the end.
            Dim MethodName As String

            ' ----------------- Unpack request -----------------

            If UseProtobuf Then
                ' The result object must exist before the request body is decoded. If
                ' deserialization throws, the outer Catch still has an AC_Result to carry
                ' ex.Message back. Moving this below the Deserialize call would leave the protobuf
                ' error path writing to Nothing.
                AC_Result = New Config_Values_Result

                ' A Nothing PackedValueFromRequest makes the MemoryStream constructor throw
                ' ArgumentNullException. Because AC_Result already exists at that point, the outer
                ' Catch can still answer with that message.
                Dim ms As New MemoryStream(PackedValueFromRequest)

                ' In protobuf mode, Version and MethodName steer dispatch. PackedValueFromRequest
                ' carries a second, method-specific protobuf body that each branch decodes on its
                ' own, so a body that is not valid for its branch fails only inside that branch.
                AC_SubValues = Serializer.Deserialize(Of Config_Sub_Values)(ms)
                ' Both values are copied into locals, so the Audit Options check and the
                ' MethodName switch below read the same variables whichever wire format arrived.
                ConfigVersion = AC_SubValues.Version
                MethodName = AC_SubValues.MethodName
            Else
                ' Legacy request layout: slot 0 is the config version, slot 1 the method name, and
                ' slot 2 the method-specific payload. A short or mistyped array makes CInt or CStr
                ' throw into the outer Catch.
                AC_OAG = ClassByteConvert.FromByte(PackedValueFromRequest)
                ' CInt converts numeric strings as well as numbers, so "3" and 3 both give version
                ' 3, and a Nothing slot gives 0. Text such as "abc" throws into the outer Catch.
                ConfigVersion = CInt(AC_OAG(0))
                ' CStr of a Nothing slot gives Nothing. That matches no case below and ends as
                ' "Request Name Not Found".
                MethodName = CStr(AC_OAG(1))
            End If


            ' ----------------- Audit Options get and set -----------------

            If String.Equals(ConfigType, "Audit Options") Then
                ' Audit Options is routed out before the MethodName switch. Every method for that
                ' config type goes to HandleAuditOptionsRequest, including names this switch would
                ' otherwise handle. Exactly one of AC_SubValues and AC_OAG is set, depending on
                ' mode, and both are passed on.
                Return HandleAuditOptionsRequest(MethodName, SecUserName, SecPasswordEncrypted, ConvertPropertiesVersion, UseProtobuf, AC_SubValues, AC_OAG, FromConfigApp)
            End If


            ' Each case either returns from inside its own branches or, when its inner ConfigType
            ' switch finds no match and does not return, drops out of this Select to the final
            ' not-found answer.
            Select Case MethodName
                Case "GetConfigTypes" ' ---------------------- GetConfigTypes ----------------------

                    ' GetConfigTypes reads nothing from the request body, and
                    ' localGetListConfigTypes takes no arguments. The same list is sent either as
                    ' a serialized String() or as slot 1 of the legacy pair.
                    If UseProtobuf Then
                        Dim objs() As String = localGetListConfigTypes()
                        Dim ms As New MemoryStream

                        ' Serialize writes a bare String() at the root. The client must decode the
                        ' payload as a string array, not as a wrapper object.
                        Serializer.Serialize(ms, objs)

                        ' ToArray returns every byte written, whatever the stream's Position, so
                        ' no rewind is needed after Serialize. The same pattern recurs in every
                        ' protobuf branch below.
                        AC_Result.PackedValueFromResponse = ms.ToArray
                        ' Success is set only after serialization has finished. If Serialize
                        ' threw, the outer Catch would fill ErrorString and this line would never
                        ' run.
                        AC_Result.Success = True

                        Return AC_Result
                    Else
                        ' The two statements on this line build the legacy answer {"Success",
                        ' String()}. localGetListConfigTypes is called once, here, in legacy mode.
                        RReturn(0) = "Success" : RReturn(1) = localGetListConfigTypes()
                        Return RReturn
                    End If

                ' GetTreeViewNames serves only Tags and System Errors. Any other ConfigType gets
                ' the "not valid" answer from the Case Else below.
                Case "GetTreeViewNames" ' ---------------------- GetTreeViewNames ----------------------

                    ' Success is preset here, and every error path below overwrites slot 0. The
                    ' Case Else branch also overwrites it, so an unknown config type never reports
                    ' Success.
                    RReturn(0) = "Success"

                    Select Case ConfigType
                        ' Tags needs two rights, checked in order. The first failure returns at
                        ' once, so after a failed first check the second right is never asked for.
                        Case "Tags"
                            Dim ErrorString As String = ""

                            ' Both the group-name right and the tag-name right are required. The
                            ' same ErrorString variable is reused, so a failed second check
                            ' reports only what the second ValidUserID call left in it.
                            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", ErrorString, False) Then
                                If UseProtobuf Then
                                    ' The fixed text and the checker's reason are separated by two
                                    ' vbCrLf pairs, which leaves one blank line between them in
                                    ' the message.
                                    AC_Result.ErrorString = "Invalid Security Access for Obtaining Tag Group Names" & vbCrLf & vbCrLf & ErrorString

                                    Return AC_Result
                                Else
                                    ' Legacy error answers use the same text as the protobuf
                                    ' ErrorString, with "Error" replacing the "Success" preset in
                                    ' slot 0.
                                    RReturn(0) = "Error" : RReturn(1) = "Invalid Security Access for Obtaining Tag Group Names" & vbCrLf & vbCrLf & ErrorString
                                    Return RReturn
                                End If
                            End If

                            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", ErrorString, False) Then
                                If UseProtobuf Then
                                    AC_Result.ErrorString = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & ErrorString

                                    ' Returning here leaves PackedValueFromResponse unset and
                                    ' Success at its initial value. Only ErrorString tells the
                                    ' client what failed.
                                    Return AC_Result
                                Else
                                    RReturn(0) = "Error" : RReturn(1) = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & ErrorString
                                    Return RReturn
                                End If
                            End If

                            ' Both name lists are fetched only after both rights have passed, in
                            ' either wire format.
                            If UseProtobuf Then
                                Dim Temp As New Config_GetTreeViewNames_Tags_Result
                                Dim ms As New MemoryStream

                                ' Group names and tag names come from separate calls, each given
                                ' the caller's credentials. They are serialized together as one
                                ' Config_GetTreeViewNames_Tags_Result.
                                Temp.GroupNames = OASTagGroups.GetAllGroupNames(SecUserName, SecPasswordEncrypted, False)
                                ' The empty string and the three flags are identical in the legacy
                                ' call below, so both formats ask for the same tag list.
                                Temp.TagNames = OASTags.Tags_GetTagNames(SecUserName, SecPasswordEncrypted, "", True, False, False)

                                Serializer.Serialize(ms, Temp)

                                AC_Result.PackedValueFromResponse = ms.ToArray
                                ' Success is set without inspecting either list, so a Nothing or
                                ' empty list from either call is still sent as a successful
                                ' answer.
                                AC_Result.Success = True

                                Return AC_Result
                            Else
                                ' t becomes slot 1 of the legacy answer. Together with the preset
                                ' slot 0, the client receives {"Success", {group names, tag
                                ' names}}.
                                Dim t(1) As Object

                                t(0) = OASTagGroups.GetAllGroupNames(SecUserName, SecPasswordEncrypted, False)
                                t(1) = OASTags.Tags_GetTagNames(SecUserName, SecPasswordEncrypted, "", True, False, False)

                                RReturn(1) = t

                                Return RReturn
                            End If

                        Case "System Errors"
                            If UseProtobuf Then
                                Dim Temp As Config_Values_System_Errors
                                ' This stream collects the response bytes and stays separate from
                                ' the stream that the nested request body is read from.
                                Dim ms As New MemoryStream()
                                Dim ErrorsResult As System_Errors_Result

                                ' The System Errors filter (system type, group, category) comes
                                ' from the nested protobuf body. The legacy branch reads the same
                                ' three values from slots 2, 3 and 4.
                                Temp = Serializer.Deserialize(Of Config_Values_System_Errors)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ' With True as the last argument, GetServiceErrors returns a typed
                                ' System_Errors_Result that can be serialized directly. The legacy
                                ' call passes False and returns its array answer as is.
                                ErrorsResult = CType(OASLogs.GetServiceErrors(SecUserName, SecPasswordEncrypted, Temp.SystemType, Temp.Group, Temp.Category, 1, True), System_Errors_Result)

                                ' On failure only ErrorString is copied across.
                                ' PackedValueFromResponse stays unset, so no partial error list is
                                ' sent.
                                If ErrorsResult.Success Then
                                    ' The whole System_Errors_Result is serialized as the payload.
                                    ' The client therefore also finds that object's own Success
                                    ' and ErrorString fields inside the packed bytes.
                                    Serializer.Serialize(ms, ErrorsResult)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = ErrorsResult.ErrorString
                                End If

                                ' Both outcomes share this single return. Success on AC_Result
                                ' mirrors ErrorsResult.Success.
                                Return AC_Result
                            Else
                                ' Slots 2 to 4 must all be present. A shorter legacy array throws
                                ' IndexOutOfRangeException into the outer Catch, which answers
                                ' with that message.
                                Dim SystemType As String = CStr(AC_OAG(2))
                                Dim TempGroup As String = CStr(AC_OAG(3))
                                Dim TempCategory As String = CStr(AC_OAG(4))

                                ' The legacy answer is whatever GetServiceErrors returns with
                                ' False, passed back without looking at its status. The constant 1
                                ' matches the protobuf call above.
                                Return OASLogs.GetServiceErrors(SecUserName, SecPasswordEncrypted, SystemType, TempGroup, TempCategory, 1, False)
                            End If

                        ' Example: GetTreeViewNames with ConfigType "Drivers" lands here and
                        ' answers "Config Type Drivers is not valid."
                        Case Else
                            If UseProtobuf Then
                                AC_Result.ErrorString = "Config Type " & ConfigType & " is not valid."

                                Return AC_Result
                            Else
                                RReturn(0) = "Error" : RReturn(1) = "Config Type " & ConfigType & " is not valid."
                                Return RReturn
                            End If
                    End Select

                ' GetListViewNames returns the item names for one ConfigType. Most subsystems
                ' answer with a {status, names...} String() that is stripped of its status below.
                ' Drivers, Alarm And Event OPC Servers and Live Data Cloud Servers use nested
                ' Object() answers instead.
                Case "GetListViewNames" ' ---------------------- GetListViewNames ----------------------

                    Select Case ConfigType
                        Case "Drivers"
                            If UseProtobuf Then
                                Dim Temp As New Config_GetListViewNames_Drivers_Result
                                Dim ms As New MemoryStream
                                ' The driver answer is held as Object() so that both its status
                                ' slot and its nested payload slot can be read.
                                Dim DriverNamesAndTypes As Object()

                                ' The driver answer is nested as {status, {String() names,
                                ' String() types}}. The protobuf branch unpacks both inner arrays
                                ' into one result object. A Nothing answer becomes a fixed error
                                ' message.
                                DriverNamesAndTypes = CType(OASDrivers.SecureGetDriverInterfaceNamesAndTypes(SecUserName, SecPasswordEncrypted, 9, False, False), Object())

                                ' CType of Nothing yields Nothing rather than throwing, which is
                                ' why this Nothing test can be reached. A non-array answer would
                                ' instead throw InvalidCastException into the outer Catch.
                                If DriverNamesAndTypes IsNot Nothing Then
                                    ' CStr turns the status slot into text. Only the exact text
                                    ' "Success" takes the unpacking path.
                                    If CStr(DriverNamesAndTypes(0)) = "Success" Then
                                        Dim t() As Object
                                        Dim DriverNames() As String
                                        Dim DriverTypes() As String

                                        ' The two inner arrays are copied out as they are, with no
                                        ' comparison of their lengths.
                                        t = CType(DriverNamesAndTypes(1), Object())
                                        DriverNames = CType(t(0), String())
                                        DriverTypes = CType(t(1), String())

                                        ' Names and types become separate fields of the result
                                        ' object. A client that pairs them does so by index.
                                        Temp.DriverNames = DriverNames
                                        Temp.DriverTypes = DriverTypes

                                        Serializer.Serialize(ms, Temp)

                                        AC_Result.PackedValueFromResponse = ms.ToArray
                                        AC_Result.Success = True
                                    Else
                                        ' On a non-success status, slot 1 carries the message
                                        ' text, which becomes ErrorString unchanged.
                                        Dim Temp2 As String = CStr(DriverNamesAndTypes(1))
                                        AC_Result.ErrorString = Temp2
                                    End If
                                Else
                                    AC_Result.ErrorString = "Error obtaining driver names and types"
                                End If

                                ' All three outcomes share this return. Only the unpacking path
                                ' sets Success.
                                Return AC_Result
                            Else
                                ' Legacy callers receive the nested driver answer unchanged,
                                ' status slot included.
                                Return OASDrivers.SecureGetDriverInterfaceNamesAndTypes(SecUserName, SecPasswordEncrypted, 9, False, False)
                            End If
                        Case "Data Logging"
                            ' The name-list calls for Data Logging, Alarm Logging, Alarm
                            ' Notification, Recipes, Data Route and Security pass False as a third
                            ' argument. The Reports and Users calls take only the credentials.
                            Dim DriverNames() As String = OASDataLog.SecureGetDBNames(SecUserName, SecPasswordEncrypted, False)

                            If DriverNames(0) = "Success" Then
                                ' Name lists arrive as {status, name1, name2, ...}, and temp drops
                                ' the status slot. Example: {"Success","DB1","DB2"} gives upper
                                ' bound 1 and the result {"DB1","DB2"}. {"Success"} gives Dim
                                ' temp(-1), a zero-length array, and the guarded loop does not
                                ' run.
                                Dim temp(DriverNames.GetLength(0) - 2) As String
                                Dim iCount As Integer

                                ' Count is the LINQ extension here, which equals Length for an
                                ' array. With only the status element present, the copy is skipped
                                ' and temp stays empty.
                                If DriverNames.Count > 1 Then
                                    ' iCount walks output positions 0 to Count-2 while reading
                                    ' input position iCount+1. Example: input {"Success","A","B"}
                                    ' copies "A" to position 0 and "B" to position 1.
                                    For iCount = 0 To DriverNames.Count - 2
                                        temp(iCount) = DriverNames(iCount + 1)
                                    Next
                                End If

                                If UseProtobuf Then
                                    Dim ms As New MemoryStream

                                    ' The protobuf payload is the bare stripped String(). The
                                    ' status is carried in AC_Result.Success instead.
                                    Serializer.Serialize(ms, temp)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    ' An empty temp is still serialized and answered with Success,
                                    ' so a subsystem with no databases is not treated as an error.
                                    AC_Result.Success = True

                                    Return AC_Result
                                Else
                                    ' Legacy success answers carry the stripped names, so the
                                    ' client sees "Success" only in slot 0 and not again at the
                                    ' start of the list.
                                    RReturn(0) = "Success" : RReturn(1) = temp
                                    Return RReturn
                                End If
                            Else
                                If UseProtobuf Then
                                    ' On failure, slot 1 of the name list holds the message.
                                    Dim Temp2 As String = DriverNames(1)

                                    ' The message goes into ErrorString as is, and
                                    ' PackedValueFromResponse stays unset.
                                    AC_Result.ErrorString = Temp2

                                    Return AC_Result
                                Else
                                    ' Legacy failures pass slots 0 and 1 through unchanged, so
                                    ' whatever status text the subsystem used, not necessarily
                                    ' "Error", reaches the client.
                                    RReturn(0) = DriverNames(0) : RReturn(1) = DriverNames(1)
                                    Return RReturn
                                End If
                            End If
                        Case "Alarm Logging"
                            Dim DriverNames() As String = OASAlarmLog.SecureGetAlarmDBNames(SecUserName, SecPasswordEncrypted, False)

                            If DriverNames(0) = "Success" Then
                                ' This uses the same {status, names...} layout and status
                                ' stripping as the Data Logging list.
                                Dim temp(DriverNames.GetLength(0) - 2) As String
                                Dim iCount As Integer

                                If DriverNames.Count > 1 Then
                                    For iCount = 0 To DriverNames.Count - 2
                                        temp(iCount) = DriverNames(iCount + 1)
                                    Next
                                End If

                                If UseProtobuf Then
                                    Dim ms As New MemoryStream

                                    Serializer.Serialize(ms, temp)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True

                                    ' Alarm database names leave in the same bare String() form as
                                    ' the data-logging names.
                                    Return AC_Result
                                Else
                                    RReturn(0) = "Success" : RReturn(1) = temp
                                    Return RReturn
                                End If
                            Else
                                If UseProtobuf Then
                                    ' Slot 1 of the failed name list is the message, as in the
                                    ' Data Logging branch.
                                    Dim Temp2 As String = DriverNames(1)

                                    AC_Result.ErrorString = Temp2

                                    Return AC_Result
                                Else
                                    RReturn(0) = DriverNames(0) : RReturn(1) = DriverNames(1)
                                    Return RReturn
                                End If
                            End If

                        Case "Alarm Notification"
                            Dim DriverNames() As String = OASAlarmNotification.SecureGetAlarmNotificationNames(SecUserName, SecPasswordEncrypted, False)

                            If DriverNames(0) = "Success" Then
                                ' This uses the same {status, names...} layout and status
                                ' stripping as the Data Logging list.
                                Dim temp(DriverNames.GetLength(0) - 2) As String
                                Dim iCount As Integer

                                If DriverNames.Count > 1 Then
                                    For iCount = 0 To DriverNames.Count - 2
                                        temp(iCount) = DriverNames(iCount + 1)
                                    Next
                                End If

                                If UseProtobuf Then
                                    Dim ms As New MemoryStream

                                    Serializer.Serialize(ms, temp)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True

                                    ' An empty notification list is answered with Success and an
                                    ' empty array.
                                    Return AC_Result
                                Else
                                    RReturn(0) = "Success" : RReturn(1) = temp
                                    Return RReturn
                                End If
                            Else
                                If UseProtobuf Then
                                    Dim Temp2 As String = DriverNames(1)

                                    AC_Result.ErrorString = Temp2

                                    Return AC_Result
                                Else
                                    RReturn(0) = DriverNames(0) : RReturn(1) = DriverNames(1)
                                    Return RReturn
                                End If
                            End If

                        ' Alarm And Event OPC Servers and Live Data Cloud Servers both go through
                        ' SecureGetOPCSystemsObject. They are told apart only by the request-name
                        ' string passed as its third argument.
                        Case "Alarm And Event OPC Servers"
                            ' This call, unlike the other name-list calls, also passes
                            ' ConvertPropertiesVersion.
                            Dim ServerNamesResult() As Object = OASNetwork.SecureGetOPCSystemsObject(SecUserName, SecPasswordEncrypted, "GetOPCAEServerNames", ConvertPropertiesVersion)

                            If UseProtobuf Then
                                ' A non-success status falls through to the lines below, which
                                ' treat slot 1 as the error text.
                                If CStr(ServerNamesResult(0)) = "Success" Then
                                    Dim ServerNames() As String = CType(ServerNamesResult(1), String())
                                    ' Slot 1 must hold a String() on success. Any other type
                                    ' throws InvalidCastException into the outer Catch.
                                    Dim ms As New MemoryStream

                                    Serializer.Serialize(ms, ServerNames)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True

                                    ' This early return is what keeps a successful answer from
                                    ' reaching the error lines below.
                                    Return AC_Result
                                End If

                                Dim Temp2 As String = CStr(ServerNamesResult(1))

                                AC_Result.ErrorString = Temp2

                                ' The error path returns with PackedValueFromResponse unset.
                                Return AC_Result
                            Else
                                ' Legacy callers receive the server-name answer unchanged, status
                                ' slot included.
                                Return ServerNamesResult
                            End If

                        Case "Reports"
                            Dim DriverNames() As String = OASReports.SecureGetReportNames(SecUserName, SecPasswordEncrypted)

                            ' Report names use the same {status, names...} layout even though the
                            ' call takes no flag.
                            If DriverNames(0) = "Success" Then
                                ' This uses the same {status, names...} layout and status
                                ' stripping as the Data Logging list.
                                Dim temp(DriverNames.GetLength(0) - 2) As String
                                Dim iCount As Integer

                                If DriverNames.Count > 1 Then
                                    For iCount = 0 To DriverNames.Count - 2
                                        temp(iCount) = DriverNames(iCount + 1)
                                    Next
                                End If

                                If UseProtobuf Then
                                    Dim ms As New MemoryStream

                                    Serializer.Serialize(ms, temp)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True

                                    ' Report names are sent as a bare String() payload.
                                    Return AC_Result
                                Else
                                    RReturn(0) = "Success" : RReturn(1) = temp
                                    Return RReturn
                                End If
                            Else
                                If UseProtobuf Then
                                    Dim Temp2 As String = DriverNames(1)

                                    AC_Result.ErrorString = Temp2

                                    Return AC_Result
                                Else
                                    RReturn(0) = DriverNames(0) : RReturn(1) = DriverNames(1)
                                    Return RReturn
                                End If
                            End If
                        Case "Recipes"
                            Dim DriverNames() As String = OASRecipes.SecureGetRecipeNames(SecUserName, SecPasswordEncrypted, False)

                            ' Recipe names follow the shared status-stripping rule.
                            If DriverNames(0) = "Success" Then
                                ' This uses the same {status, names...} layout and status
                                ' stripping as the Data Logging list.
                                Dim temp(DriverNames.GetLength(0) - 2) As String
                                Dim iCount As Integer

                                If DriverNames.Count > 1 Then
                                    For iCount = 0 To DriverNames.Count - 2
                                        temp(iCount) = DriverNames(iCount + 1)
                                    Next
                                End If

                                If UseProtobuf Then
                                    Dim ms As New MemoryStream

                                    Serializer.Serialize(ms, temp)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True

                                    ' An empty recipe list still answers Success.
                                    Return AC_Result
                                Else
                                    RReturn(0) = "Success" : RReturn(1) = temp
                                    Return RReturn
                                End If
                            Else
                                If UseProtobuf Then
                                    Dim Temp2 As String = DriverNames(1)

                                    AC_Result.ErrorString = Temp2

                                    Return AC_Result
                                Else
                                    RReturn(0) = DriverNames(0) : RReturn(1) = DriverNames(1)
                                    Return RReturn
                                End If
                            End If
                        Case "Data Route"
                            Dim driverNames() As String = OASDataRoute.SecureGetDataRouteNames(SecUserName, SecPasswordEncrypted, False)

                            ' Data Route names are checked against "Success" in the same way as
                            ' the other name lists.
                            If driverNames(0) = "Success" Then
                                ' This uses the same {status, names...} layout and status
                                ' stripping as the Data Logging list.
                                Dim temp(driverNames.GetLength(0) - 2) As String
                                Dim iCount As Integer

                                If driverNames.Count > 1 Then
                                    For iCount = 0 To driverNames.Count - 2
                                        temp(iCount) = driverNames(iCount + 1)
                                    Next
                                End If

                                If UseProtobuf Then
                                    Dim ms As New MemoryStream

                                    Serializer.Serialize(ms, temp)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True

                                    ' Data route names are sent as a bare String() payload.
                                    Return AC_Result
                                Else
                                    RReturn(0) = "Success" : RReturn(1) = temp
                                    Return RReturn
                                End If
                            Else
                                If UseProtobuf Then
                                    Dim Temp2 As String = driverNames(1)

                                    AC_Result.ErrorString = Temp2

                                    Return AC_Result
                                Else
                                    ' The legacy failure pair is filled in two statements here.
                                    ' The result is the same {status, message} pair as the
                                    ' one-line form in the other name-list branches.
                                    RReturn(0) = driverNames(0)
                                    RReturn(1) = driverNames(1)
                                    Return RReturn
                                End If
                            End If

                        Case "Live Data Cloud Servers"
                            ' This uses the same helper as the Alarm And Event OPC Servers list,
                            ' asked for "GetRemoteSCADAHostServerNames". The status handling below
                            ' mirrors that branch.
                            Dim HostNamesResult() As Object = OASNetwork.SecureGetOPCSystemsObject(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServerNames", ConvertPropertiesVersion)

                            If UseProtobuf Then
                                ' A non-success status falls through to the lines below, which
                                ' treat slot 1 as the error text.
                                If CStr(HostNamesResult(0)) = "Success" Then
                                    ' Slot 1 must be a String() on success, or the cast throws
                                    ' into the outer Catch.
                                    Dim HostNames() As String = CType(HostNamesResult(1), String())
                                    Dim ms As New MemoryStream

                                    Serializer.Serialize(ms, HostNames)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True

                                    Return AC_Result
                                End If

                                Dim Temp2 As String = CStr(HostNamesResult(1))

                                AC_Result.ErrorString = Temp2

                                Return AC_Result
                            Else
                                ' Legacy callers receive the host-name answer unchanged, status
                                ' slot included.
                                Return HostNamesResult
                            End If

                        Case "Security"
                            Dim DriverNames() As String = OASSecurity.SecureGetSecurityNames(SecUserName, SecPasswordEncrypted, False)

                            ' Security names use the shared layout, and their failures pass
                            ' through unchanged to legacy callers.
                            If DriverNames(0) = "Success" Then
                                ' This uses the same {status, names...} layout and status
                                ' stripping as the Data Logging list.
                                Dim temp(DriverNames.GetLength(0) - 2) As String
                                Dim iCount As Integer

                                If DriverNames.Count > 1 Then
                                    For iCount = 0 To DriverNames.Count - 2
                                        temp(iCount) = DriverNames(iCount + 1)
                                    Next
                                End If

                                If UseProtobuf Then
                                    Dim ms As New MemoryStream

                                    Serializer.Serialize(ms, temp)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True

                                    Return AC_Result
                                Else
                                    RReturn(0) = "Success" : RReturn(1) = temp
                                    Return RReturn
                                End If
                            Else
                                If UseProtobuf Then
                                    Dim Temp2 As String = DriverNames(1)

                                    AC_Result.ErrorString = Temp2

                                    Return AC_Result
                                Else
                                    RReturn(0) = DriverNames(0) : RReturn(1) = DriverNames(1)
                                    Return RReturn
                                End If
                            End If

                        Case "Users"
                            Dim DriverNames() As String = OASUsers.SecureGetUserNames(SecUserName, SecPasswordEncrypted)

                            ' User names use the shared layout, fetched with the credentials only.
                            If DriverNames(0) = "Success" Then
                                ' This uses the same {status, names...} layout and status
                                ' stripping as the Data Logging list.
                                Dim temp(DriverNames.GetLength(0) - 2) As String
                                Dim iCount As Integer

                                If DriverNames.Count > 1 Then
                                    For iCount = 0 To DriverNames.Count - 2
                                        temp(iCount) = DriverNames(iCount + 1)
                                    Next
                                End If

                                If UseProtobuf Then
                                    Dim ms As New MemoryStream

                                    Serializer.Serialize(ms, temp)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True

                                    Return AC_Result
                                Else
                                    RReturn(0) = "Success" : RReturn(1) = temp
                                    Return RReturn
                                End If
                            Else
                                If UseProtobuf Then
                                    Dim Temp2 As String = DriverNames(1)

                                    AC_Result.ErrorString = Temp2

                                    Return AC_Result
                                Else
                                    RReturn(0) = DriverNames(0) : RReturn(1) = DriverNames(1)
                                    Return RReturn
                                End If
                            End If
                        ' SecEnableNames is served from a new ClassOASProperties instance, and
                        ' neither getter called on it receives the caller's credentials.
                        Case "SecEnableNames"
                            Dim OASPropertiesLocal As New ClassOASProperties

                            If UseProtobuf Then
                                ' EnableNames and DisableNames are separate fields of one result
                                ' object. The legacy form carries the same two lists in slots 1
                                ' and 2.
                                Dim Temp As New Config_GetListViewNames_SecEnableNames_Result
                                Dim ms As New MemoryStream

                                Temp.EnableNames = OASPropertiesLocal.GetSecEnableNames
                                Temp.DisableNames = OASPropertiesLocal.GetSecDisableNames

                                Serializer.Serialize(ms, Temp)

                                AC_Result.PackedValueFromResponse = ms.ToArray
                                ' Success is set without any status check, because the two getters
                                ' return plain lists rather than a status pair.
                                AC_Result.Success = True

                                Return AC_Result
                            Else
                                ' This is the only legacy answer with three slots: status, enable
                                ' names, disable names. ReDim without Preserve discards the
                                ' earlier two-slot array.
                                ReDim RReturn(2)
                                ' The getters are called again on the same instance, because this
                                ' branch runs only when the protobuf branch above did not. Legacy
                                ' clients have to read three slots for this ConfigType instead of
                                ' the usual two.
                                RReturn(0) = "Success" : RReturn(1) = OASPropertiesLocal.GetSecEnableNames : RReturn(2) = OASPropertiesLocal.GetSecDisableNames

                                Return RReturn
                            End If

                        ' Example: GetListViewNames for "Options" lands here and answers "Config
                        ' Type Options is not valid."
                        Case Else
                            If UseProtobuf Then
                                AC_Result.ErrorString = "Config Type " & ConfigType & " is not valid."

                                Return AC_Result
                            Else
                                ' This sets slot 0 to "Error" in place of the two-slot default,
                                ' which no branch before it changed.
                                RReturn(0) = "Error" : RReturn(1) = "Config Type " & ConfigType & " is not valid."
                                Return RReturn
                            End If
                    End Select
                ' Remove has no ConfigType switch. The same audit and blank check therefore apply
                ' to every config type, and no subsystem is called in either mode.
                Case "Remove" ' ---------------------- Remove ----------------------
                    If UseProtobuf Then
                        ' The nested body is a single serialized string, and the name is handed to
                        ' the audit before anything else examines it.
                        Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                        ' The audit event is emitted before the blank check, so attempts with a
                        ' blank name are recorded too. Only the audit and the blank check happen
                        ' in this branch. Any non-blank name gets Success.
                        EmitRemoveAttempt(SecUserName, FromConfigApp, ConfigType, Temp)

                        ' VB's = treats Nothing as equal to "", so a name that decodes as Nothing
                        ' is also reported as blank.
                        If Temp = "" Then
                            ' A blank name leaves Success unset and carries only this message.
                            AC_Result.ErrorString = "Name is blank"
                        Else
                            AC_Result.Success = True
                        End If

                        ' Both outcomes share this return.
                        Return AC_Result
                    Else
                        ' Legacy Remove reads its name straight from slot 2, not from an inner
                        ' Object() as the set payloads do. CStr(Nothing) gives Nothing, which the
                        ' blank check treats as "".
                        Dim Temp As String = CStr(AC_OAG(2))

                        ' The legacy audit is emitted before the blank check, exactly as in
                        ' protobuf mode.
                        EmitRemoveAttempt(SecUserName, FromConfigApp, ConfigType, Temp)

                        If Temp = "" Then
                            RReturn(0) = "Error" : RReturn(1) = "Name is blank"
                            Return RReturn
                        Else
                            ' Only slot 0 is set, so a legacy success answer is {"Success",
                            ' Nothing}.
                            RReturn(0) = "Success"
                            Return RReturn
                        End If
                    End If


                Case "GetDefaultProperties" ' ---------------------- GetDefaultProperties ----------------------
                    ' ReDim without Preserve gives a fresh two-slot array with both slots Nothing
                    ' before slot 0 is preset. No branch on this path had widened it.
                    ReDim RReturn(1) : RReturn(0) = "Success"

                    ' Defaults come from a new ClassOASProperties instance. None of the default
                    ' getters below is given the caller's credentials.
                    Dim OASPropertiesLocal As New ClassOASProperties
                    Dim Config As New List(Of ClassProperty)

                    ' A config type not listed here leaves Config as the empty list created above.
                    ' The answer is then Success with an empty property array, not an error.
                    ' ConfigVersion affects only Tags, Drivers, Security and Users.
                    Select Case ConfigType
                        Case "Tags"
                            ' Example: a request carrying version 3 gets GetDefaultTagConfig(3),
                            ' in either wire format.
                            Config = OASPropertiesLocal.GetDefaultTagConfig(ConfigVersion)
                        Case "Drivers"
                            ' Driver defaults also take the request's ConfigVersion.
                            Config = OASPropertiesLocal.GetDefaultDriversConfig(ConfigVersion)
                        Case "Data Logging"
                            Config = OASPropertiesLocal.GetDefaultDataLoggingConfig(False)
                        Case "One Click Data Logging"
                            ' One Click Data Logging shares the data-logging defaults, differing
                            ' only in the flag passed.
                            Config = OASPropertiesLocal.GetDefaultDataLoggingConfig(True)
                        Case "Alarm Logging"
                            ' The alarm-logging defaults take no version or flag, so every client
                            ' receives the same list.
                            Config = OASPropertiesLocal.GetDefaultAlarmLoggingConfig()
                        Case "Alarm Notification"
                            Config = OASPropertiesLocal.GetDefaultAlarmNotificationConfig()
                        Case "Alarm And Event OPC Servers"
                            ' This ConfigType name is matched exactly, spaces included, as in the
                            ' other switches.
                            Config = OASPropertiesLocal.GetDefaultAlarmAndEventsConfig()
                        Case "Reports"
                            Config = OASPropertiesLocal.GetDefaultReportsConfig()
                        Case "Recipes"
                            Config = OASPropertiesLocal.GetDefaultRecipesConfig()
                        Case "Data Route"
                            Config = OASPropertiesLocal.GetDefaultDataRouteConfig()
                        Case "Live Data Cloud Servers"
                            Config = OASPropertiesLocal.GetDefaultLiveDataCloudServersConfig()
                        Case "UDP Broadcast"
                            ' UDP Broadcast and UDP Receive each have their own default set.
                            Config = OASPropertiesLocal.GetDefaultUDPBroadcastConfig()
                        Case "UDP Receive"
                            Config = OASPropertiesLocal.GetDefaultUDPReceiveConfig()
                        Case "Security"
                            ' Security defaults depend on ConfigVersion, like Tags, Drivers and
                            ' Users.
                            Config = OASPropertiesLocal.GetDefaultSecurityConfig(ConfigVersion)
                        Case "Users"
                            ' User defaults take ConfigVersion, the same value the protobuf Users
                            ' set uses to pick its level.
                            Config = OASPropertiesLocal.GetDefaultUsersConfig(ConfigVersion)
                        Case "Options"
                            ' Options defaults take no arguments.
                            Config = OASPropertiesLocal.GetDefaultOptionsConfig()
                        Case "System Status"
                            ' System Status defaults take no arguments, and no rights check gates
                            ' them on this path.
                            Config = OASPropertiesLocal.GetDefaultSystemStatusConfig()
                        Case "Get a Quote"
                            Config = New List(Of ClassProperty)
                            ' Get a Quote has no stored settings. Its default list is one
                            ' placeholder property that asks the client for a method button.
                            Config.Add(New ClassProperty("GetaQuote", "", "", GetType(String), "", ClassProperty.ePropInputType.NeedsMethodButtonFromClient))
                        ' Audit Trail's default is a single placeholder named AuditEntries, built
                        ' the same way as the Get a Quote placeholder. The GetProperties Audit
                        ' Trail branch answers with a property of that same name.
                        Case "Audit Trail"
                            Config = New List(Of ClassProperty)
                            Config.Add(New ClassProperty("AuditEntries", "", "", GetType(String), "", ClassProperty.ePropInputType.NeedsMethodButtonFromClient))
                        Case "License"
                            ' License defaults take no arguments.
                            Config = OASPropertiesLocal.GetDefaultLicenseConfig()
                    End Select

                    If UseProtobuf Then
                        ' The cast to OAS_Property() relies on the True flag. The legacy call
                        ' below passes False and returns that other shape unchanged.
                        Dim cfgArr As OAS_Property() = CType(OASPropertiesLocal.ConvertPropertiesToArray(Config, ConvertPropertiesVersion, True), OAS_Property())
                        Dim ms As New MemoryStream

                        ' The payload is a bare OAS_Property() array. An empty Config list gives
                        ' an empty array that is still answered with Success.
                        Serializer.Serialize(ms, cfgArr)

                        AC_Result.PackedValueFromResponse = ms.ToArray
                        AC_Result.Success = True

                        Return AC_Result
                    Else
                        ' Slot 1 gets the False-flag form from ConvertPropertiesToArray, which is
                        ' neither cast nor checked here.
                        RReturn(1) = OASPropertiesLocal.ConvertPropertiesToArray(Config, ConvertPropertiesVersion, False)
                        Return RReturn
                    End If
                ' GetProperties reads the current settings for one ConfigType. Most branches
                ' decode an item name first, while UDP Broadcast, UDP Receive, Options, System
                ' Status, Get a Quote, Audit Trail and License read no item name.
                Case "GetProperties" ' ---------------------- GetProperties ----------------------
                    ReDim RReturn(1) : RReturn(0) = "Success"
                    Select Case ConfigType
                        Case "Tags"
                            If UseProtobuf Then
                                ' For named reads, the protobuf body is a single serialized string
                                ' holding the item name. The legacy equivalent is slot 2.
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                ' In protobuf mode, Tags use a typed Get_All_Data_For_A_Tag_Result
                                ' instead of the {status, payload} Object() that the other
                                ' property reads return.
                                Dim TempResult As Get_All_Data_For_A_Tag_Result

                                ' The trailing True selects that typed result. Every other
                                ' argument matches the legacy call below.
                                TempResult = OASTags.SecureGetAllDataForATag(SecUserName, SecPasswordEncrypted, Temp, "", 9, False, ConvertPropertiesVersion, True)

                                If TempResult.Success Then
                                    Dim ms As New MemoryStream

                                    ' The whole typed result is serialized as the payload, so the
                                    ' client also receives its embedded Success and ErrorString.
                                    Serializer.Serialize(ms, TempResult)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = TempResult.ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempTagName As String = CStr(AC_OAG(2))

                                ' Legacy callers get the False-flag answer from
                                ' SecureGetAllDataForATag unchanged.
                                Return OASTags.SecureGetAllDataForATag(SecUserName, SecPasswordEncrypted, TempTagName, "", 9, False, ConvertPropertiesVersion, False)
                            End If
                        Case "Drivers"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' ConvertPropertiesVersion appears twice in the argument list, in
                                ' the same positions as in the legacy call below. Only the last
                                ' flag differs between the two calls.
                                t = OASDrivers.SecureGetDriverInterfaceProperties(SecUserName, SecPasswordEncrypted, Temp, ConvertPropertiesVersion, False, ConvertPropertiesVersion, False, True)

                                ' Slot 0 is the status, and slot 1 is either the OAS_Property() on
                                ' success or the message text otherwise. A slot 1 of another type
                                ' throws into the outer Catch.
                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ' CStr on the failure slot expects text. The message is copied
                                    ' into ErrorString unchanged.
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim DriverName As String = CStr(AC_OAG(2))

                                ' The legacy call differs from the protobuf one only in its final
                                ' False, and its answer is returned unchanged.
                                Return OASDrivers.SecureGetDriverInterfaceProperties(SecUserName, SecPasswordEncrypted, DriverName, ConvertPropertiesVersion, False, ConvertPropertiesVersion, False, False)
                            End If
                        Case "Data Logging"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' The same {status, payload} shape applies to every named property
                                ' read below, in both wire formats.
                                t = OASDataLog.SecureGetDB_Parameter_Values(SecUserName, SecPasswordEncrypted, Temp, 2, False, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                ' CStr(AC_OAG(2)) is the database name for legacy callers. The
                                ' protobuf branch reads the same name from the nested string body.
                                Dim TempDBName As String = CStr(AC_OAG(2))

                                Return OASDataLog.SecureGetDB_Parameter_Values(SecUserName, SecPasswordEncrypted, TempDBName, 2, False, ConvertPropertiesVersion, False)
                            End If
                        Case "Alarm Logging"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' Alarm Logging reads use the same fixed arguments and the same
                                ' {status, payload} handling as Data Logging.
                                t = OASAlarmLog.SecureGetAlarmDB_Parameter_Values(SecUserName, SecPasswordEncrypted, Temp, 2, False, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempDBName As String = CStr(AC_OAG(2))

                                Return OASAlarmLog.SecureGetAlarmDB_Parameter_Values(SecUserName, SecPasswordEncrypted, TempDBName, 2, False, ConvertPropertiesVersion, False)
                            End If
                        Case "Alarm Notification"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' The notification read mirrors the alarm-logging read, name first
                                ' and then the same fixed arguments.
                                t = OASAlarmNotification.SecureGetAlarmNotification_Parameter_Values(SecUserName, SecPasswordEncrypted, Temp, 2, False, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempName As String = CStr(AC_OAG(2))

                                Return OASAlarmNotification.SecureGetAlarmNotification_Parameter_Values(SecUserName, SecPasswordEncrypted, TempName, 2, False, ConvertPropertiesVersion, False)
                            End If
                        Case "Alarm And Event OPC Servers"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' This call has no Boolean between the constant 2 and
                                ' ConvertPropertiesVersion, so it takes one argument fewer than
                                ' the logging reads.
                                t = OASAEOPC.SecureGetAEOPCServerProperties(SecUserName, SecPasswordEncrypted, Temp, 2, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempName As String = CStr(AC_OAG(2))

                                Return OASAEOPC.SecureGetAEOPCServerProperties(SecUserName, SecPasswordEncrypted, TempName, 2, ConvertPropertiesVersion, False)
                            End If
                        Case "Reports"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' Report reads take the same argument shape as the AE OPC server
                                ' read.
                                t = OASReports.SecureGetReport_Parameter_Values(SecUserName, SecPasswordEncrypted, Temp, 2, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempReportName As String = CStr(AC_OAG(2))

                                Return OASReports.SecureGetReport_Parameter_Values(SecUserName, SecPasswordEncrypted, TempReportName, 2, ConvertPropertiesVersion, False)
                            End If
                        Case "Recipes"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' Recipe reads carry the same False flag as the logging reads.
                                t = OASRecipes.SecureGetRecipe_Parameter_Values(SecUserName, SecPasswordEncrypted, Temp, 2, False, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempRecipeName As String = CStr(AC_OAG(2))

                                Return OASRecipes.SecureGetRecipe_Parameter_Values(SecUserName, SecPasswordEncrypted, TempRecipeName, 2, False, ConvertPropertiesVersion, False)
                            End If
                        Case "Data Route"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' Data Route reads follow the logging pattern, with the name taken
                                ' from the nested string body.
                                t = OASDataRoute.SecureGetDataRoute_Parameter_Values(SecUserName, SecPasswordEncrypted, Temp, 2, False, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempDataRouteName As String = CStr(AC_OAG(2))

                                Return OASDataRoute.SecureGetDataRoute_Parameter_Values(SecUserName, SecPasswordEncrypted, TempDataRouteName, 2, False, ConvertPropertiesVersion, False)
                            End If

                        Case "Live Data Cloud Servers"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' OASLDC supplies the Live Data Cloud Servers properties, with the
                                ' same argument order as the AE OPC server read.
                                t = OASLDC.SecureGetRemoteSCADAHostingProperties(SecUserName, SecPasswordEncrypted, Temp, 2, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempRemoteSCADAHostingName As String = CStr(AC_OAG(2))

                                Return OASLDC.SecureGetRemoteSCADAHostingProperties(SecUserName, SecPasswordEncrypted, TempRemoteSCADAHostingName, 2, ConvertPropertiesVersion, False)
                            End If

                        ' The UDP Broadcast, UDP Receive, Options and License reads take no item
                        ' name. Any request body is ignored here.
                        Case "UDP Broadcast"
                            If UseProtobuf Then
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' UDP Broadcast passes False and then True after
                                ' ConvertPropertiesVersion. The legacy call differs only in that
                                ' last flag.
                                t = OASUDPBroadcast.SecureGetUDPBroadcastProperties(SecUserName, SecPasswordEncrypted, ConvertPropertiesVersion, False, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Return OASUDPBroadcast.SecureGetUDPBroadcastProperties(SecUserName, SecPasswordEncrypted, ConvertPropertiesVersion, False, False)
                            End If
                        Case "UDP Receive"
                            If UseProtobuf Then
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' UDP Receive uses the same flag pattern as UDP Broadcast.
                                t = OASUDPReceive.SecureGetUDPReceiveProperties(SecUserName, SecPasswordEncrypted, ConvertPropertiesVersion, False, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Return OASUDPReceive.SecureGetUDPReceiveProperties(SecUserName, SecPasswordEncrypted, ConvertPropertiesVersion, False, False)
                            End If

                        Case "Security"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' Security reads take a name from the nested body and no Boolean
                                ' before ConvertPropertiesVersion.
                                t = OASSecurity.SecureGetSecurity_Parameter_Values(SecUserName, SecPasswordEncrypted, Temp, 2, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempName As String = CStr(AC_OAG(2))

                                Return OASSecurity.SecureGetSecurity_Parameter_Values(SecUserName, SecPasswordEncrypted, TempName, 2, ConvertPropertiesVersion, False)
                            End If

                        Case "Users"
                            If UseProtobuf Then
                                Dim Temp As String = Serializer.Deserialize(Of String)(New MemoryStream(AC_SubValues.PackedValueFromRequest))
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' User reads take the same argument shape as Security reads.
                                t = OASUsers.SecureGetUser_Parameter_Values(SecUserName, SecPasswordEncrypted, Temp, 2, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Dim TempName As String = CStr(AC_OAG(2))

                                Return OASUsers.SecureGetUser_Parameter_Values(SecUserName, SecPasswordEncrypted, TempName, 2, ConvertPropertiesVersion, False)
                            End If
                        Case "Options"
                            If UseProtobuf Then
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' Options passes several fixed flags. Only the final one differs
                                ' between this call and the legacy call below.
                                t = OASOptions.SecureGetOptions(SecUserName, SecPasswordEncrypted, 2, True, False, ConvertPropertiesVersion, False, False, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Return OASOptions.SecureGetOptions(SecUserName, SecPasswordEncrypted, 2, True, False, ConvertPropertiesVersion, False, False, False)
                            End If
                        Case "System Status"
                            Dim ErrorString As String = ""

                            ' Status properties are gated on the "GetSystemStatus" right before
                            ' anything is read.
                            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSystemStatus", ErrorString, False) Then
                                If UseProtobuf Then
                                    AC_Result.ErrorString = "Invalid Security Access for Getting Status" & vbCrLf & vbCrLf & ErrorString

                                    Return AC_Result
                                Else
                                    RReturn(0) = "Error" : RReturn(1) = "Invalid Security Access for Getting Status" & vbCrLf & vbCrLf & ErrorString
                                    Return RReturn
                                End If
                            End If

                            If UseProtobuf Then
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim StatusErrorString As String

                                ' GetSystemStatus is given no credentials. Access on this path
                                ' rests on the ValidUserID call above.
                                t = ModuleCommon_Status.GetSystemStatus(2, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ' A new variable name is needed here, because the branch
                                    ' already declares ErrorString for the rights check.
                                    StatusErrorString = CStr(t(1))
                                    AC_Result.ErrorString = StatusErrorString
                                End If

                                Return AC_Result
                            Else
                                ' Legacy callers get the status answer unchanged.
                                Return ModuleCommon_Status.GetSystemStatus(2, ConvertPropertiesVersion, False)
                            End If

                        Case "Get a Quote"
                            Dim ErrorString As String = ""

                            ' Quotes are gated on the same "GetSystemStatus" right as System
                            ' Status, but with their own message.
                            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSystemStatus", ErrorString, False) Then
                                If UseProtobuf Then
                                    AC_Result.ErrorString = "Invalid Security Access for Getting Quote" & vbCrLf & vbCrLf & ErrorString

                                    Return AC_Result
                                Else
                                    RReturn(0) = "Error" : RReturn(1) = "Invalid Security Access for Getting Quote" & vbCrLf & vbCrLf & ErrorString
                                    Return RReturn
                                End If
                            End If

                            If UseProtobuf Then
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream

                                ' The quote is built from UsageLedger without a name or body from
                                ' the request. Only ConvertPropertiesVersion and the format flag
                                ' affect it.
                                t = UsageLedger.GetQuoteAsObjectArray(ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ' The failure text in slot 1 goes straight into ErrorString.
                                    AC_Result.ErrorString = CStr(t(1))
                                End If

                                Return AC_Result
                            Else
                                ' Legacy callers get the quote answer unchanged.
                                Return UsageLedger.GetQuoteAsObjectArray(ConvertPropertiesVersion, False)
                            End If

                        Case "Audit Trail"
                            ' Returns the recent audit events as a JSON snapshot for the read-only Audit
                            ' Trail viewer.
                            '
                            ' Optional request body (Protobuf mode) is a long[]:
                            '   [0] = desired EventCount (clamped to 1..100000, default 1000)
                            '   [1] = optional BeforeTimestampUsec filter (when > 0, server skips newer events)
                            '   [2] = optional AfterTimestampUsec  filter (when > 0, server skips older events)
                            '
                            ' Tolerant decode: if the request body is the legacy format
                            ' (single int count, no filters) we still accept it.
                            Dim ErrorString As String = ""

                            ' Reading the audit trail is gated on the "GetOptions" right. A failed
                            ' check returns before any audit data is read.
                            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) Then
                                If UseProtobuf Then
                                    AC_Result.ErrorString = "Invalid Security Access for Audit Trail" & vbCrLf & vbCrLf & ErrorString

                                    Return AC_Result
                                Else
                                    RReturn(0) = "Error" : RReturn(1) = "Invalid Security Access for Audit Trail" & vbCrLf & vbCrLf & ErrorString
                                    Return RReturn
                                End If
                            End If

                            ' These defaults apply to any request that does not override them: a
                            ' count of 1000, and 0 for both timestamp filters.
                            Dim DesiredEventCount As Integer = 1000
                            ' 0 is the no-filter value on both sides. Only strictly positive
                            ' request values replace it.
                            Dim BeforeTimestampUsec As Long = 0
                            Dim AfterTimestampUsec As Long = 0

                            ' Every decode failure is swallowed, so a malformed body never fails
                            ' the request. The worst outcome is the default parameters.
                            Try
                                ' Only protobuf requests can tune the query. Legacy callers and
                                ' protobuf requests with a null or empty body always get 1000
                                ' events with no time filters.
                                If UseProtobuf AndAlso AC_SubValues.PackedValueFromRequest IsNot Nothing AndAlso AC_SubValues.PackedValueFromRequest.Length > 0 Then
                                    ' Try long[] first
                                    Dim parsedLongPack As Boolean = False
                                    ' parsedLongPack is set only when the decoded long[] has at
                                    ' least one element. An empty long[] or a decode exception
                                    ' leaves it False, and the single-Integer form is then tried
                                    ' on the same bytes.
                                    Try
                                        ' Each attempt opens its own stream over the same bytes,
                                        ' so a failed long[] decode does not leave a half-read
                                        ' stream for the Integer fallback.
                                        Using ms As New MemoryStream(AC_SubValues.PackedValueFromRequest)
                                            Dim longPack() As Long = Serializer.Deserialize(Of Long())(ms)
                                            If longPack IsNot Nothing AndAlso longPack.Length >= 1 Then
                                                ' The count is clamped into 1..100000 rather than
                                                ' rejected. Examples: {0} gives 1, {-5} gives 1,
                                                ' {250000} gives 100000, {500} gives 500.
                                                DesiredEventCount = CInt(Math.Max(1L, Math.Min(100000L, longPack(0))))
                                                ' The filters are read only when all three slots are
                                                ' present, so a two-element body sets the count
                                                ' alone. A zero or negative filter keeps 0, which
                                                ' BuildJsonForViewer receives as no filter on that
                                                ' side.
                                                If longPack.Length >= 3 Then
                                                    ' Example: {500, 9000, 0} keeps count 500, sets the
                                                    ' before filter to 9000 and leaves the after filter
                                                    ' at 0.
                                                    If longPack(1) > 0 Then BeforeTimestampUsec = longPack(1)
                                                    ' No order between the two filters is checked here.
                                                    ' A before value smaller than the after value is
                                                    ' passed on as given.
                                                    If longPack(2) > 0 Then AfterTimestampUsec = longPack(2)
                                                End If
                                                parsedLongPack = True
                                            End If
                                        End Using
                                    Catch
                                    End Try

                                    ' Fall back to a single Integer count (legacy clients)
                                    If Not parsedLongPack Then
                                        Try
                                            Using ms As New MemoryStream(AC_SubValues.PackedValueFromRequest)
                                                Dim intCount As Integer = Serializer.Deserialize(Of Integer)(ms)
                                                ' The legacy count is not clamped. Values outside
                                                ' 1..100000 are ignored and the default 1000 stays.
                                                ' Example: an Integer 200000 yields 1000, whereas a
                                                ' long[] {200000} yields 100000.
                                                If intCount > 0 AndAlso intCount <= 100000 Then DesiredEventCount = intCount
                                            End Using
                                        Catch
                                        End Try
                                    End If
                                End If
                            Catch
                            End Try

                            ' BuildJsonForViewer receives the three settled values. The JSON it
                            ' returns becomes the value of the single AuditEntries property.
                            Dim AuditTrailJson As String = AuditTrail.BuildJsonForViewer(DesiredEventCount, BeforeTimestampUsec, AfterTimestampUsec)

                            ' OASProperties(0) is the only slot of this one-element array.
                            Dim OASProperties(0) As OAS_Property
                            ' The JSON is wrapped in one property named AuditEntries, with
                            ' NeedsMethodButtonFromClient as its input type. This matches the
                            ' single default property that GetDefaultProperties lists for "Audit
                            ' Trail". PropertyType is the type's full name as a string, not a
                            ' Type.
                            OASProperties(0) = New OAS_Property With {.Name = "AuditEntries", .Description = "", .Help = "", .PropertyType = GetType(String).FullName, _
                            .OASValue = New OAS_Value(AuditTrailJson), .InputType = ClassProperty.ePropInputType.NeedsMethodButtonFromClient, _
                            .Binding = "", .Units = ""}

                            If UseProtobuf Then
                                Dim ms As New MemoryStream
                                Serializer.Serialize(ms, OASProperties)
                                AC_Result.PackedValueFromResponse = ms.ToArray
                                AC_Result.Success = True
                                Return AC_Result
                            Else
                                ' Legacy callers receive the same one-element OAS_Property() in
                                ' slot 1, not a ConvertPropertiesToArray result.
                                RReturn(0) = "Success" : RReturn(1) = OASProperties
                                Return RReturn
                            End If

                        Case "License"
                            If UseProtobuf Then
                                Dim t() As Object
                                Dim ackProperties() As OAS_Property
                                Dim ms As New MemoryStream
                                Dim ErrorString As String

                                ' License values take the credentials and ConvertPropertiesVersion
                                ' but no item name.
                                t = OASLicense.SecureGetLicenseValues(SecUserName, SecPasswordEncrypted, ConvertPropertiesVersion, True)

                                If CStr(t(0)) = "Success" Then
                                    ackProperties = CType(t(1), OAS_Property())

                                    Serializer.Serialize(ms, ackProperties)

                                    AC_Result.PackedValueFromResponse = ms.ToArray
                                    AC_Result.Success = True
                                Else
                                    ErrorString = CStr(t(1))
                                    AC_Result.ErrorString = ErrorString
                                End If

                                Return AC_Result
                            Else
                                Return OASLicense.SecureGetLicenseValues(SecUserName, SecPasswordEncrypted, ConvertPropertiesVersion, False)
                            End If

                        ' Protobuf requests with an unlisted config type do nothing here and fall
                        ' through to "Request Name Not Found". Legacy requests first answer "Name
                        ' is blank" when slot 2 is empty. A missing slot 2 throws into the outer
                        ' Catch.
                        Case Else
                            If Not UseProtobuf Then
                                ' CStr(Nothing) is Nothing, which compares equal to "", so a
                                ' Nothing slot 2 also answers "Name is blank".
                                If CStr(AC_OAG(2)) = "" Then
                                    RReturn(0) = "Error" : RReturn(1) = "Name is blank"
                                    Return RReturn
                                End If
                            End If
                    End Select
                ' SetProperties writes item values for one ConfigType. Every request is first
                ' passed to the audit step and then handed to the matching subsystem setter.
                Case "SetProperties" ' ---------------------- SetProperties ----------------------
                    ' ----------------- Emit the SET audit event -----------------
                    If UseProtobuf Then
                        ' The audit decode is separate from the operation's own decode, and any
                        ' failure here is swallowed. An unreadable body still reaches the handler
                        ' below, which decodes it again and reports its own error. The audit event
                        ' therefore never decides whether the set runs.
                        Try
                            ' This stream belongs to the audit step only. Each handler below
                            ' builds its own stream over the same bytes and decodes them again.
                            Using ms As New MemoryStream(AC_SubValues.PackedValueFromRequest)
                                Dim SetProperty As Config_SetProperties = Serializer.Deserialize(Of Config_SetProperties)(ms)
                                ' Array.Empty gives a zero-length array rather than Nothing, so
                                ' EmitSetAttempt receives an empty list when no values were sent.
                                Dim OASValuesArray() As Object = Array.Empty(Of Object)()

                                ' A null OASValues gives the audit an empty value list. The
                                ' handlers below size their arrays from OASValues.Length without
                                ' this check. The same request therefore raises there and comes
                                ' back as the exception message through the outer Catch.
                                If SetProperty.OASValues IsNot Nothing Then
                                    ' Example: three incoming values give ReDim OASValuesArray(2),
                                    ' with slots 0 to 2.
                                    ReDim OASValuesArray(SetProperty.OASValues.Length - 1)

                                    For i As Integer = 0 To SetProperty.OASValues.Length - 1
                                        ' A single value that cannot be converted is recorded as
                                        ' Nothing, so one bad value does not drop the whole audit
                                        ' event or shift later values out of position.
                                        Try
                                            OASValuesArray(i) = SetProperty.OASValues(i).GetValue()
                                        Catch
                                            OASValuesArray(i) = Nothing
                                        End Try
                                    Next i
                                End If

                                ' The name, item names, converted values, changed-property names
                                ' and Adding flag all come from the same decoded request. Unlike
                                ' the add, delete and remove audits, this call also receives
                                ' SecPasswordEncrypted.
                                EmitSetAttempt(SecUserName, SecPasswordEncrypted, FromConfigApp, ConfigType, SetProperty.Name, SetProperty.ItemNames, OASValuesArray, SetProperty.ChangedPropertyNames, SetProperty.Adding)
                            End Using
                        Catch
                        End Try
                    Else
                        Try
                            ' The legacy audit reads the same inner array that the handler reads
                            ' again below. A malformed array is swallowed here and fails in the
                            ' handler instead.
                            Dim SetParts() As Object = CType(AC_OAG(2), Object())
                            Dim TagName As String = CStr(SetParts(0))
                            Dim ItemNames() As String = CType(SetParts(1), String())
                            Dim OASValues() As Object = CType(SetParts(2), Object())
                            Dim SetAdding As Boolean = False

                            ' For the audit, the Adding slot is optional and a failed CBool leaves
                            ' it False. The Drivers, Alarm And Event OPC Servers and Live Data
                            ' Cloud Servers handlers read slot 3 directly, so for them the slot is
                            ' required.
                            If SetParts.Length >= 4 Then
                                Try
                                    ' CBool accepts a Boolean or text such as "True". Text like
                                    ' "yes" throws, is swallowed, and leaves the flag False.
                                    SetAdding = CBool(SetParts(3))
                                Catch
                                End Try
                            End If

                            ' The legacy format carries no changed-property list, so the audit
                            ' receives Nothing for it. Only protobuf requests supply
                            ' ChangedPropertyNames.
                            EmitSetAttempt(SecUserName, SecPasswordEncrypted, FromConfigApp, ConfigType, TagName, ItemNames, OASValues, Nothing, SetAdding)
                        Catch
                        End Try
                    End If

                    ' Every listed ConfigType returns from its own case. An unlisted one reaches
                    ' the Case Else at the end.
                    Select Case ConfigType
                        Case "Tags"
                            Dim temptime As DateTime

                            ' The timestamp is taken once, before either branch, and
                            ' TimeStampIsUTC picks UTC or local time. Both wire formats therefore
                            ' stamp the set the same way.
                            If TimeStampIsUTC Then
                                temptime = DateTime.UtcNow
                            Else
                                temptime = DateTime.Now
                            End If

                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                ' This is a second, independent decode of the same body, because
                                ' the audit step above does not pass its result on.
                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ' OASValues is required in this and every following protobuf set
                                ' branch. A Nothing value throws here and is answered with the
                                ' exception message.
                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                ' GetValue turns each OAS_Value into a plain object. Unlike the
                                ' audit loop, a failing conversion here is not caught and ends the
                                ' request with the exception message.
                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' The answer's slot 0 is the status and slot 1 the message on
                                ' failure. The tag setter receives the item names and values
                                ' before the tag name and the timestamp.
                                tempStringArray = OASTags.OrganizeSetTagProperties(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, temptime)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                ' Legacy set payload layout: slot 0 is the item name, slot 1 is
                                ' String() item names, slot 2 is Object() values. The two arrays
                                ' are paired by index.
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim TagName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                ' Legacy tag sets return the setter's String() answer unchanged.
                                Return OASTags.OrganizeSetTagProperties(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, TagName, temptime)
                            End If

                        Case "Drivers"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Adding is forwarded to the driver setter, and the setter's
                                ' status then decides the deferred-add confirmation below.
                                tempStringArray = OASDrivers.OrganizeSetDriverInterfaceProperties(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, setProperty.Adding)
                                ' ConfirmOrDropDeferredAdd is called only on the three branches
                                ' that pass an Adding flag. It is always called with whether the
                                ' set succeeded, both on success and on failure, and before the
                                ' answer is built.
                                ConfirmOrDropDeferredAdd(tempStringArray(0) = "Success")

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim DriverName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())
                                ' Unlike the audit decode, this read of the Adding slot is
                                ' unguarded, so a three-slot payload throws here.
                                Dim SetAdding As Boolean = CBool(temp(3))

                                Dim localTempItemNames() As String = OASDrivers.OrganizeSetDriverInterfaceProperties(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, DriverName, SetAdding)
                                ' A Nothing or empty result array counts as failure here. The raw
                                ' string array is then returned to the legacy caller unchanged.
                                ConfirmOrDropDeferredAdd(Not localTempItemNames Is Nothing AndAlso localTempItemNames.Length > 0 AndAlso localTempItemNames(0) = "Success")

                                ' This branch uses the same deferred-add confirmation as the
                                ' Drivers branch.
                                Return localTempItemNames 'require a string() when a real client
                            End If

                        Case "Data Logging"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Data Logging sets pass the constant 2 and three False flags,
                                ' identically in both formats.
                                tempStringArray = OASDataLog.SecureSetDB_Parameter_Values(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, 2, False, False, False)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim TempDataLogName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                Return OASDataLog.SecureSetDB_Parameter_Values(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, TempDataLogName, 2, False, False, False)
                            End If

                        Case "One Click Data Logging"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' OneClickDatabase receives no name. The request's Name is decoded
                                ' but not passed on.
                                tempStringArray = OASDataLog.OneClickDatabase(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, 2, False)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                ' One Click Data Logging ignores the name in slot 0. Only the item
                                ' names and values are used.
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim TempItemNames() As String = CType(temp(1), String())
                                Dim TempOASValues() As Object = CType(temp(2), Object())

                                Return OASDataLog.OneClickDatabase(SecUserName, SecPasswordEncrypted, TempItemNames, TempOASValues, 2, False)
                            End If

                        Case "Alarm Logging"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Alarm Logging sets pass the name after the values, followed by
                                ' the constant 2 and two False flags.
                                tempStringArray = OASAlarmLog.SecureSetAlarmDB_Parameter_Values(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, 2, False, False)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim TempDataLogName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                Return OASAlarmLog.SecureSetAlarmDB_Parameter_Values(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, TempDataLogName, 2, False, False)
                            End If

                        Case "Alarm Notification"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Alarm Notification sets use the same argument shape as Alarm
                                ' Logging sets.
                                tempStringArray = OASAlarmNotification.SecureSetAlarmNotification_Parameter_Values(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, 2, False, False)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim TempDataLogName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                Return OASAlarmNotification.SecureSetAlarmNotification_Parameter_Values(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, TempDataLogName, 2, False, False)
                            End If

                        Case "Alarm And Event OPC Servers"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' The Adding flag and a trailing constant 8 go to the AE OPC
                                ' setter. The legacy call below passes the same constant.
                                tempStringArray = OASAEOPC.SecureSetAEOPCServer(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, setProperty.Adding, 8)
                                ' This branch uses the same deferred-add confirmation as the
                                ' Drivers branch.
                                ConfirmOrDropDeferredAdd(tempStringArray(0) = "Success")

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim TempName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())
                                ' CBool on slot 3 is unguarded here, as in the Drivers branch, so
                                ' a three-slot payload throws into the outer Catch.
                                Dim tempAdding As Boolean = CBool(temp(3))

                                Dim localTempItemNames() As String = OASAEOPC.SecureSetAEOPCServer(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, TempName, tempAdding, 8)
                                ' A Nothing or empty result array counts as failure for the
                                ' confirmation, the same rule as the Drivers branch.
                                ConfirmOrDropDeferredAdd(Not localTempItemNames Is Nothing AndAlso localTempItemNames.Length > 0 AndAlso localTempItemNames(0) = "Success")

                                Return localTempItemNames 'require a string() when a real client
                            End If

                        Case "Reports"
                            Dim ReportName As String
                            Dim ItemNames() As String
                            Dim OASValues() As Object
                            ' ReportType starts empty, and only the protobuf path fills it, from
                            ' String1.
                            Dim ReportType As String = ""

                            If UseProtobuf Then
                                Dim temp As Config_SetProperties = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ' The value array is sized from OASValues, while ItemNames comes
                                ' from a separate field. The two are expected to have the same
                                ' length, because the conversion loop pairs them by index.
                                ReDim OASValues(temp.OASValues.Length - 1)
                                For iCount As Integer = 0 To temp.OASValues.Length - 1
                                    OASValues(iCount) = temp.OASValues(iCount).GetValue()
                                Next

                                ReportName = temp.Name
                                ItemNames = temp.ItemNames
                                ' For Reports, the String1 field of the request carries the report
                                ' type that is later passed to the setter.
                                ReportType = temp.String1
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                ReportName = CStr(temp(0))
                                ItemNames = CType(temp(1), String())
                                OASValues = CType(temp(2), Object())
                            End If

                            'convert old names to section/page type
                            Dim DestReportType As ClassOASProperties.ReportTypes = ClassOASProperties.ReportTypes.RDLorPage
                            ' GotDestReportType turns on at the ReportType item and never turns
                            ' off, so every later position in the same pass is filtered.
                            Dim GotDestReportType As Boolean = False

                            ' Blanking only starts once the "ReportType" item has been seen.
                            ' Output-type items placed before it in ItemNames pass through
                            ' unchanged. Renamed items keep their index, so ItemNames and
                            ' OASValues stay aligned. Example:
                            ' {"ReportType","OutputTypeClassic","OutputTypeSection","OutputTypePage"}
                            ' with ReportType "Section" becomes
                            ' {"ReportType","blank","OutputTypeSection","blank"}. ItemNames is
                            ' changed in place; in legacy mode that is the array held inside
                            ' AC_OAG.
                            For iCount As Integer = 0 To ItemNames.GetLength(0) - 1
                                'get the report type
                                If ItemNames(iCount) = "ReportType" Then
                                    ' A ReportType value other than the three listed leaves
                                    ' DestReportType at its RDLorPage default but still counts as
                                    ' found. Classic and Section output items are then blanked.
                                    ' OASValues is indexed by the ItemNames position, so a
                                    ' ReportType item with no value at that index throws into the
                                    ' outer Catch.
                                    Select Case CStr(OASValues(iCount))
                                        Case "Classic"
                                            DestReportType = ClassOASProperties.ReportTypes.Classic
                                        Case "RDLorPage"
                                            DestReportType = ClassOASProperties.ReportTypes.RDLorPage
                                        Case "Section"
                                            DestReportType = ClassOASProperties.ReportTypes.Section
                                    End Select

                                    GotDestReportType = True
                                End If

                                If GotDestReportType Then
                                    ' Only the output item that belongs to the chosen type
                                    ' survives. For Classic, OutputTypeSection and OutputTypePage
                                    ' become "blank". For RDLorPage, OutputTypeClassic and
                                    ' OutputTypeSection do.
                                    If ItemNames(iCount) = "OutputTypeClassic" AndAlso DestReportType <> ClassOASProperties.ReportTypes.Classic Then
                                        'don't need this
                                        ItemNames(iCount) = "blank"
                                    End If

                                    If ItemNames(iCount) = "OutputTypeSection" AndAlso DestReportType <> ClassOASProperties.ReportTypes.Section Then
                                        'don't need this
                                        ItemNames(iCount) = "blank"
                                    End If

                                    If ItemNames(iCount) = "OutputTypePage" AndAlso DestReportType <> ClassOASProperties.ReportTypes.RDLorPage Then
                                        'don't need this
                                        ItemNames(iCount) = "blank"
                                    End If
                                End If
                            Next

                            If UseProtobuf Then
                                ' Protobuf requests pass the client's String1 as the report type.
                                ' The legacy branch passes "" because its payload has no such
                                ' field.
                                Dim TempStringArray() As String = OASReports.SecureSetReport_Parameter_Values(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, ReportName, 2, False, ReportType)

                                If TempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = TempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                ' Legacy report sets pass "" as the report type and return the
                                ' setter's answer unchanged.
                                Return OASReports.SecureSetReport_Parameter_Values(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, ReportName, 2, False, "")
                            End If

                        Case "Recipes"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Recipe sets pass the name after the values, with the constant 2
                                ' and two False flags.
                                tempStringArray = OASRecipes.SecureSetRecipe_Parameter_Values(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, 2, False, False)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim RecipeName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                Return OASRecipes.SecureSetRecipe_Parameter_Values(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, RecipeName, 2, False, False)
                            End If

                        Case "Data Route"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Data Route sets use the same trailing arguments as Data Logging
                                ' sets.
                                tempStringArray = OASDataRoute.SecureSetDataRoute_Parameter_Values(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, 2, False, False, False)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim DataRouteName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                Return OASDataRoute.SecureSetDataRoute_Parameter_Values(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, DataRouteName, 2, False, False, False)
                            End If

                        Case "Live Data Cloud Servers"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Live Data Cloud Servers use an Organize setter that takes an
                                ' Adding flag, like Drivers, and feed its status to the
                                ' deferred-add confirmation.
                                tempStringArray = OASLDC.OrganizeSetRemoteSCADAHostingProperties(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, setProperty.Adding)
                                ' This branch uses the same deferred-add confirmation as the
                                ' Drivers branch.
                                ConfirmOrDropDeferredAdd(tempStringArray(0) = "Success")

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim TempName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())
                                Dim SetAdding As Boolean = CBool(temp(3))

                                Dim localTempItemNames() As String = OASLDC.OrganizeSetRemoteSCADAHostingProperties(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, TempName, SetAdding)
                                ' A Nothing or empty result array counts as failure for the
                                ' confirmation, the same rule as the Drivers branch.
                                ConfirmOrDropDeferredAdd(Not localTempItemNames Is Nothing AndAlso localTempItemNames.Length > 0 AndAlso localTempItemNames(0) = "Success")

                                Return localTempItemNames 'require a string() when a real client
                            End If

                        Case "UDP Broadcast"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' UDP setters take only the credentials, item names and values.
                                tempStringArray = OASUDPBroadcast.SecureSetUDPBroadcastProperties(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                ' UDP sets ignore the name in slot 0, and the protobuf branch
                                ' likewise ignores Name.
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                Return OASUDPBroadcast.SecureSetUDPBroadcastProperties(SecUserName, SecPasswordEncrypted, ItemNames, OASValues)
                            End If

                        Case "UDP Receive"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' UDP Receive sets mirror UDP Broadcast sets.
                                tempStringArray = OASUDPReceive.SecureSetUDPReceiveProperties(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                Return OASUDPReceive.SecureSetUDPReceiveProperties(SecUserName, SecPasswordEncrypted, ItemNames, OASValues)
                            End If

                        Case "Security"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Security sets pass the name and the constant 2 after the values.
                                tempStringArray = OASSecurity.SecureSetSecurity_Parameter_Values(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, 2)

                                If tempStringArray(0) = "Success" Then
                                    ' The security configuration is saved only after a successful
                                    ' set. A failed set skips the save.
                                    OASSecurity.localSaveSecurityConfiguration()

                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim TempName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                Dim localTempStringArray() As String = OASSecurity.SecureSetSecurity_Parameter_Values(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, TempName, 2)

                                'see if need to save the configuration
                                If localTempStringArray(0) = "Success" Then
                                    OASSecurity.localSaveSecurityConfiguration()
                                End If

                                ' The setter's String() is returned unchanged whether or not the
                                ' save above ran.
                                Return localTempStringArray
                            End If

                        Case "Users"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' The user level is 2 unless the client reports ConfigVersion 3 or
                                ' higher, in which case that version is passed through. Example:
                                ' ConfigVersion 2 gives 2, and ConfigVersion 4 gives 4.
                                Dim lv As Integer = 2
                                If ConfigVersion >= 3 Then lv = ConfigVersion
                                ' The chosen level is passed last, where the legacy call below
                                ' passes a fixed 2.
                                tempStringArray = OASUsers.SecureSetUser_Parameter_Values(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, setProperty.Name, lv)

                                If tempStringArray(0) = "Success" Then
                                    OASSecurity.localSaveSecurityConfiguration()

                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim TempName As String = CStr(temp(0))
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                ' Legacy requests always use level 2, whatever config version they
                                ' carried in slot 0.
                                Dim localTempStringArray() As String = OASUsers.SecureSetUser_Parameter_Values(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, TempName, 2)

                                'see if need to save the configuration
                                If localTempStringArray(0) = "Success" Then
                                    ' Users changes are persisted through the security
                                    ' configuration save, just as in the Security branch.
                                    OASSecurity.localSaveSecurityConfiguration()
                                End If

                                Return localTempStringArray
                            End If

                        Case "Options"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Protobuf requests pass the caller's FromConfigApp. The legacy
                                ' branch below always passes True.
                                tempStringArray = OASOptions.SecureSetOptions(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray, 2, FromConfigApp)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                ' Legacy Options sets return the setter's answer unchanged.
                                Return OASOptions.SecureSetOptions(SecUserName, SecPasswordEncrypted, ItemNames, OASValues, 2, True)
                            End If

                        Case Else
                            ' For an unlisted config type, a legacy request is answered "Name is
                            ' blank" only when slot 0 of the payload converts to "". Otherwise it
                            ' falls through to "Request Name Not Found", and a failed conversion
                            ' goes to the outer Catch.
                            If Not UseProtobuf Then
                                ' Slot 2 must be an Object() here. Any other type throws
                                ' InvalidCastException into the outer Catch.
                                Dim temp() As Object = CType(AC_OAG(2), Object())

                                ' CStr(Nothing) compares equal to "", so a Nothing name also
                                ' answers "Name is blank".
                                If CStr(temp(0)) = "" Then
                                    RReturn(0) = "Error" : RReturn(1) = "Name is blank"
                                    Return RReturn
                                End If
                            End If
                    End Select
                ' The add audit runs before the ConfigType switch, and its decode failures are
                ' swallowed, so auditing never blocks the add.
                Case "AddItem"
                    ' ----------------- Emit the ADD audit event -----------------
                    If UseProtobuf Then
                        Try
                            Using ms As New MemoryStream(AC_SubValues.PackedValueFromRequest)
                                Dim AddProperty As Config_SetProperties = Serializer.Deserialize(Of Config_SetProperties)(ms)
                                ' The add audit records only the item names. Values are not logged
                                ' for adds.
                                EmitAddAttempt(SecUserName, FromConfigApp, ConfigType, AddProperty.ItemNames)
                            End Using
                        Catch
                        End Try
                    Else
                        Try
                            ' Slot 2 of the legacy request should hold {name, item names, values}.
                            ' Only slot 1 is read for the audit.
                            Dim AddParts() As Object = CType(AC_OAG(2), Object())
                            Dim AddItemNames() As String = CType(AddParts(1), String())
                            EmitAddAttempt(SecUserName, FromConfigApp, ConfigType, AddItemNames)
                        Catch
                        End Try
                    End If

                    ' Only UDP Broadcast and UDP Receive support AddItem. Other config types are
                    ' still audited above, then fall through to "Request Name Not Found".
                    Select Case ConfigType
                        Case "UDP Broadcast"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                ' The add decode is independent of the audit decode above.
                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Item names and values go to the add call as two arrays paired by
                                ' index, converted the same way as for sets.
                                tempStringArray = OASUDPBroadcast.SecureAddUDPBroadcastIPAddress(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                ' Legacy add answers are returned unchanged.
                                Return OASUDPBroadcast.SecureAddUDPBroadcastIPAddress(SecUserName, SecPasswordEncrypted, ItemNames, OASValues)
                            End If

                        Case "UDP Receive"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Adding a UDP Receive port follows the same shape as adding a
                                ' broadcast address.
                                tempStringArray = OASUDPReceive.SecureAddUDPReceivePort(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                Return OASUDPReceive.SecureAddUDPReceivePort(SecUserName, SecPasswordEncrypted, ItemNames, OASValues)
                            End If
                    End Select
                ' DeleteItem follows the AddItem layout: an audit first, then a handler for UDP
                ' Broadcast and UDP Receive only.
                Case "DeleteItem"
                    ' ----------------- Emit the DELETE audit event -----------------
                    If UseProtobuf Then
                        Try
                            Using ms As New MemoryStream(AC_SubValues.PackedValueFromRequest)
                                Dim DeleteProperty As Config_SetProperties = Serializer.Deserialize(Of Config_SetProperties)(ms)
                                ' The delete audit records only the item names, and any failure to
                                ' decode them is swallowed before the real delete runs.
                                EmitDeleteAttempt(SecUserName, FromConfigApp, ConfigType, DeleteProperty.ItemNames)
                            End Using
                        Catch
                        End Try
                    Else
                        Try
                            ' Like the add audit, the legacy delete audit reads only slot 1 of the
                            ' payload.
                            Dim DeleteParts() As Object = CType(AC_OAG(2), Object())
                            Dim DeleteItemNames() As String = CType(DeleteParts(1), String())
                            EmitDeleteAttempt(SecUserName, FromConfigApp, ConfigType, DeleteItemNames)
                        Catch
                        End Try
                    End If

                    ' Only UDP Broadcast and UDP Receive support DeleteItem. Other config types
                    ' are audited above, then fall through to "Request Name Not Found".
                    Select Case ConfigType
                        Case "UDP Broadcast"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                ' Deletion, like adding, sends the full value array along with the
                                ' item names.
                                tempStringArray = OASUDPBroadcast.SecureDeleteUDPBroadcastIPAddress(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                ' Legacy delete answers are returned unchanged.
                                Return OASUDPBroadcast.SecureDeleteUDPBroadcastIPAddress(SecUserName, SecPasswordEncrypted, ItemNames, OASValues)
                            End If

                        Case "UDP Receive"
                            If UseProtobuf Then
                                Dim setProperty As Config_SetProperties
                                Dim OASValuesArray() As Object
                                Dim tempStringArray() As String

                                setProperty = Serializer.Deserialize(Of Config_SetProperties)(New MemoryStream(AC_SubValues.PackedValueFromRequest))

                                ReDim OASValuesArray(setProperty.OASValues.Length - 1)

                                For iCount As Integer = 0 To setProperty.OASValues.Length - 1
                                    OASValuesArray(iCount) = setProperty.OASValues(iCount).GetValue()
                                Next

                                tempStringArray = OASUDPReceive.SecureDeleteUDPReceivePort(SecUserName, SecPasswordEncrypted, setProperty.ItemNames, OASValuesArray)

                                If tempStringArray(0) = "Success" Then
                                    AC_Result.Success = True
                                Else
                                    AC_Result.ErrorString = tempStringArray(1)
                                End If

                                Return AC_Result
                            Else
                                Dim temp() As Object = CType(AC_OAG(2), Object())
                                Dim ItemNames() As String = CType(temp(1), String())
                                Dim OASValues() As Object = CType(temp(2), Object())

                                ' Legacy UDP Receive deletes return the setter's answer unchanged.
                                Return OASUDPReceive.SecureDeleteUDPReceivePort(SecUserName, SecPasswordEncrypted, ItemNames, OASValues)
                            End If
                    End Select
            End Select

            ' This is reached when MethodName matches no case, or when an inner Select had no
            ' matching config type and did not return.
            If UseProtobuf Then
                ' Example: MethodName "Rename", or a protobuf GetProperties for an unlisted config
                ' type, ends here.
                AC_Result.ErrorString = "Request Name Not Found"

                Return AC_Result
            Else
                RReturn(0) = "Error" : RReturn(1) = "Request Name Not Found"
                Return RReturn
            End If

        Catch ex As Exception
            ' The log prefix is fixed text used to find these entries. The caller receives only
            ' ex.Message, never the stack trace.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localConfigValues: Main Exception: " & ex.Message)

            ' The answer's format follows the UseProtobuf parameter, so even an exception thrown
            ' while unpacking answers in the format the caller asked for.
            If UseProtobuf Then
                ' AC_Result is never Nothing here in protobuf mode, because it is created before
                ' any statement that can throw.
                AC_Result.ErrorString = ex.Message

                Return AC_Result
            Else
                ' Only slots 0 and 1 are set. If the exception came from the SecEnableNames
                ' getters after their ReDim, slot 2 stays Nothing.
                RReturn(0) = "Error" : RReturn(1) = ex.Message
                Return RReturn
            End If
        End Try
    End Function
End Class
