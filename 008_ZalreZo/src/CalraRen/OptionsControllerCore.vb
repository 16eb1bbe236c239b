' Reads and writes the server's option settings for the REST endpoints, either against the local
' store or relayed through GetLDCData to a network node or ldc. UpdateOptions first rejects a
' Nothing options object and refuses to enable RequireSecureBinary over plain HTTP. It then
' flattens the options into parallel name and value arrays, sends them, and turns the returned
' status array into a Messages.Response, a bare 401 or a RESTNetworkException. GetOptions gets a
' status, names and values triple from a fresh ClassOASProperties default set, the local store or
' the remote target. It indexes the names in a dictionary and copies each known option onto a new
' Messages.Options, with ReadoBIXFields filling the oBIX fields from the same dictionary and
' array. The four password fields handled here are copied only when factory defaults are
' requested.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen ' For Messages
Imports ZalreZo.RESTServiceModule

Namespace CalraRen
''' <summary>
''' Shared helpers behind the options endpoints. They hold no state; every call works only from the
''' session and arguments passed in.
''' </summary>
Public Class OptionsControllerCore

    ''' <summary>
    ''' Writes option values either to the local server or, when a network node or ldc is given,
    ''' through GetLDCData. isHttps defaults to True, so a caller that omits it never triggers the
    ''' plain-HTTP check below. Only a transport that really is plaintext should pass False.
    ''' </summary>
    Public Shared Function UpdateOptions(session As WebRESTSession,
                                         options As Messages.Options,
                                         Optional networknode As String = Nothing,
                                         Optional ldc As String = Nothing,
                                         Optional isHttps As Boolean = True) As IActionResult
        ' No status code is set on the ObjectResult, so the request still succeeds at the HTTP
        ' level. The failure is carried only in the body's status field, and the same holds for
        ' the secure-binary refusal below.
        If options Is Nothing Then

            ' A response is built here rather than reusing the one further down, because that one
            ' does not exist yet. Returning at this point means GetNamesAndValues is never called
            ' on a Nothing object, and neither the local nor the remote write runs.
            Dim r As New Messages.Response
            r.status = "ERROR"
            ' The list holds exactly one fixed text. A client can tell this case apart from a
            ' failed write, whose single message is the raw error text returned by the write call.
            r.messages = New List(Of String) From {"OPTIONS NOT DEFINED"}
            ' This return comes before the secure-binary check, so a Nothing options object never
            ' reaches the RequireSecureBinary property access below.
            Return New ObjectResult(r)

        End If

        ' RequireSecureBinary MUST NOT be turned on outside of an HTTPS session.
        ' Plaintext bootstrap endpoints (where MTLS cannot be validated) must
        ' never be used to enable the strict mode — otherwise a passive MTLS
        ' handshake attempt during bootstrap could be intercepted by a MITM.
        If Not isHttps AndAlso options.RequireSecureBinary IsNot Nothing Then
            ' Whatever the property's runtime type, it is compared through its text form. A
            ' Boolean True renders as "True" and an integer 1 renders as "1", and both of these
            ' trip the check.
            Dim rsbVal As String = options.RequireSecureBinary.ToString()
            ' Only the text "1" or "true", in any letter case, counts as enabling. Any other
            ' value, including 0 or false, goes on to the update, so the strict mode can still be
            ' switched off over plain HTTP.
            If rsbVal = "1" OrElse String.Equals(rsbVal, "true", StringComparison.OrdinalIgnoreCase) Then
                ' A separate response is built because this refusal returns before any write.
                ' Nothing has been sent to the local store or the remote target at this point, so
                ' the stored setting is unchanged.
                Dim r As New Messages.Response
                r.status = "ERROR"
                ' Exactly one message is carried, and it names the remedy, so a client that shows
                ' only messages(0) still gets text the user can act on.
                r.messages = New List(Of String) From {
                    "Require Secure Binary can only be enabled over a secure (HTTPS) connection. Open the secure config port (HTTPS) and try again."
                }
                ' This return comes before the flattening step. A request that sets
                ' RequireSecureBinary together with other options over plain HTTP is therefore
                ' refused as a whole, and none of its other values are written either.
                Return New ObjectResult(r)
            End If
        End If

        ' GetNamesAndValues returns a two-element array. Index 0 holds the option names and index
        ' 1 holds the values, as parallel arrays where Names(i) pairs with Values(i).
        Dim new_data() As Object = options.GetNamesAndValues()
        ' The element comes back typed as Object and is converted to String() implicitly, which
        ' relies on late conversion being allowed. If element 0 is not a string array, this line
        ' throws before anything is written.
        Dim Names() As String = new_data(0)
        ' Values stays Object() so that each entry keeps its own runtime type, for example a
        ' Boolean next to an Integer and a String. The entries are passed on to the local or
        ' remote write without any conversion here.
        Dim Values() As Object = new_data(1)

        ' Nothing here is what the check below treats as a communication failure, so each branch
        ' must assign a result.
        Dim updatedTables() As String = Nothing
        ' The local path is taken only when both networknode and ldc are blank. If either one is
        ' set, the write goes to the remote target. Both tests are pure, so the non-short-circuit
        ' And gives the same result as AndAlso.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' The local call passes the session's real user name, unlike the remote branch, which
            ' sends an empty string in that slot. The trailing 2 and False are passed through
            ' unchanged, and the result is read below as a status at index 0 and error text at
            ' index 1.
            updatedTables = OASOptions.SecureSetOptions(session.Username, session.CryptPassword, Names, Values, 2, False)
        Else
            ' The arguments travel as a positional array under the method name, so their order
            ' must match what SecureSetOptions expects on the far side. In the username slot an
            ' empty string is sent, with the session's encrypted password alongside.
            updatedTables = GetLDCData("SecureSetOptions", {1, "", session.CryptPassword, Names, Values}, networknode, ldc)
        End If

        ' The response starts out as OK and is only overwritten below when the result array
        ' reports something other than "Success".
        Dim response As New Messages.Response
        ' This is set before the result is inspected, so the success path needs no further
        ' assignment. A result whose element 0 is exactly "Success" returns this OK body
        ' untouched.
        response.status = "OK"
        ' The success message is a single fixed entry. The failure branch below replaces the whole
        ' list rather than appending to it, so a failed write never carries "UPDATE COMPLETE" next
        ' to its error text.
        response.messages = New List(Of String) From {
            "UPDATE COMPLETE"
        }

        ' Nothing means no result came back at all. That case becomes a RESTNetworkException
        ' rather than an ERROR body, so it leaves the normal response path.
        If updatedTables Is Nothing Then
            'We had a undefined error updating some of the config tables
            Throw New RESTNetworkException
        Else
            ' Element 0 is the status text and element 1 the error text. Any status other than
            ' exactly "Success" is treated as a failure, so a failing result must carry at least
            ' two elements.
            If updatedTables(0) <> "Success" Then
                ' err is read straight from the result. If element 1 is Nothing, the Contains call
                ' on the next line throws NullReferenceException instead of producing either the
                ' 401 or the ERROR body.
                Dim err As String = updatedTables(1)
                ' String.Contains is ordinal and case-sensitive, so only this exact wording maps
                ' to 401. Any other message falls through to an ERROR body carrying the raw text.
                If err.Contains("Invalid Security Access") Then
                    ' Produces a bare 401 with no body, so the client sees no Response object in
                    ' this case.
                    Return New UnauthorizedResult
                Else
                    ' This is reached only when the status is not "Success" and the error text
                    ' lacks the security phrase. The status flips from OK to ERROR on the same
                    ' response object built above.
                    response.status = "ERROR"
                    ' The raw error text becomes the only message. It is read again from element 1
                    ' rather than taken from err, but nothing changes the array in between, so
                    ' both hold the same text.
                    response.messages = New List(Of String) From {
                        updatedTables(1)
                    }
                End If
            End If
        End If

        ' Once the input checks have passed, both the success path and the generic failure path
        ' end here. Within the result handling, only the 401 return and the thrown
        ' RESTNetworkException leave the method another way.
        Return New ObjectResult(response)

    End Function

    ''' <summary>
    ''' Reads the current options, locally or from a remote node or ldc, and maps them onto a
    ''' Messages.Options object. When return_defaults is True the factory defaults are built
    ''' in-process instead. In that case the session credentials, networknode and ldc play no part,
    ''' and only then are the stored passwords included.
    ''' </summary>
    Public Shared Function GetOptions(return_defaults As Boolean, session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        ' The session is dereferenced here, before return_defaults is tested, so session must be
        ' non-null even when only factory defaults are wanted. A Nothing session throws
        ' NullReferenceException at this line.
        Dim username As String = session.Username
        ' CryptPassword is forwarded as is to both the local and the remote fetch. No decryption
        ' happens in this method.
        Dim CryptPassword As String = session.CryptPassword

        ' data ends up with status at index 0, names at index 1 and values at index 2, whichever
        ' branch fills it.
        Dim data() As Object

        ' Asking for defaults skips both the local store and the remote target. In that mode
        ' networknode and ldc are ignored, even when they are set.
        If return_defaults Then
            ' The defaults come from a fresh ClassOASProperties, so no session, network node or
            ' ldc is involved. This branch always succeeds into data.
            Dim odi As New ClassOASProperties
            ' The default property list is flattened on the next line into the same pair of
            ' parallel name and value arrays that GetNamesAndValues produces on the update side.
            Dim defaultOptions As List(Of BrateRa.ClassProperty) = odi.GetDefaultOptionsConfig()
            ' x is a two-element array, with names at index 0 and values at index 1. The False
            ' flag is passed through unchanged to the conversion.
            Dim x() As Object = odi.ConvertPropertiesToNamesAndValues(defaultOptions, False)
            ' This is an implicit conversion from Object to String(), as in UpdateOptions. An
            ' element of any other type makes this line throw before data is built.
            Dim Names() As String = x(0)
            Dim Values() As Object = x(1)

            ' ReDim data(2) makes three elements, matching the shape SecureGetOptions returns:
            ' status, names, values. This lets the parsing below serve both branches without
            ' knowing where the data came from.
            ReDim data(2)
            ' This literal must match the exact text that CType(data(0), String) = "Success" tests
            ' further down. Otherwise the defaults would be handled as a failed read.
            data(0) = "Success"
            ' Names and Values sit at indexes 1 and 2, one position later than in x, because index
            ' 0 holds the status.
            data(1) = Names
            data(2) = Values

        Else

            ' Same routing rule as UpdateOptions: local only when both networknode and ldc are
            ' blank.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' This is the local read with the session's user name. Its numeric and Boolean
                ' arguments pass through unchanged, and the result must be either Nothing or an
                ' array in the status, names, values shape parsed below.
                data = OASOptions.SecureGetOptions(username, CryptPassword, 1, False, False, 1, False, False, False)
            Else
                ' Positional argument array for the remote SecureGetOptions, with an empty string
                ' in the username slot, as in UpdateOptions.
                data = GetLDCData("SecureGetOptions", {1, "", CryptPassword, 1, False}, networknode, ldc)
            End If
        End If

        ' Only the remote or local fetch can yield Nothing, because the defaults branch always
        ' fills data. A missing result is raised as RESTNetworkException instead of being answered
        ' with an error body.
        If data Is Nothing Then
            'We had a communication error
            Throw New RESTNetworkException
        End If

        ' Element 0 is compared as a string. On failure, element 1 must hold the error text read
        ' further down.
        If CType(data(0), String) = "Success" Then
            ' On success, data(1) must be a String array and data(2) an Object array. Both are
            ' converted implicitly, so a wrong element type throws here rather than producing an
            ' error response.
            Dim Names() As String = data(1)
            ' Values is never walked by position in the copy blocks below. Each read goes through
            ' an index taken from the dictionary built next.
            Dim Values() As Object = data(2)
            ' Maps each option name to its index in Values, so each field below costs one
            ' dictionary lookup instead of a scan of Names. The index is stored boxed as Object
            ' and converted back to Integer when assigned to j.
            Dim newValues As New Dictionary(Of String, Object)
            ' The loop length comes from Names, so Values must have at least as many entries.
            ' Otherwise a later Values(j) read goes out of range.
            For i = 0 To Names.GetLength(0) - 1
                ' Blank names are skipped, so a padding slot in the arrays never becomes a key.
                If Names(i) <> "" Then
                    ' If a name appears twice, the first index is kept and later duplicates are
                    ' ignored. For example, Names = {"LogErrors", "", "LogErrors"} yields
                    ' {"LogErrors": 0}, so Values(0) is the one returned.
                    If Not newValues.ContainsKey(Names(i)) Then
                        ' i is stored boxed in the Object slot. For example, Names = {"LogErrors",
                        ' "TCPPortNumber"} gives {"LogErrors": 0, "TCPPortNumber": 1}, so
                        ' TCPPortNumber's value is read from Values(1).
                        newValues.Add(Names(i), i) 'record the index
                    End If
                End If
            Next

            ' Any option whose name is missing from the result, or whose value is Nothing, is
            ' never assigned and keeps the default set by Messages.Options. An absent field is
            ' therefore not an error.
            Dim opts As New Messages.Options
            ' j is shared by every copy block. Each block assigns j before reading Values(j), so
            ' an index left over from an earlier block is never used.
            Dim j As Integer

            ' Every block below follows the same pattern: look the name up, fetch the value at
            ' that index, and assign it only if it is not Nothing. A new option needs its own
            ' block, or it is silently left out of the response.
            If newValues.ContainsKey("LoadDefaultTagConfiguration") Then
                ' Keys are matched with the dictionary's default comparer, which is
                ' case-sensitive. A name returned as "loaddefaulttagconfiguration" would not
                ' match, and the property would keep its default.
                j = newValues("LoadDefaultTagConfiguration")
                ' The test looks only at whether the boxed value is Nothing. A present empty
                ' string, a zero or a False still passes and overwrites the default on opts.
                If Values(j) IsNot Nothing Then
                    ' This assignment converts from Object at runtime. A value whose type cannot
                    ' convert to the property's type throws InvalidCastException and aborts the
                    ' whole read, not just this field.
                    opts.LoadDefaultTagConfiguration = Values(j)
                End If
            End If

            ' The path is copied as returned. Nothing here checks that the file exists or that the
            ' path pairs with the LoadDefaultTagConfiguration flag read just above.
            If newValues.ContainsKey("TagConfigurationFilePath") Then
                j = newValues("TagConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.TagConfigurationFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("LoadDefaultDBConfiguration") Then
                j = newValues("LoadDefaultDBConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultDBConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("DBConfigurationFilePath") Then
                j = newValues("DBConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.DBConfigurationFilePath = Values(j)
                End If
            End If

            ' Each Load flag and its path are separate lookups, so one of the pair can be present
            ' in the result without the other. The missing one then keeps its default.
            If newValues.ContainsKey("LoadDefaultAlarmDBConfiguration") Then
                j = newValues("LoadDefaultAlarmDBConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultAlarmDBConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("AlarmDBConfigurationFilePath") Then
                j = newValues("AlarmDBConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.AlarmDBConfigurationFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("LoadDefaultAlarmNotificationConfiguration") Then
                j = newValues("LoadDefaultAlarmNotificationConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultAlarmNotificationConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("AlarmNotificationConfigurationFilePath") Then
                j = newValues("AlarmNotificationConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.AlarmNotificationConfigurationFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("LoadDefaultRecipeConfiguration") Then
                j = newValues("LoadDefaultRecipeConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultRecipeConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("RecipeConfigurationFilePath") Then
                j = newValues("RecipeConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.RecipeConfigurationFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("LoadDefaultDataRouteConfiguration") Then
                j = newValues("LoadDefaultDataRouteConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultDataRouteConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("DataRouteConfigurationFilePath") Then
                j = newValues("DataRouteConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.DataRouteConfigurationFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("LoadDefaultReportConfiguration") Then
                j = newValues("LoadDefaultReportConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultReportConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("ReportConfigurationFilePath") Then
                j = newValues("ReportConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.ReportConfigurationFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("LoadDefaultUDPBroadcastConfiguration") Then
                j = newValues("LoadDefaultUDPBroadcastConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultUDPBroadcastConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("UDPBroadcastConfigurationFilePath") Then
                j = newValues("UDPBroadcastConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.UDPBroadcastConfigurationFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("LoadDefaultUDPReceiveConfiguration") Then
                j = newValues("LoadDefaultUDPReceiveConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultUDPReceiveConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("UDPReceiveConfigurationFilePath") Then
                j = newValues("UDPReceiveConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.UDPReceiveConfigurationFilePath = Values(j)
                End If
            End If

            ' The flag key reads RemoteSCADAServers while the path key two blocks down reads
            ' RemoteSCADAHostServers. Each string must match its stored name exactly, so the two
            ' keys cannot be derived from a shared prefix.
            If newValues.ContainsKey("LoadDefaultRemoteSCADAServersConfiguration") Then
                j = newValues("LoadDefaultRemoteSCADAServersConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultRemoteSCADAServersConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("RemoteSCADAHostServersConfigurationFilePath") Then
                j = newValues("RemoteSCADAHostServersConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.RemoteSCADAHostServersConfigurationFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("LoadDefaultAEOPCServersConfiguration") Then
                j = newValues("LoadDefaultAEOPCServersConfiguration")
                If Values(j) IsNot Nothing Then
                    opts.LoadDefaultAEOPCServersConfiguration = Values(j)
                End If
            End If

            If newValues.ContainsKey("AEOPCServersConfigurationFilePath") Then
                j = newValues("AEOPCServersConfigurationFilePath")
                If Values(j) IsNot Nothing Then
                    opts.AEOPCServersConfigurationFilePath = Values(j)
                End If
            End If

            ' LogErrors, LogErrorsPath, DeleteLogErrors and DeleteLogErrorsDays are copied one by
            ' one with no cross-check. A path or a days value is returned even when the matching
            ' flag is false.
            If newValues.ContainsKey("LogErrors") Then
                j = newValues("LogErrors")
                If Values(j) IsNot Nothing Then
                    opts.LogErrors = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogErrorsPath") Then
                j = newValues("LogErrorsPath")
                If Values(j) IsNot Nothing Then
                    opts.LogErrorsPath = Values(j)
                End If
            End If

            If newValues.ContainsKey("DeleteLogErrors") Then
                j = newValues("DeleteLogErrors")
                If Values(j) IsNot Nothing Then
                    opts.DeleteLogErrors = Values(j)
                End If
            End If

            ' The days count is copied without a range check. A zero or negative number from the
            ' store reaches the client unchanged.
            If newValues.ContainsKey("DeleteLogErrorsDays") Then
                j = newValues("DeleteLogErrorsDays")
                If Values(j) IsNot Nothing Then
                    opts.DeleteLogErrorsDays = Values(j)
                End If
            End If

            ' The OPC error-log group repeats the four-key shape of the general error log, with
            ' its own keys. Neither group's values affect the other's.
            If newValues.ContainsKey("LogOPCErrors") Then
                j = newValues("LogOPCErrors")
                If Values(j) IsNot Nothing Then
                    opts.LogOPCErrors = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogOPCErrorsPath") Then
                j = newValues("LogOPCErrorsPath")
                If Values(j) IsNot Nothing Then
                    opts.LogOPCErrorsPath = Values(j)
                End If
            End If

            If newValues.ContainsKey("DeleteLogOPCErrors") Then
                j = newValues("DeleteLogOPCErrors")
                If Values(j) IsNot Nothing Then
                    opts.DeleteLogOPCErrors = Values(j)
                End If
            End If

            If newValues.ContainsKey("DeleteLogOPCErrorsDays") Then
                j = newValues("DeleteLogOPCErrorsDays")
                If Values(j) IsNot Nothing Then
                    opts.DeleteLogOPCErrorsDays = Values(j)
                End If
            End If

            ' A long run of per-area transaction logging flags starts here. Each flag is found by
            ' its exact name, so a flag renamed on the storage side, without the string here
            ' changing too, silently keeps its default.
            If newValues.ContainsKey("LogTransactionsABandSiemens") Then
                j = newValues("LogTransactionsABandSiemens")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsABandSiemens = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsAlarmLog") Then
                j = newValues("LogTransactionsAlarmLog")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsAlarmLog = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsAlarmNotification") Then
                j = newValues("LogTransactionsAlarmNotification")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsAlarmNotification = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsAlarming") Then
                j = newValues("LogTransactionsAlarming")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsAlarming = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsAWS") Then
                j = newValues("LogTransactionsAWS")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsAWS = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsAzureIoT") Then
                j = newValues("LogTransactionsAzureIoT")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsAzureIoT = Values(j)
                End If
            End If


            If newValues.ContainsKey("LogTransactionsCalcs") Then
                j = newValues("LogTransactionsCalcs")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsCalcs = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsCANBus") Then
                j = newValues("LogTransactionsCANBus")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsCANBus = Values(j)
                End If
            End If


            If newValues.ContainsKey("LogTransactionsConfig") Then
                j = newValues("LogTransactionsConfig")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsConfig = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsDatabase") Then
                j = newValues("LogTransactionsDatabase")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsDatabase = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsDataLog") Then
                j = newValues("LogTransactionsDataLog")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsDataLog = Values(j)
                End If
            End If

            ' The underscore is part of the key. LogTransactionsDataLog and
            ' LogTransactionsDataLog_Group are distinct names, and each needs its own lookup.
            If newValues.ContainsKey("LogTransactionsDataLog_Group") Then
                j = newValues("LogTransactionsDataLog_Group")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsDataLog_Group = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsDataRoute") Then
                j = newValues("LogTransactionsDataRoute")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsDataRoute = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsDriverInterface") Then
                j = newValues("LogTransactionsDriverInterface")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsDriverInterface = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsGPIO") Then
                j = newValues("LogTransactionsGPIO")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsGPIO = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsModbus") Then
                j = newValues("LogTransactionsModbus")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsModbus = Values(j)
                End If
            End If

            ' Like the DataLog pair, this key differs from LogTransactionsModbus only by its
            ' suffix. The exact-match lookup keeps the two values apart.
            If newValues.ContainsKey("LogTransactionsModbus_DriverInterface") Then
                j = newValues("LogTransactionsModbus_DriverInterface")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsModbus_DriverInterface = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsMQTT") Then
                j = newValues("LogTransactionsMQTT")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsMQTT = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsKafka") Then
                j = newValues("LogTransactionsKafka")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsKafka = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsSnowflake") Then
                j = newValues("LogTransactionsSnowflake")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsSnowflake = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsNorbeTecGateway") Then
                j = newValues("LogTransactionsNorbeTecGateway")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsNorbeTecGateway = Values(j)
                End If
            End If

            ' The oBIX fields are filled by a helper using the same name-to-index map and Values
            ' array. Each field is assigned independently, so where this call sits in the sequence
            ' does not change the result. The stored server certificate password is left out
            ' unless defaults were requested, as with the other stored passwords.
            If Not return_defaults Then
                ' Remove returns False without throwing when the key is absent. Because
                ' ReadoBIXFields tests ContainsKey first, removing the entry here is enough to
                ' keep the certificate password at its default, and no later block in this method
                ' reads that key.
                newValues.Remove("oBIXServerCertPassword")
            End If
            ' The helper receives the same dictionary and value array. It only reads them while
            ' assigning fields on opts, and the oBIX names it handles are not read anywhere else
            ' in this method.
            ReadoBIXFields(opts, newValues, Values)

            ' Copying resumes after the helper. The helper keeps its own local j, so nothing it
            ' did affects the index assigned here.
            If newValues.ContainsKey("LogTransactionsMTConnect") Then
                j = newValues("LogTransactionsMTConnect")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsMTConnect = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsBACnet") Then
                j = newValues("LogTransactionsBACnet")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsBACnet = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsNetworking") Then
                j = newValues("LogTransactionsNetworking")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsNetworking = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsOPC") Then
                j = newValues("LogTransactionsOPC")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsOPC = Values(j)
                End If
            End If

            ' LogTransactionsOPCUA, LogTransactionsOPCUABrowse and LogTransactionsOPCUAE share a
            ' prefix. Dictionary lookups are exact, so this key does not also pick up either of
            ' the longer names.
            If newValues.ContainsKey("LogTransactionsOPCUA") Then
                j = newValues("LogTransactionsOPCUA")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsOPCUA = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsOPCUABrowse") Then
                j = newValues("LogTransactionsOPCUABrowse")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsOPCUABrowse = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsOPCUAE") Then
                j = newValues("LogTransactionsOPCUAE")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsOPCUAE = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsOptionsConfig") Then
                j = newValues("LogTransactionsOptionsConfig")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsOptionsConfig = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsReadDB") Then
                j = newValues("LogTransactionsReadDB")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsReadDB = Values(j)
                End If
            End If

            ' LogRecipes does not follow the LogTransactions naming of its neighbours. The key
            ' string must match the stored name exactly, whatever pattern the surrounding keys
            ' use.
            If newValues.ContainsKey("LogRecipes") Then
                j = newValues("LogRecipes")
                If Values(j) IsNot Nothing Then
                    opts.LogRecipes = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsReports") Then
                j = newValues("LogTransactionsReports")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsReports = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsRESTAPI") Then
                j = newValues("LogTransactionsRESTAPI")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsRESTAPI = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsSystemRuntime") Then
                j = newValues("LogTransactionsSystemRuntime")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsSystemRuntime = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsSystemStartup") Then
                j = newValues("LogTransactionsSystemStartup")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsSystemStartup = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsTagConfig") Then
                j = newValues("LogTransactionsTagConfig")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsTagConfig = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsTrending") Then
                j = newValues("LogTransactionsTrending")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsTrending = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogTransactionsUDP") Then
                j = newValues("LogTransactionsUDP")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsUDP = Values(j)
                End If
            End If

            ' The path and retention settings for transaction logs follow the per-area flags. As
            ' with the error-log group, the days value is copied whether or not
            ' DeleteLogTransactions is set.
            If newValues.ContainsKey("LogTransactionsPath") Then
                j = newValues("LogTransactionsPath")
                If Values(j) IsNot Nothing Then
                    opts.LogTransactionsPath = Values(j)
                End If
            End If

            If newValues.ContainsKey("DeleteLogTransactions") Then
                j = newValues("DeleteLogTransactions")
                If Values(j) IsNot Nothing Then
                    opts.DeleteLogTransactions = Values(j)
                End If
            End If

            If newValues.ContainsKey("DeleteLogTransactionsDays") Then
                j = newValues("DeleteLogTransactionsDays")
                If Values(j) IsNot Nothing Then
                    opts.DeleteLogTransactionsDays = Values(j)
                End If
            End If

            ' The UDI transaction group has the same four-key shape: flag, path, delete flag and
            ' days. Each key is read independently.
            If newValues.ContainsKey("LogUDITransactions") Then
                j = newValues("LogUDITransactions")
                If Values(j) IsNot Nothing Then
                    opts.LogUDITransactions = Values(j)
                End If
            End If

            If newValues.ContainsKey("LogUDITransactionsPath") Then
                j = newValues("LogUDITransactionsPath")
                If Values(j) IsNot Nothing Then
                    opts.LogUDITransactionsPath = Values(j)
                End If
            End If

            If newValues.ContainsKey("DeleteLogUDITransactions") Then
                j = newValues("DeleteLogUDITransactions")
                If Values(j) IsNot Nothing Then
                    opts.DeleteLogUDITransactions = Values(j)
                End If
            End If

            If newValues.ContainsKey("DeleteLogUDITransactionsDays") Then
                j = newValues("DeleteLogUDITransactionsDays")
                If Values(j) IsNot Nothing Then
                    opts.DeleteLogUDITransactionsDays = Values(j)
                End If
            End If

            ' The four Include flags are separate keys. Including errors in alarms and including
            ' them in the error log are returned independently, so any combination of the four can
            ' appear.
            If newValues.ContainsKey("IncludeOPCErrorsInAlarms") Then
                j = newValues("IncludeOPCErrorsInAlarms")
                If Values(j) IsNot Nothing Then
                    opts.IncludeOPCErrorsInAlarms = Values(j)
                End If
            End If

            If newValues.ContainsKey("IncludeOPCErrorsInErrorLog") Then
                j = newValues("IncludeOPCErrorsInErrorLog")
                If Values(j) IsNot Nothing Then
                    opts.IncludeOPCErrorsInErrorLog = Values(j)
                End If
            End If

            If newValues.ContainsKey("IncludeTagErrorsInAlarms") Then
                j = newValues("IncludeTagErrorsInAlarms")
                If Values(j) IsNot Nothing Then
                    opts.IncludeTagErrorsInAlarms = Values(j)
                End If
            End If

            If newValues.ContainsKey("IncludeTagErrorsInErrorLog") Then
                j = newValues("IncludeTagErrorsInErrorLog")
                If Values(j) IsNot Nothing Then
                    opts.IncludeTagErrorsInErrorLog = Values(j)
                End If
            End If

            If newValues.ContainsKey("AutoRuntime") Then
                j = newValues("AutoRuntime")
                If Values(j) IsNot Nothing Then
                    opts.AutoRuntime = Values(j)
                End If
            End If

            ' The delay is copied without conversion or range check, in whatever unit the stored
            ' value uses.
            If newValues.ContainsKey("StartRuntimeDelay") Then
                j = newValues("StartRuntimeDelay")
                If Values(j) IsNot Nothing Then
                    opts.StartRuntimeDelay = Values(j)
                End If
            End If

            If newValues.ContainsKey("DelayToProcessAlarmsOnStartup") Then
                j = newValues("DelayToProcessAlarmsOnStartup")
                If Values(j) IsNot Nothing Then
                    opts.DelayToProcessAlarmsOnStartup = Values(j)
                End If
            End If

            ' Affinity settings come as three numbered pairs, a ProcessAffinityN value and a
            ' ProcessAffinityMaskN value. Each of the six keys is looked up separately, so a mask
            ' can be returned without its matching flag.
            If newValues.ContainsKey("ProcessAffinity1") Then
                j = newValues("ProcessAffinity1")
                If Values(j) IsNot Nothing Then
                    opts.ProcessAffinity1 = Values(j)
                End If
            End If

            If newValues.ContainsKey("ProcessAffinityMask1") Then
                j = newValues("ProcessAffinityMask1")
                If Values(j) IsNot Nothing Then
                    ' The mask converts to the property's type only at assignment. A stored number
                    ' that does not fit that type throws OverflowException and aborts the whole
                    ' read.
                    opts.ProcessAffinityMask1 = Values(j)
                End If
            End If

            If newValues.ContainsKey("ProcessAffinity2") Then
                j = newValues("ProcessAffinity2")
                If Values(j) IsNot Nothing Then
                    opts.ProcessAffinity2 = Values(j)
                End If
            End If

            If newValues.ContainsKey("ProcessAffinityMask2") Then
                j = newValues("ProcessAffinityMask2")
                If Values(j) IsNot Nothing Then
                    opts.ProcessAffinityMask2 = Values(j)
                End If
            End If

            If newValues.ContainsKey("ProcessAffinity3") Then
                j = newValues("ProcessAffinity3")
                If Values(j) IsNot Nothing Then
                    opts.ProcessAffinity3 = Values(j)
                End If
            End If

            If newValues.ContainsKey("ProcessAffinityMask3") Then
                j = newValues("ProcessAffinityMask3")
                If Values(j) IsNot Nothing Then
                    opts.ProcessAffinityMask3 = Values(j)
                End If
            End If

            ' The data service and database service rates are separate keys, copied as stored.
            ' Neither is derived from the other.
            If newValues.ContainsKey("OASDataServiceCommRate") Then
                j = newValues("OASDataServiceCommRate")
                If Values(j) IsNot Nothing Then
                    opts.OASDataServiceCommRate = Values(j)
                End If
            End If

            If newValues.ContainsKey("OASDatabaseServiceCommRate") Then
                j = newValues("OASDatabaseServiceCommRate")
                If Values(j) IsNot Nothing Then
                    opts.OASDatabaseServiceCommRate = Values(j)
                End If
            End If

            If newValues.ContainsKey("CSVDelimiter") Then
                j = newValues("CSVDelimiter")
                If Values(j) IsNot Nothing Then
                    opts.CSVDelimiter = Values(j)
                End If
            End If

            If newValues.ContainsKey("StatisticCalculationsFrequency") Then
                j = newValues("StatisticCalculationsFrequency")
                If Values(j) IsNot Nothing Then
                    opts.StatisticCalculationsFrequency = Values(j)
                End If
            End If

            ' CSVDelimiter and ArrayDelimiter are read independently. Nothing here prevents them
            ' from holding the same character.
            If newValues.ContainsKey("ArrayDelimiter") Then
                j = newValues("ArrayDelimiter")
                If Values(j) IsNot Nothing Then
                    opts.ArrayDelimiter = Values(j)
                End If
            End If

            ' Port numbers are copied without range or clash checks. Two options that hold the
            ' same port are both returned as stored.
            If newValues.ContainsKey("TCPPortNumber") Then
                j = newValues("TCPPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.TCPPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("BackupPortNumber") Then
                j = newValues("BackupPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.BackupPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("WCFPortNumber") Then
                j = newValues("WCFPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.WCFPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("OPCUAServerPortNumber") Then
                j = newValues("OPCUAServerPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.OPCUAServerPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("PCLPortNumber") Then
                j = newValues("PCLPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.PCLPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("RESTWebPortNumber") Then
                j = newValues("RESTWebPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.RESTWebPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("RESTWebConfigSecurePort") Then
                j = newValues("RESTWebConfigSecurePort")
                If Values(j) IsNot Nothing Then
                    opts.RESTWebConfigSecurePort = Values(j)
                End If
            End If

            ' The secure binary settings are read with no HTTPS condition. The HTTPS rule in
            ' UpdateOptions applies only to writing RequireSecureBinary, never to reading it.
            If newValues.ContainsKey("SecureBinaryEnabled") Then
                j = newValues("SecureBinaryEnabled")
                If Values(j) IsNot Nothing Then
                    opts.SecureBinaryEnabled = Values(j)
                End If
            End If

            If newValues.ContainsKey("SecureBinaryPort") Then
                j = newValues("SecureBinaryPort")
                If Values(j) IsNot Nothing Then
                    opts.SecureBinaryPort = Values(j)
                End If
            End If

            If newValues.ContainsKey("SecureBinaryBackupPort") Then
                j = newValues("SecureBinaryBackupPort")
                If Values(j) IsNot Nothing Then
                    opts.SecureBinaryBackupPort = Values(j)
                End If
            End If

            ' The MTLS setting is returned as stored. UpdateOptions does not apply its plain-HTTP
            ' rule to this key, only to RequireSecureBinary.
            If newValues.ContainsKey("SecureBinaryRequireMTLS") Then
                j = newValues("SecureBinaryRequireMTLS")
                If Values(j) IsNot Nothing Then
                    opts.SecureBinaryRequireMTLS = Values(j)
                End If
            End If

            ' The value is returned in whatever form the store holds. If that form reads as "1" or
            ' "true" through ToString, sending this object back over plain HTTP is refused by
            ' UpdateOptions.
            If newValues.ContainsKey("RequireSecureBinary") Then
                j = newValues("RequireSecureBinary")
                If Values(j) IsNot Nothing Then
                    opts.RequireSecureBinary = Values(j)
                End If
            End If

            If newValues.ContainsKey("RESTWebUseSSL") Then
                j = newValues("RESTWebUseSSL")
                If Values(j) IsNot Nothing Then
                    opts.RESTWebUseSSL = Values(j)
                End If
            End If

            If newValues.ContainsKey("RESTWebCertWin") Then
                j = newValues("RESTWebCertWin")
                If Values(j) IsNot Nothing Then
                    opts.RESTWebCertWin = Values(j)
                End If
            End If

            If newValues.ContainsKey("RESTWebCertFile") Then
                j = newValues("RESTWebCertFile")
                If Values(j) IsNot Nothing Then
                    opts.RESTWebCertFile = Values(j)
                End If
            End If

            ' The three Enable flags for the transports are separate keys. Any combination,
            ' including all three off, is returned as stored.
            If newValues.ContainsKey("EnableClassicTCP") Then
                j = newValues("EnableClassicTCP")
                If Values(j) IsNot Nothing Then
                    opts.EnableClassicTCP = Values(j)
                End If
            End If

            If newValues.ContainsKey("EnableWCF") Then
                j = newValues("EnableWCF")
                If Values(j) IsNot Nothing Then
                    opts.EnableWCF = Values(j)
                End If
            End If

            If newValues.ContainsKey("EnableRemoting") Then
                j = newValues("EnableRemoting")
                If Values(j) IsNot Nothing Then
                    opts.EnableRemoting = Values(j)
                End If
            End If

            If newValues.ContainsKey("ClientPacketRate") Then
                j = newValues("ClientPacketRate")
                If Values(j) IsNot Nothing Then
                    opts.ClientPacketRate = Values(j)
                End If
            End If

            If newValues.ContainsKey("WebsocketUpdateRate") Then
                j = newValues("WebsocketUpdateRate")
                If Values(j) IsNot Nothing Then
                    opts.WebsocketUpdateRate = Values(j)
                End If
            End If

            If newValues.ContainsKey("WebHMI_WCF_HTTP_MaxRequestSize") Then
                j = newValues("WebHMI_WCF_HTTP_MaxRequestSize")
                If Values(j) IsNot Nothing Then
                    opts.WebHMI_WCF_HTTP_MaxRequestSize = Values(j)
                End If
            End If

            ' The web HMI and REST API session timeouts are separate keys. Each is copied without
            ' unit conversion.
            If newValues.ContainsKey("WebHMISessionTimeout") Then
                j = newValues("WebHMISessionTimeout")
                If Values(j) IsNot Nothing Then
                    opts.WebHMISessionTimeout = Values(j)
                End If
            End If

            If newValues.ContainsKey("RESTAPISessionTimeout") Then
                j = newValues("RESTAPISessionTimeout")
                If Values(j) IsNot Nothing Then
                    opts.RESTAPISessionTimeout = Values(j)
                End If
            End If

            If newValues.ContainsKey("WebRESTRemoteTagTimeout") Then
                j = newValues("WebRESTRemoteTagTimeout")
                If Values(j) IsNot Nothing Then
                    opts.WebRESTRemoteTagTimeout = Values(j)
                End If
            End If

            If newValues.ContainsKey("BrowseNetworkNodes") Then
                j = newValues("BrowseNetworkNodes")
                If Values(j) IsNot Nothing Then
                    opts.BrowseNetworkNodes = Values(j)
                End If
            End If

            If newValues.ContainsKey("DisableRemoteSCADAHosting") Then
                j = newValues("DisableRemoteSCADAHosting")
                If Values(j) IsNot Nothing Then
                    opts.DisableRemoteSCADAHosting = Values(j)
                End If
            End If

            ' The allowed names are copied even when DisableRemoteSCADAHosting, read just above,
            ' is set. The two settings are not checked against each other here.
            If newValues.ContainsKey("AllowedRemoteSCADAHostingNames") Then
                j = newValues("AllowedRemoteSCADAHostingNames")
                If Values(j) IsNot Nothing Then
                    opts.AllowedRemoteSCADAHostingNames = Values(j)
                End If
            End If

            ' The client-side ports look like the server ports by name but are separate keys. None
            ' is derived from its server counterpart here.
            If newValues.ContainsKey("ClientTCPPortNumber") Then
                j = newValues("ClientTCPPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.ClientTCPPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("ClientBackupPortNumber") Then
                j = newValues("ClientBackupPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.ClientBackupPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("ClientWCFPortNumber") Then
                j = newValues("ClientWCFPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.ClientWCFPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("ClientEnableRemoting") Then
                j = newValues("ClientEnableRemoting")
                If Values(j) IsNot Nothing Then
                    opts.ClientEnableRemoting = Values(j)
                End If
            End If

            If newValues.ContainsKey("ClientWatchDogRate") Then
                j = newValues("ClientWatchDogRate")
                If Values(j) IsNot Nothing Then
                    opts.ClientWatchDogRate = Values(j)
                End If
            End If

            If newValues.ContainsKey("HoldLastGoodValueOnNetworkTags") Then
                j = newValues("HoldLastGoodValueOnNetworkTags")
                If Values(j) IsNot Nothing Then
                    opts.HoldLastGoodValueOnNetworkTags = Values(j)
                End If
            End If

            If newValues.ContainsKey("ServiceUserName") Then
                j = newValues("ServiceUserName")
                If Values(j) IsNot Nothing Then
                    opts.ServiceUserName = Values(j)
                End If
            End If

            ' Stored configuration is read with the encrypted service password left out, so the
            ' property keeps its default unless factory defaults were requested. The service user
            ' name just above is returned in both modes.
            If return_defaults Then
                ' The oBIX certificate password is kept out by removing its key from the
                ' dictionary, while this field is kept out by wrapping its block in the defaults
                ' test. Either way the property keeps its default on a normal read.
                If newValues.ContainsKey("EncryptedServicePassword") Then
                    j = newValues("EncryptedServicePassword")
                    If Values(j) IsNot Nothing Then
                        opts.EncryptedServicePassword = Values(j)
                    End If
                End If
            End If

            If newValues.ContainsKey("OASMQTTBrokerEnable") Then
                j = newValues("OASMQTTBrokerEnable")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerEnable = Values(j)
                End If
            End If

            If newValues.ContainsKey("OASMQTTBrokerEnableTags") Then
                j = newValues("OASMQTTBrokerEnableTags")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerEnableTags = Values(j)
                End If
            End If

            If newValues.ContainsKey("OASMQTTBrokerID") Then
                j = newValues("OASMQTTBrokerID")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerID = Values(j)
                End If
            End If

            ' The plain and SSL broker ports are separate keys. Both are returned even when
            ' OASMQTTBrokerEnableSSL, read below, is false.
            If newValues.ContainsKey("OASMQTTBrokerPortNumber") Then
                j = newValues("OASMQTTBrokerPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("OASMQTTBrokerSSLPortNumber") Then
                j = newValues("OASMQTTBrokerSSLPortNumber")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerSSLPortNumber = Values(j)
                End If
            End If

            If newValues.ContainsKey("OASMQTTBrokerEnableSSL") Then
                j = newValues("OASMQTTBrokerEnableSSL")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerEnableSSL = Values(j)
                End If
            End If

            ' OASMQTTBrokerRetain and OASMQTTBrokerDisableRetain are copied independently. The
            ' response can carry both set at once if the store holds them that way.
            If newValues.ContainsKey("OASMQTTBrokerRetain") Then
                j = newValues("OASMQTTBrokerRetain")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerRetain = Values(j)
                End If
            End If

            If newValues.ContainsKey("OASMQTTBrokerDisableRetain") Then
                j = newValues("OASMQTTBrokerDisableRetain")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerDisableRetain = Values(j)
                End If
            End If

            ' The maximum pending count is returned even when the auto-size flag read next is set.
            ' The two keys are not reconciled here.
            If newValues.ContainsKey("OASMQTTBrokerMaxPendingMessages") Then
                j = newValues("OASMQTTBrokerMaxPendingMessages")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerMaxPendingMessages = Values(j)
                End If
            End If

            If newValues.ContainsKey("OASMQTTBrokerAutoSizePendingMessages") Then
                j = newValues("OASMQTTBrokerAutoSizePendingMessages")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerAutoSizePendingMessages = Values(j)
                End If
            End If

            If newValues.ContainsKey("OASMQTTBrokerGroupMaxTagsPerMessage") Then
                j = newValues("OASMQTTBrokerGroupMaxTagsPerMessage")
                If Values(j) IsNot Nothing Then
                    opts.OASMQTTBrokerGroupMaxTagsPerMessage = Values(j)
                End If
            End If

            ' The certificate file path is returned in both modes. Only the private key password
            ' that follows is held back on a normal read.
            If newValues.ContainsKey("MQTTCertFile") Then
                j = newValues("MQTTCertFile")
                If Values(j) IsNot Nothing Then
                    opts.MQTTCertFile = Values(j)
                End If
            End If

            ' Same rule as the service password. The MQTT private key password is copied only when
            ' defaults are requested, never from a stored-configuration read.
            If return_defaults Then
                If newValues.ContainsKey("MQTTPrivateKeyPassword") Then
                    j = newValues("MQTTPrivateKeyPassword")
                    If Values(j) IsNot Nothing Then
                        opts.MQTTPrivateKeyPassword = Values(j)
                    End If
                End If
            End If

            If newValues.ContainsKey("MQTTClientUsername") Then
                j = newValues("MQTTClientUsername")
                If Values(j) IsNot Nothing Then
                    opts.MQTTClientUsername = Values(j)
                End If
            End If

            ' Same rule again for the MQTT client password. The client user name just above is
            ' returned in both modes, but its password is only returned with defaults.
            If return_defaults Then
                If newValues.ContainsKey("MQTTClientPassword") Then
                    j = newValues("MQTTClientPassword")
                    If Values(j) IsNot Nothing Then
                        opts.MQTTClientPassword = Values(j)
                    End If
                End If
            End If

            If newValues.ContainsKey("MQTTBrokerTopicAliases") Then
                j = newValues("MQTTBrokerTopicAliases")
                If Values(j) IsNot Nothing Then
                    opts.MQTTBrokerTopicAliases = Values(j)
                End If
            End If

            ' The three OPC UA browse flags are separate keys. They are copied as stored, with no
            ' check on how they combine.
            If newValues.ContainsKey("OPCUABrowseVariables") Then
                j = newValues("OPCUABrowseVariables")
                If Values(j) IsNot Nothing Then
                    opts.OPCUABrowseVariables = Values(j)
                End If
            End If

            If newValues.ContainsKey("OPCUABrowseValueOnly") Then
                j = newValues("OPCUABrowseValueOnly")
                If Values(j) IsNot Nothing Then
                    opts.OPCUABrowseValueOnly = Values(j)
                End If
            End If

            If newValues.ContainsKey("OPCUABrowseDirect") Then
                j = newValues("OPCUABrowseDirect")
                If Values(j) IsNot Nothing Then
                    opts.OPCUABrowseDirect = Values(j)
                End If
            End If

            If newValues.ContainsKey("OPCUAMaxPublishingInterval") Then
                j = newValues("OPCUAMaxPublishingInterval")
                If Values(j) IsNot Nothing Then
                    opts.OPCUAMaxPublishingInterval = Values(j)
                End If
            End If

            If newValues.ContainsKey("ClassicRSLinxFix") Then
                j = newValues("ClassicRSLinxFix")
                If Values(j) IsNot Nothing Then
                    opts.ClassicRSLinxFix = Values(j)
                End If
            End If

            If newValues.ContainsKey("OPCServerWatchDogRate") Then
                j = newValues("OPCServerWatchDogRate")
                If Values(j) IsNot Nothing Then
                    opts.OPCServerWatchDogRate = Values(j)
                End If
            End If

            If newValues.ContainsKey("TimeStampFromOPC") Then
                j = newValues("TimeStampFromOPC")
                If Values(j) IsNot Nothing Then
                    opts.TimeStampFromOPC = Values(j)
                End If
            End If

            ' ReadValuesAfterWrite and its time delay are separate keys. The delay is returned
            ' even when the flag is off.
            If newValues.ContainsKey("ReadValuesAfterWrite") Then
                j = newValues("ReadValuesAfterWrite")
                If Values(j) IsNot Nothing Then
                    opts.ReadValuesAfterWrite = Values(j)
                End If
            End If

            If newValues.ContainsKey("ReadValuesAfterWriteTimeDelay") Then
                j = newValues("ReadValuesAfterWriteTimeDelay")
                If Values(j) IsNot Nothing Then
                    opts.ReadValuesAfterWriteTimeDelay = Values(j)
                End If
            End If

            If newValues.ContainsKey("WaitForDeviceReadAndWriteCallbacks") Then
                j = newValues("WaitForDeviceReadAndWriteCallbacks")
                If Values(j) IsNot Nothing Then
                    opts.WaitForDeviceReadAndWriteCallbacks = Values(j)
                End If
            End If

            If newValues.ContainsKey("IgnoreOPCQualityFlags") Then
                j = newValues("IgnoreOPCQualityFlags")
                If Values(j) IsNot Nothing Then
                    opts.IgnoreOPCQualityFlags = Values(j)
                End If
            End If

            ' The failover value is itself an object array. Element 0 holds the primary labels as
            ' String() and element 1 the backup labels, paired by position.
            If newValues.ContainsKey("OPCServerFailOver") Then
                ' This key is looked up like any other, but its value is not assigned directly.
                ' Its stored form is two parallel label arrays, so it is rebuilt into FailOverNode
                ' objects.
                j = newValues("OPCServerFailOver")
                If Values(j) IsNot Nothing Then
                    ' The individual label arrays are cast from Object. If either element is not a
                    ' String array, the read fails with a cast exception.
                    Dim FailoverData() As Object = Values(j)
                    ' A Nothing at element 0 converts to a Nothing array. The GetLength call in
                    ' the loop header then throws NullReferenceException.
                    Dim FailoverPrimaryLabels() As String = CType(FailoverData(0), String())

                    ' If FailoverData has fewer than two elements, this read throws
                    ' IndexOutOfRangeException.
                    Dim FailoverBackupLabels() As String = FailoverData(1)
                    ' One node is added per primary label, so the finished list has exactly as
                    ' many entries as FailoverPrimaryLabels.
                    Dim FailOverNodes As New List(Of Messages.FailOverNode)

                    ' The count comes from the primary labels, so the backup array must be at
                    ' least as long. For example, primary {"A", "B"} with backup {"A2", "B2"}
                    ' gives two nodes, A/A2 and B/B2. An empty primary array yields an empty list
                    ' rather than Nothing.
                    For i = 0 To FailoverPrimaryLabels.GetLength(0) - 1
                        ' A new FailOverNode is created on each pass. Reusing a single instance
                        ' would leave every list entry pointing at the last pair.
                        Dim failOverItem As New Messages.FailOverNode
                        failOverItem.Primary = FailoverPrimaryLabels(i)
                        ' Backup comes from the same index i as Primary. Any backup labels past
                        ' the primary count are ignored.
                        failOverItem.Backup = FailoverBackupLabels(i)
                        FailOverNodes.Add(failOverItem)
                    Next

                    ' The list replaces the property as a whole, so no entries from the object's
                    ' default survive.
                    opts.OPCServerFailOver = FailOverNodes
                End If
            End If


            If newValues.ContainsKey("TimeStampIsUTC") Then
                j = newValues("TimeStampIsUTC")
                If Values(j) IsNot Nothing Then
                    opts.TimeStampIsUTC = Values(j)
                End If
            End If

            If newValues.ContainsKey("UTCDateTimeStringAsISO8601") Then
                j = newValues("UTCDateTimeStringAsISO8601")
                If Values(j) IsNot Nothing Then
                    opts.UTCDateTimeStringAsISO8601 = Values(j)
                End If
            End If

            ' CustomTimestampString and TimestampStringFormat are separate keys, and both are
            ' returned as stored. The same holds for the date-time pair that follows.
            If newValues.ContainsKey("CustomTimestampString") Then
                j = newValues("CustomTimestampString")
                If Values(j) IsNot Nothing Then
                    opts.CustomTimestampString = Values(j)
                End If
            End If

            If newValues.ContainsKey("TimestampStringFormat") Then
                j = newValues("TimestampStringFormat")
                If Values(j) IsNot Nothing Then
                    opts.TimestampStringFormat = Values(j)
                End If
            End If

            If newValues.ContainsKey("CustomDateTimeString") Then
                j = newValues("CustomDateTimeString")
                If Values(j) IsNot Nothing Then
                    opts.CustomDateTimeString = Values(j)
                End If
            End If

            If newValues.ContainsKey("DateTimeStringFormat") Then
                j = newValues("DateTimeStringFormat")
                If Values(j) IsNot Nothing Then
                    opts.DateTimeStringFormat = Values(j)
                End If
            End If

            If newValues.ContainsKey("StoreDataLogBufferToDisk") Then
                j = newValues("StoreDataLogBufferToDisk")
                If Values(j) IsNot Nothing Then
                    opts.StoreDataLogBufferToDisk = Values(j)
                End If
            End If

            If newValues.ContainsKey("StoreDataLogBufferPath") Then
                j = newValues("StoreDataLogBufferPath")
                If Values(j) IsNot Nothing Then
                    opts.StoreDataLogBufferPath = Values(j)
                End If
            End If

            ' LimitDiskBuffering and LimitDiskBufferingTime are separate lookups. The time is
            ' returned even when the limit flag is off.
            If newValues.ContainsKey("LimitDiskBuffering") Then
                j = newValues("LimitDiskBuffering")
                If Values(j) IsNot Nothing Then
                    opts.LimitDiskBuffering = Values(j)
                End If
            End If

            If newValues.ContainsKey("LimitDiskBufferingTime") Then
                j = newValues("LimitDiskBufferingTime")
                If Values(j) IsNot Nothing Then
                    opts.LimitDiskBufferingTime = Values(j)
                End If
            End If

            If newValues.ContainsKey("BufferDriverIoTPublish") Then
                j = newValues("BufferDriverIoTPublish")
                If Values(j) IsNot Nothing Then
                    opts.BufferDriverIoTPublish = Values(j)
                End If
            End If

            If newValues.ContainsKey("BufferLoggingDataOnRemoteServiceShutdown") Then
                j = newValues("BufferLoggingDataOnRemoteServiceShutdown")
                If Values(j) IsNot Nothing Then
                    opts.BufferLoggingDataOnRemoteServiceShutdown = Values(j)
                End If
            End If

            ' Record limits are copied without a range check. A zero passes the Nothing test and
            ' overwrites the default.
            If newValues.ContainsKey("MaximumDataLoggingRecords") Then
                j = newValues("MaximumDataLoggingRecords")
                If Values(j) IsNot Nothing Then
                    opts.MaximumDataLoggingRecords = Values(j)
                End If
            End If

            If newValues.ContainsKey("MaximumAlarmLoggingRecords") Then
                j = newValues("MaximumAlarmLoggingRecords")
                If Values(j) IsNot Nothing Then
                    opts.MaximumAlarmLoggingRecords = Values(j)
                End If
            End If

            If newValues.ContainsKey("ClearHiAndLoAlarms") Then
                j = newValues("ClearHiAndLoAlarms")
                If Values(j) IsNot Nothing Then
                    opts.ClearHiAndLoAlarms = Values(j)
                End If
            End If

            If newValues.ContainsKey("KeepAlarmsWhenDisabled") Then
                j = newValues("KeepAlarmsWhenDisabled")
                If Values(j) IsNot Nothing Then
                    opts.KeepAlarmsWhenDisabled = Values(j)
                End If
            End If

            If newValues.ContainsKey("UpdateAlarmStatusWithoutAlarmTimeDelay") Then
                j = newValues("UpdateAlarmStatusWithoutAlarmTimeDelay")
                If Values(j) IsNot Nothing Then
                    opts.UpdateAlarmStatusWithoutAlarmTimeDelay = Values(j)
                End If
            End If

            If newValues.ContainsKey("SetAlarmDateAndTimeWithTimeDelay") Then
                j = newValues("SetAlarmDateAndTimeWithTimeDelay")
                If Values(j) IsNot Nothing Then
                    opts.SetAlarmDateAndTimeWithTimeDelay = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetainAllRealtimeAlarms") Then
                j = newValues("RetainAllRealtimeAlarms")
                If Values(j) IsNot Nothing Then
                    opts.RetainAllRealtimeAlarms = Values(j)
                End If
            End If

            ' The hour count is returned even when RetainAllRealtimeAlarms, read just above, is
            ' set. The two are not checked against each other.
            If newValues.ContainsKey("RemoveOldAlarmsHours") Then
                j = newValues("RemoveOldAlarmsHours")
                If Values(j) IsNot Nothing Then
                    opts.RemoveOldAlarmsHours = Values(j)
                End If
            End If

            If newValues.ContainsKey("DelayForAlarmLoggingAndNotification") Then
                j = newValues("DelayForAlarmLoggingAndNotification")
                If Values(j) IsNot Nothing Then
                    opts.DelayForAlarmLoggingAndNotification = Values(j)
                End If
            End If

            If newValues.ContainsKey("RemoveCRLFFromAlarms") Then
                j = newValues("RemoveCRLFFromAlarms")
                If Values(j) IsNot Nothing Then
                    opts.RemoveCRLFFromAlarms = Values(j)
                End If
            End If

            If newValues.ContainsKey("EnableAllWritesAsOperatorEvents") Then
                j = newValues("EnableAllWritesAsOperatorEvents")
                If Values(j) IsNot Nothing Then
                    opts.EnableAllWritesAsOperatorEvents = Values(j)
                End If
            End If

            ' The filter text is copied verbatim. An empty string is returned as empty rather than
            ' replaced by the default.
            If newValues.ContainsKey("RemoveAlarmsWithCommentContaining") Then
                j = newValues("RemoveAlarmsWithCommentContaining")
                If Values(j) IsNot Nothing Then
                    opts.RemoveAlarmsWithCommentContaining = Values(j)
                End If
            End If

            If newValues.ContainsKey("RemoteServicesToAck") Then
                j = newValues("RemoteServicesToAck")
                If Values(j) IsNot Nothing Then
                    opts.RemoteServicesToAck = Values(j)
                End If
            End If

            If newValues.ContainsKey("OEMCode") Then
                j = newValues("OEMCode")
                If Values(j) IsNot Nothing Then
                    opts.OEMCode = Values(j)
                End If
            End If

            If newValues.ContainsKey("EnableRetainValuesFile") Then
                j = newValues("EnableRetainValuesFile")
                If Values(j) IsNot Nothing Then
                    opts.EnableRetainValuesFile = Values(j)
                End If
            End If

            If newValues.ContainsKey("EnableRetainShelvesFile") Then
                j = newValues("EnableRetainShelvesFile")
                If Values(j) IsNot Nothing Then
                    opts.EnableRetainShelvesFile = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetainValuesFilePath") Then
                j = newValues("RetainValuesFilePath")
                If Values(j) IsNot Nothing Then
                    opts.RetainValuesFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetainValuesFrequency") Then
                j = newValues("RetainValuesFrequency")
                If Values(j) IsNot Nothing Then
                    opts.RetainValuesFrequency = Values(j)
                End If
            End If

            ' The enable flag, file path and frequency for time-on and count data are three
            ' separate lookups. A path or frequency is returned even for a disabled kind, and the
            ' totals, trends and alarms groups below follow the same shape.
            If newValues.ContainsKey("EnableTimeOnAndCountFile") Then
                j = newValues("EnableTimeOnAndCountFile")
                If Values(j) IsNot Nothing Then
                    opts.EnableTimeOnAndCountFile = Values(j)
                End If
            End If

            If newValues.ContainsKey("TimeOnAndCountFilePath") Then
                j = newValues("TimeOnAndCountFilePath")
                If Values(j) IsNot Nothing Then
                    opts.TimeOnAndCountFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetainTimeOnAndCountFrequency") Then
                j = newValues("RetainTimeOnAndCountFrequency")
                If Values(j) IsNot Nothing Then
                    opts.RetainTimeOnAndCountFrequency = Values(j)
                End If
            End If

            If newValues.ContainsKey("EnableRetainTotals") Then
                j = newValues("EnableRetainTotals")
                If Values(j) IsNot Nothing Then
                    opts.EnableRetainTotals = Values(j)
                End If
            End If

            If newValues.ContainsKey("TotalsFilePath") Then
                j = newValues("TotalsFilePath")
                If Values(j) IsNot Nothing Then
                    opts.TotalsFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetainTotalsFrequency") Then
                j = newValues("RetainTotalsFrequency")
                If Values(j) IsNot Nothing Then
                    opts.RetainTotalsFrequency = Values(j)
                End If
            End If

            If newValues.ContainsKey("EnableRetainTrendsFile") Then
                j = newValues("EnableRetainTrendsFile")
                If Values(j) IsNot Nothing Then
                    opts.EnableRetainTrendsFile = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetainTrendsFilePath") Then
                j = newValues("RetainTrendsFilePath")
                If Values(j) IsNot Nothing Then
                    opts.RetainTrendsFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetainTrendsFrequency") Then
                j = newValues("RetainTrendsFrequency")
                If Values(j) IsNot Nothing Then
                    opts.RetainTrendsFrequency = Values(j)
                End If
            End If

            If newValues.ContainsKey("EnableRetainAlarmsFile") Then
                j = newValues("EnableRetainAlarmsFile")
                If Values(j) IsNot Nothing Then
                    opts.EnableRetainAlarmsFile = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetainAlarmsFilePath") Then
                j = newValues("RetainAlarmsFilePath")
                If Values(j) IsNot Nothing Then
                    opts.RetainAlarmsFilePath = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetainAlarmsFrequency") Then
                j = newValues("RetainAlarmsFrequency")
                If Values(j) IsNot Nothing Then
                    opts.RetainAlarmsFrequency = Values(j)
                End If
            End If

            If newValues.ContainsKey("SaveTagConfigurationOnWriteToValues") Then
                j = newValues("SaveTagConfigurationOnWriteToValues")
                If Values(j) IsNot Nothing Then
                    opts.SaveTagConfigurationOnWriteToValues = Values(j)
                End If
            End If

            If newValues.ContainsKey("EnableHistoryDateFormat") Then
                j = newValues("EnableHistoryDateFormat")
                If Values(j) IsNot Nothing Then
                    opts.EnableHistoryDateFormat = Values(j)
                End If
            End If

            If newValues.ContainsKey("HistoryDateFormat") Then
                j = newValues("HistoryDateFormat")
                If Values(j) IsNot Nothing Then
                    opts.HistoryDateFormat = Values(j)
                End If
            End If

            If newValues.ContainsKey("MaxWebAlarmRecords") Then
                j = newValues("MaxWebAlarmRecords")
                If Values(j) IsNot Nothing Then
                    opts.MaxWebAlarmRecords = Values(j)
                End If
            End If

            If newValues.ContainsKey("FileDataSourceAlarmGroup") Then
                j = newValues("FileDataSourceAlarmGroup")
                If Values(j) IsNot Nothing Then
                    opts.FileDataSourceAlarmGroup = Values(j)
                End If
            End If

            ' DataLogServerName is returned whether or not OverrideDataLogServerNames is set. The
            ' pair is not cross-checked here.
            If newValues.ContainsKey("OverrideDataLogServerNames") Then
                j = newValues("OverrideDataLogServerNames")
                If Values(j) IsNot Nothing Then
                    opts.OverrideDataLogServerNames = Values(j)
                End If
            End If

            If newValues.ContainsKey("DataLogServerName") Then
                j = newValues("DataLogServerName")
                If Values(j) IsNot Nothing Then
                    opts.DataLogServerName = Values(j)
                End If
            End If

            If newValues.ContainsKey("MaxDBConnections") Then
                j = newValues("MaxDBConnections")
                If Values(j) IsNot Nothing Then
                    opts.MaxDBConnections = Values(j)
                End If
            End If

            If newValues.ContainsKey("LongestAllowedTrendTimeFrame") Then
                j = newValues("LongestAllowedTrendTimeFrame")
                If Values(j) IsNot Nothing Then
                    opts.LongestAllowedTrendTimeFrame = Values(j)
                End If
            End If

            ' TrendNumberOfSteps is returned even when TrendStepped is off. Each is its own key.
            If newValues.ContainsKey("TrendStepped") Then
                j = newValues("TrendStepped")
                If Values(j) IsNot Nothing Then
                    opts.TrendStepped = Values(j)
                End If
            End If

            If newValues.ContainsKey("TrendNumberOfSteps") Then
                j = newValues("TrendNumberOfSteps")
                If Values(j) IsNot Nothing Then
                    opts.TrendNumberOfSteps = Values(j)
                End If
            End If

            If newValues.ContainsKey("WriteWhenBad") Then
                j = newValues("WriteWhenBad")
                If Values(j) IsNot Nothing Then
                    opts.WriteWhenBad = Values(j)
                End If
            End If

            If newValues.ContainsKey("IncludeQualityWithWrites") Then
                j = newValues("IncludeQualityWithWrites")
                If Values(j) IsNot Nothing Then
                    opts.IncludeQualityWithWrites = Values(j)
                End If
            End If

            ' The write frequency is copied even when WriteWhenBad is false. The two values are
            ' independent lookups.
            If newValues.ContainsKey("WriteFrequencyWhenBad") Then
                j = newValues("WriteFrequencyWhenBad")
                If Values(j) IsNot Nothing Then
                    opts.WriteFrequencyWhenBad = Values(j)
                End If
            End If

            If newValues.ContainsKey("TimeStampFromABandSiemens") Then
                j = newValues("TimeStampFromABandSiemens")
                If Values(j) IsNot Nothing Then
                    opts.TimeStampFromABandSiemens = Values(j)
                End If
            End If

            ' The thread count is copied without a range check. A zero from the store reaches the
            ' client as zero.
            If newValues.ContainsKey("MaxDriverInterfaceThreads") Then
                j = newValues("MaxDriverInterfaceThreads")
                If Values(j) IsNot Nothing Then
                    opts.MaxDriverInterfaceThreads = Values(j)
                End If
            End If

            If newValues.ContainsKey("ResetASCOMMOnChannelError") Then
                j = newValues("ResetASCOMMOnChannelError")
                If Values(j) IsNot Nothing Then
                    opts.ResetASCOMMOnChannelError = Values(j)
                End If
            End If

            If newValues.ContainsKey("ResetASCOMMOnDeviceError") Then
                j = newValues("ResetASCOMMOnDeviceError")
                If Values(j) IsNot Nothing Then
                    opts.ResetASCOMMOnDeviceError = Values(j)
                End If
            End If

            If newValues.ContainsKey("RetryASCOMMTime") Then
                j = newValues("RetryASCOMMTime")
                If Values(j) IsNot Nothing Then
                    opts.RetryASCOMMTime = Values(j)
                End If
            End If

            If newValues.ContainsKey("SiemensOptimizedPolling") Then
                j = newValues("SiemensOptimizedPolling")
                If Values(j) IsNot Nothing Then
                    opts.SiemensOptimizedPolling = Values(j)
                End If
            End If

            ' On success the Options object itself is returned, not wrapped in a Messages.Response
            ' as UpdateOptions does. Callers of the two methods therefore see different body
            ' shapes.
            Return New ObjectResult(opts)

        Else
            ' Failure text is read from element 1. The order of the checks matters: a message
            ' containing both phrases yields 401, not 404.
            Dim err As String = data(1)
            ' This uses the same phrase and the same bare 401 as UpdateOptions, so a security
            ' failure looks alike on read and write. A Nothing at element 1 makes this Contains
            ' call throw NullReferenceException.
            If err.Contains("Invalid Security Access") Then
                ' Returned before the "Does Not Exist" test, which is why a message containing
                ' both phrases ends as 401.
                Return New UnauthorizedResult
            ElseIf err.Contains("Does Not Exist") Then
                ' Produces a bare 404 with no body when the error text contains "Does Not Exist".
                ' The match is ordinal and case-sensitive.
                Return New NotFoundResult
            Else
                ' Any other failure text is raised as a plain Exception carrying that text, rather
                ' than being returned as an ERROR body as UpdateOptions does.
                Throw New Exception(err)
            End If

        End If

    End Function

    ''' <summary>
    ''' Fills the oBIX client and server fields of d in place, using the name-to-index map and value
    ''' array built in GetOptions. localNamesAndIndexes must map each name to a valid index into
    ''' localValues. Missing names or Nothing values leave the matching property unchanged.
    ''' </summary>
    Friend Shared Sub ReadoBIXFields(d As Messages.Options, localNamesAndIndexes As Dictionary(Of String, Object), localValues() As Object)
        ' oBIX Client Fields
        Dim j As Integer
        ' The name is checked first because the dictionary indexer on the next line throws
        ' KeyNotFoundException for an absent key. A missing name is therefore simply skipped.
        If localNamesAndIndexes.ContainsKey("LogTransactionsoBIX") Then
            ' The stored index is boxed as Object and converted to Integer here, as in GetOptions.
            j = localNamesAndIndexes("LogTransactionsoBIX")
            If localValues(j) IsNot Nothing Then
                ' This is the only client-side oBIX field. Every block that follows sets a server
                ' field from its own key, so the order of the blocks does not change the result.
                d.LogTransactionsoBIX = localValues(j)
            End If
        End If
        ' oBIX Server Fields
        If localNamesAndIndexes.ContainsKey("oBIXServerEnable") Then
            j = localNamesAndIndexes("oBIXServerEnable")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerEnable = localValues(j)
            End If
        End If

        ' The plain and SSL oBIX ports are separate keys and are not compared. The same number in
        ' both is returned as is.
        If localNamesAndIndexes.ContainsKey("oBIXServerPortNumber") Then
            j = localNamesAndIndexes("oBIXServerPortNumber")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerPortNumber = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerSSLPortNumber") Then
            j = localNamesAndIndexes("oBIXServerSSLPortNumber")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerSSLPortNumber = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerCertFile") Then
            j = localNamesAndIndexes("oBIXServerCertFile")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerCertFile = localValues(j)
            End If
        End If

        ' When called from GetOptions, this key is present only in defaults mode, because
        ' GetOptions removes it beforehand otherwise. So this block copies the password only in
        ' that mode.
        If localNamesAndIndexes.ContainsKey("oBIXServerCertPassword") Then
            j = localNamesAndIndexes("oBIXServerCertPassword")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerCertPassword = localValues(j)
            End If
        End If

        ' Anonymous access and write permission are separate keys. Each is copied as stored, with
        ' no link between them.
        If localNamesAndIndexes.ContainsKey("oBIXServerAllowAnonymous") Then
            j = localNamesAndIndexes("oBIXServerAllowAnonymous")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerAllowAnonymous = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerAllowWrites") Then
            j = localNamesAndIndexes("oBIXServerAllowWrites")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerAllowWrites = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerRootGroup") Then
            j = localNamesAndIndexes("oBIXServerRootGroup")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerRootGroup = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerExposeAlarms") Then
            j = localNamesAndIndexes("oBIXServerExposeAlarms")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerExposeAlarms = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerExposeAlarmLogs") Then
            j = localNamesAndIndexes("oBIXServerExposeAlarmLogs")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerExposeAlarmLogs = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerExposeHistories") Then
            j = localNamesAndIndexes("oBIXServerExposeHistories")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerExposeHistories = localValues(j)
            End If
        End If

        ' The watch, item, lease, batch and buffer limits are copied without range checks. A zero
        ' or negative number passes the Nothing test.
        If localNamesAndIndexes.ContainsKey("oBIXServerMaxWatches") Then
            j = localNamesAndIndexes("oBIXServerMaxWatches")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerMaxWatches = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerMaxWatchItems") Then
            j = localNamesAndIndexes("oBIXServerMaxWatchItems")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerMaxWatchItems = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerMaxLease") Then
            j = localNamesAndIndexes("oBIXServerMaxLease")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerMaxLease = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerMaxBatchItems") Then
            j = localNamesAndIndexes("oBIXServerMaxBatchItems")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerMaxBatchItems = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("oBIXServerMaxBufferDelay") Then
            j = localNamesAndIndexes("oBIXServerMaxBufferDelay")
            If localValues(j) IsNot Nothing Then
                d.oBIXServerMaxBufferDelay = localValues(j)
            End If
        End If

        If localNamesAndIndexes.ContainsKey("LogTransactionsoBIXServer") Then
            j = localNamesAndIndexes("LogTransactionsoBIXServer")
            If localValues(j) IsNot Nothing Then
                ' This is the last oBIX field. A new oBIX option needs its own block in this
                ' method, because GetOptions does not copy oBIX names itself.
                d.LogTransactionsoBIXServer = localValues(j)
            End If
        End If
    End Sub

End Class
End Namespace
