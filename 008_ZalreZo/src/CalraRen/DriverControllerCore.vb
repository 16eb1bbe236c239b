' Sends driver create, update, delete and read requests either to the local driver layer or, when
' a network node or ldc is named, through GetLDCData, and turns the array replies into MVC
' results. The write methods flatten each Messages.Driver through GetNamesAndValues into paired
' name and value arrays and send them with a create or update flag, while the delete method sends
' only a name. The read method works the other way round: it builds a name-to-column dictionary
' from the reply and copies each present, non-null column onto a new Messages.Driver.
' ReadoBIXFields continues that mapping, and for the default template CollapseDefaultEnumValues
' and IsEnumerablePropertyType flatten enumerable choices first. Every method is Shared and works
' only on its arguments, so no state carries from one request to the next.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen

''' <summary>
''' Shared helpers behind the driver REST endpoints. Each method chooses between the local calls and
''' GetLDCData. When networknode and ldc are both blank the call is local; when either one is set,
''' the call goes through GetLDCData with both passed along. Replies are arrays. The first element
''' is compared with "Success". On failure the second element is read as the message.
''' </summary>
Public Class DriverControllerCore

    ''' <summary>
    ''' Creates each driver in the list in turn, with the create flag True. Drivers are sent one at
    ''' a time and nothing is undone when a later one fails, so a mixed result leaves the successful
    ''' drivers created. The text for each failure is prefixed with the driver name, for example
    ''' "Pump1 &lt;message&gt;".
    ''' </summary>
    Public Shared Function CreateDrivers(session As WebRESTSession, drivers As List(Of Messages.Driver), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        ' Holds one message per failed driver. An empty list at the end means every driver
        ' succeeded.
        Dim errors As New List(Of String)

        ' An empty list is answered in the body with status "ERROR", not with an HTTP error
        ' status.
        If drivers.Count < 1 Then
            ' Reached only for zero drivers, so no local or remote call is made for an empty list.
            ' A Nothing list never gets here, because reading Count on it throws
            ' NullReferenceException first.
            Dim response As New Messages.Response
            response.status = "ERROR"
            ' On this path messages always holds exactly one fixed entry and never a server
            ' message.
            response.messages = New List(Of String)(New String() {"NO DRIVERS DEFINED"})
            ' Returning here leaves errors unused. Only the status text in the body marks the
            ' failure.
            Return New ObjectResult(response)
        End If

        ' Drivers are sent in list order, and errors keeps that order. Nothing checks for repeated
        ' names, so a name that appears twice is sent twice and each reply is judged on its own.
        For Each driver As Messages.Driver In drivers 'in the CreateDrivers function if nothing is found for the sSetProperties for a specific driver it defaults the properties
            ' Element 0 is read as the property names and element 1 as the values, and both are
            ' passed on together. This runs before the name check, so it also runs for unnamed
            ' drivers.
            Dim namesAndValues As Object() = driver.GetNamesAndValues
            ' The Object element becomes a String array through a run-time conversion. If
            ' GetNamesAndValues puts anything else in slot 0, InvalidCastException escapes, the
            ' loop stops, and no later driver is sent.
            Dim names As String() = namesAndValues(0)
            ' Slot 1 is converted to an Object array in the same way. Both arrays are handed on
            ' together, so the value at position k travels with the name at position k.
            Dim values As Object() = namesAndValues(1)
            ' A driver without a name is recorded as a failure and skipped. The rest of the list
            ' still goes ahead.
            If driver.Name IsNot Nothing Then
                ' Kept in a local so that the call and the error prefix use the same text.
                Dim driverName As String = driver.Name
                ' Both branches below assign it before it is read, so its value always comes from
                ' this driver's call.
                Dim ret() As String
                ' Runs locally unless a network node or an ldc is given. `And` evaluates both
                ' sides, which changes nothing here because IsNullOrWhiteSpace has no side
                ' effects.
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' The local path sends the session user name and CryptPassword together with
                    ' the names, values, driver name and the create flag True.
                    ret = FENREVELDrivers.OrganizeSetDriverInterfaceProperties(session.Username, session.CryptPassword, names, values, driverName, True)
                Else
                    ' The remote path sends no user name and no separate driver name. Only the
                    ' names and values go across, wrapped with the True create flag in the nested
                    ' array.
                    ret = GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "SetDriverInterfaceProperties",
                                  New Object() {True, names, values}}, networknode, ldc)
                End If
                ' A null result is thrown rather than recorded. This stops the loop at this
                ' driver, and drivers earlier in the list have already been sent.
                If ret Is Nothing Then Throw New RESTNetworkException

                ' Any result other than exactly "Success" counts as a failure. The second element
                ' is then read as the message, so a failing reply must hold at least two elements.
                If ret(0) <> "Success" Then
                    ' Example: for driver "Pump1" and the reply {"Error", "Tag limit reached"},
                    ' the entry is "Pump1 Tag limit reached". If ret(1) is Nothing, the
                    ' concatenation treats it as empty and the entry is "Pump1 ".
                    errors.Add(driverName & " " & ret(1))
                End If
            Else
                ' There is no name to put in front of this text, so several unnamed drivers add
                ' several identical lines.
                errors.Add("Create driver failed, name was not specified.")
            End If
        Next

        ' Starts as success and is overwritten only when errors were collected.
        Dim resp As New Messages.Response
        ' The success text is fixed and does not say which drivers were created.
        resp.status = "OK"
        resp.messages = New List(Of String)(New String() {"CREATE COMPLETE"})
        ' response_final and resp are the same object, so the ERROR edits below overwrite the OK
        ' values and no second response is built.
        Dim response_final As Messages.Response = resp

        ' The first collected error that contains "Invalid Security Access" turns the whole answer
        ' into a bare 401. Every other message is dropped, even though other drivers may already
        ' have been created.
        If errors.Count > 0 Then
            ' The whole list is scanned before the plain ERROR answer is chosen, so one
            ' authorisation failure anywhere in the list outranks every other failure.
            For Each err As String In errors
                ' The phrase may appear anywhere in the entry, so the driver-name prefix in front
                ' of it does not matter. Example: "Pump2 Invalid Security Access" still gives 401.
                If err.Contains("Invalid Security Access") Then
                    ' The create path maps only this phrase to a status. A "does not exist"
                    ' message stays in the ERROR body, whereas UpdateDrivers turns it into 404.
                    Return New UnauthorizedResult
                End If
            Next
            ' When no authorisation error was found, all messages are returned together in the
            ' body.
            response_final.status = "ERROR"
            ' The errors list itself becomes messages, so the lines follow the order in which
            ' drivers were processed. Example: with three drivers where the second and third fail,
            ' the body holds two lines in that order with status ERROR.
            response_final.messages = errors
        End If

        ' No status code is set on the ObjectResult, so success and ERROR bodies both go out with
        ' the MVC default status.
        Return New ObjectResult(response_final)
    End Function

    ''' <summary>
    ''' Creates one driver. A non-null name argument takes precedence over the name in the body and
    ''' is written into the driver. A missing body gets an ERROR response before any call is made.
    ''' </summary>
    Public Shared Function CreateDriver(session As WebRESTSession, name As String, driver As Messages.Driver, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        ' A null body is answered without looking at name, so the name argument alone cannot
        ' create a driver.
        If driver Is Nothing Then
            Dim resp As New Messages.Response
            resp.status = "ERROR"
            ' The body has the same shape as the empty-list answer of CreateDrivers, with its own
            ' fixed text.
            resp.messages = New List(Of String)(New String() {"DRIVER NOT DEFINED"})
            ' Returned before any call, so nothing is created.
            Return New ObjectResult(resp)
        End If


        ' Each branch of the local-or-remote choice below assigns it.
        Dim ret() As String
        ' Only the local path passes this name separately. The remote path does not send it, so
        ' only what GetNamesAndValues carries reaches that call.
        Dim driverName As String
        ' The test is Is Nothing, not IsNullOrWhiteSpace, so an empty or blank argument still
        ' overrides the body. Example: name "" with body Name "Pump1" sends driverName "" and also
        ' sets driver.Name to "".
        If name Is Nothing Then
            ' With no argument, the body's Name is used unchanged. It may itself be Nothing, and
            ' nothing here stops the call in that case.
            driverName = driver.Name
        Else
            ' The argument wins even when the body carries a different Name. Example: name "Pump2"
            ' with body Name "Pump1" creates Pump2.
            driverName = name
            ' Set before GetNamesAndValues runs, so anything that call reads from the driver
            ' already sees the argument as its Name.
            driver.Name = name
        End If

        ' Runs after the name is settled, so the arrays describe the driver exactly as it will be
        ' sent.
        Dim namesAndValues As Object() = driver.GetNamesAndValues
        ' Uses the same run-time conversion as CreateDrivers. A slot of another shape throws
        ' InvalidCastException before any call is made.
        Dim names As String() = namesAndValues(0)
        Dim values As Object() = namesAndValues(1)


        ' Uses the same choice as the other methods: the local path is taken only when both
        ' networknode and ldc are Nothing, empty or whitespace. Example: networknode "" with ldc "
        ' " still runs locally.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' Same local call as in CreateDrivers, with the create flag True.
            ret = FENREVELDrivers.OrganizeSetDriverInterfaceProperties(session.Username, session.CryptPassword, names, values, driverName, True)
        Else
            ' The remote create sends CryptPassword without the user name, and the True flag goes
            ' first in the nested array.
            ret = GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "SetDriverInterfaceProperties",
                                                                  New Object() {True, names, values}}, networknode, ldc)
        End If


        ' Built before the result is checked and changed in place on failure, so only one response
        ' object leaves this method.
        Dim defaultSuccessResponse As New Messages.Response
        ' Built even when the call failed, then edited below. The object belongs to this request
        ' alone.
        defaultSuccessResponse.status = "OK"
        defaultSuccessResponse.messages = New List(Of String)(New String() {"CREATE COMPLETE"})
        ' response and defaultSuccessResponse are two names for one object.
        Dim response As Messages.Response = defaultSuccessResponse


        ' When there is no result at all, RESTNetworkException is thrown instead of returning an
        ' error body.
        If ret Is Nothing Then Throw New RESTNetworkException
        ' The null check leaves ret non-null, but it must still hold at least one element, or this
        ' index throws IndexOutOfRangeException. A Nothing status compares equal to "" and is
        ' treated as a failure.
        If ret(0) <> "Success" Then
            ' Typed as String by inference from ret. A failing reply without a second element
            ' throws IndexOutOfRangeException here.
            Dim errmsg = ret(1)
            ' An authorisation failure becomes a bare 401. Every other failure is returned as
            ' ERROR with the server's message.
            If errmsg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
            ' Every failure except authorisation reaches this line, including "does not exist",
            ' which the single create does not map to 404.
            response.status = "ERROR"
            ' Unlike CreateDrivers, the message carries no driver-name prefix, because only one
            ' driver is involved.
            response.messages = New List(Of String)(New String() {errmsg})
        End If

        ' OK and ERROR bodies both leave through this one return.
        Return New ObjectResult(response)
    End Function

    ''' <summary>
    ''' Updates each driver in the list with the create flag False. As in CreateDrivers, each driver
    ''' is sent on its own. Earlier successes stay applied when a later driver fails or when a null
    ''' result stops the loop.
    ''' </summary>
    Public Shared Function UpdateDrivers(session As WebRESTSession, drivers As List(Of Messages.Driver), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        ' Collects one line per failed driver and stays empty when every driver is updated.
        Dim errors As New List(Of String)

        ' An empty list gets an ERROR body rather than an HTTP error status.
        If drivers.Count < 1 Then
            ' Checked before the loop, so an empty list makes no call. A Nothing list throws on
            ' Count before it gets here.
            Dim response As New Messages.Response
            response.status = "ERROR"
            ' Uses the same fixed text that CreateDrivers uses for an empty list.
            response.messages = New List(Of String)(New String() {"NO DRIVERS DEFINED"})
            Return New ObjectResult(response)
        End If

        ' Drivers are processed in list order, so an earlier driver's update is already applied
        ' when a later one is sent. A repeated name is sent once for each time it appears.
        For Each driver As Messages.Driver In drivers 'in the UpdateDrivers function if nothing is found for the sSetProperties for a specific driver it keeps the property
            ' Unlike CreateDrivers, names and values are built only for named drivers.
            If driver.Name IsNot Nothing Then

                ' Called only for named drivers, so an unnamed driver is never flattened and its
                ' GetNamesAndValues never runs.
                Dim namesAndValues As Object() = driver.GetNamesAndValues
                Dim names As String() = namesAndValues(0)
                ' The name and value arrays stay paired by position and are passed together on
                ' both paths. A slot of another shape throws InvalidCastException and ends the
                ' loop.
                Dim values As Object() = namesAndValues(1)

                ' No separate argument can override this name, unlike UpdateDriver, so the body's
                ' Name is what gets sent.
                Dim driverName As String = driver.Name
                ' Both branches below assign it before the checks read it.
                Dim ret() As String


                ' The local path is used only when both networknode and ldc are blank.
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' False marks an update rather than a create.
                    ret = FENREVELDrivers.OrganizeSetDriverInterfaceProperties(session.Username, session.CryptPassword, names, values, driverName, False)
                Else
                    ' The remote update has the same shape as the remote create, with False in the
                    ' first slot of the nested array.
                    ret = GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "SetDriverInterfaceProperties",
                                                                  New Object() {False, names, values}}, networknode, ldc)

                End If
                ' A null result throws and stops the loop. Drivers already sent keep their
                ' changes.
                If ret Is Nothing Then Throw New RESTNetworkException

                ' Any status other than "Success", including Nothing, marks only this driver as
                ' failed, and the loop moves on to the next one.
                If ret(0) <> "Success" Then
                    ' Example: driver "Boiler" with the reply {"Error", "Boiler does not exist"}
                    ' adds "Boiler Boiler does not exist", and that line later turns the whole
                    ' answer into 404.
                    errors.Add(driverName & " " & ret(1))
                End If

            Else
                ' Follows the same fixed-text rule as the create loop, with "Update" in place of
                ' "Create".
                errors.Add("Update driver failed, name was not specified.")
            End If
        Next

        ' The OK body is built first and replaced field by field when errors were collected.
        Dim resp As New Messages.Response
        resp.status = "OK"
        ' The success text is fixed and does not list the updated drivers.
        resp.messages = New List(Of String)(New String() {"UPDATE COMPLETE"})
        ' Another name for resp, so edits made through it change the same object.
        Dim response_final As Messages.Response = resp

        ' A non-empty list means at least one driver failed. Successful drivers are not reported
        ' separately.
        If errors.Count > 0 Then
            ' Errors are checked in list order, and each one is tested for 401 before 404, so the
            ' first error that matches either phrase decides the status. For example, with the
            ' errors "A does not exist" followed by "B Invalid Security Access", the answer is
            ' 404.
            For Each err As String In errors
                ' Returns at the first match, so once a status is chosen the later errors are
                ' never looked at.
                If err.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                ' String.Contains is ordinal and case-sensitive, so only the lowercase phrase
                ' "does not exist" maps to 404 here.
                If err.Contains("does not exist") Then Return New NotFoundResult
            Next
            ' No error matched a status phrase, so all messages come back together as ERROR.
            response_final.status = "ERROR"
            ' Reached only when no error contains either phrase. The body then lists every failure
            ' in processing order.
            response_final.messages = errors
        End If

        ' OK and ERROR answers share this return.
        Return New ObjectResult(response_final)
    End Function

    ''' <summary>
    ''' Updates one driver. A non-null name argument replaces the body's Name before the property
    ''' list is built, so the argument serves both as driverName and inside the driver. A missing
    ''' body gets an ERROR response before any call is made.
    ''' </summary>
    Public Shared Function UpdateDriver(session As WebRESTSession, name As String, driver As Messages.Driver, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        ' Checked before the name handling, which writes into driver.
        If driver Is Nothing Then
            Dim resp As New Messages.Response
            resp.status = "ERROR"
            ' Uses the same fixed message as CreateDriver for a missing body.
            resp.messages = New List(Of String)(New String() {"DRIVER NOT DEFINED"})
            ' Returned before any call, so nothing is updated.
            Return New ObjectResult(resp)
        End If

        ' Each branch of the local-or-remote choice below assigns it.
        Dim ret() As String
        Dim driverName As String
        ' The test is Is Nothing, not IsNullOrWhiteSpace, so an empty argument still overrides the
        ' body's Name.
        If name Is Nothing Then
            ' Without an argument, the body's Name is used even if it is Nothing.
            driverName = driver.Name
        Else
            ' Example: name "Pump2" with body Name "Pump1" updates Pump2, and the body's Name is
            ' overwritten to match.
            driverName = name
            ' Written back before GetNamesAndValues runs, so that call sees the argument as the
            ' driver's Name.
            driver.Name = name
        End If

        ' Flattened after the name is settled. The call below gets exactly these arrays.
        Dim namesAndValues As Object() = driver.GetNamesAndValues
        Dim names As String() = namesAndValues(0)
        ' Slot 1 must be an Object array, or the conversion throws before the call.
        Dim values As Object() = namesAndValues(1)

        ' The local path is taken only when both networknode and ldc are blank.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' The create flag False makes this an update.
            ret = FENREVELDrivers.OrganizeSetDriverInterfaceProperties(session.Username, session.CryptPassword, names, values, driverName, False)
        Else
            ' The remote update sends only CryptPassword, not the user name, plus the False flag
            ' with the names and values.
            ret = GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "SetDriverInterfaceProperties",
                                                                  New Object() {False, names, values}}, networknode, ldc)
        End If

        Dim defaultSuccessResponse As New Messages.Response
        ' Built before the status check and reused for both outcomes.
        defaultSuccessResponse.status = "OK"
        defaultSuccessResponse.messages = New List(Of String)(New String() {"UPDATE COMPLETE"})
        ' response is the same object as defaultSuccessResponse, so failures overwrite it in
        ' place.
        Dim response As Messages.Response = defaultSuccessResponse

        ' A null result throws RESTNetworkException rather than reporting an ERROR body.
        If ret Is Nothing Then Throw New RESTNetworkException
        ' Any status other than "Success", including Nothing, is handled as a failure.
        If ret(0) <> "Success" Then
            ' A failing reply must carry a second element. With only one element, this line throws
            ' IndexOutOfRangeException.
            Dim errmsg = ret(1)
            ' 401 is checked before 404, so a message that contains both phrases gives 401.
            If errmsg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
            ' The match is ordinal and case-sensitive, so only "does not exist" in lowercase maps
            ' to 404.
            If errmsg.Contains("does not exist") Then Return New NotFoundResult
            ' Reached only when the message matched neither status phrase.
            response.status = "ERROR"
            ' The server's message is passed through without a driver-name prefix.
            response.messages = New List(Of String)(New String() {errmsg})
        End If

        ' OK and ERROR bodies share this return.
        Return New ObjectResult(response)
    End Function


    ''' <summary>
    ''' Removes a driver by name. This method passes the name straight to the call without checking
    ''' it. A missing driver is reported through a "does not exist" message and becomes 404.
    ''' </summary>
    Public Shared Function DeleteDriver(session As WebRESTSession, name As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        ' Copied unchanged, so a Nothing, empty or blank name is sent as it is.
        Dim driverName As String = name

        ' Each branch of the local-or-remote choice below assigns it.
        Dim ret() As String
        ' Uses the same test on networknode and ldc as every other method here.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' The local delete goes through FENREVELNetwork.SecureSetOPCSystemsObject with the
            ' "RemoveDriverInterface" command and the bare driver name.
            ret = FENREVELNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "RemoveDriverInterface", driverName)
        Else
            ' The remote delete uses the same command through GetLDCData, again without the user
            ' name.
            ret = GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "RemoveDriverInterface", driverName}, networknode, ldc)
        End If

        Dim resp As New Messages.Response
        ' The success text is fixed, and the reply's own text is not shown on success.
        resp.status = "OK"
        resp.messages = New List(Of String)(New String() {"DELETE COMPLETE"})
        ' response and resp name one object.
        Dim response As Messages.Response = resp

        ' The default response is built first, but a null result throws before it is used.
        If ret Is Nothing Then Throw New RESTNetworkException
        ' Any status other than "Success", including Nothing, counts as a failure.
        If ret(0) <> "Success" Then
            ' The second element is required on failure, or indexing throws
            ' IndexOutOfRangeException.
            Dim errmsg = ret(1)
            ' Checks for 401 first, then 404, and otherwise returns a generic ERROR body carrying
            ' the message.
            If errmsg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
            ' Delete maps the lowercase phrase to 404, as the update methods do. Example: "Driver
            ' X does not exist" returns 404 with no body.
            If errmsg.Contains("does not exist") Then Return New NotFoundResult
            ' Reached only for failures that match neither status phrase.
            response.status = "ERROR"
            response.messages = New List(Of String)(New String() {errmsg})
        End If

        ' OK and ERROR answers share this return.
        Return New ObjectResult(response)
    End Function

    ''' <summary>
    ''' Reduces default-template values for enumerable properties to a single value. Such a value
    ''' arrives as a flat String array of triplets. The second item of the first triplet whose third
    ''' item is "1" replaces the whole array. For example, {"a", "Low", "0", "b", "High", "1"}
    ''' becomes "High". Non-enumerable entries, and enumerable ones with no triplet marked "1", are
    ''' copied unchanged.
    ''' </summary>
    Private Shared Function CollapseDefaultEnumValues(graphValues() As Object, graphTypes As Object) As Object()
        ' Null input returns null, not an empty array.
        If graphValues Is Nothing Then
            ' GetDriverInterfaceProperties places this result as its only row, so a Nothing here
            ' becomes a Nothing row there.
            Return Nothing
        End If

        ' A new array is filled so that graphValues itself is never changed. Element references
        ' are copied as they are.
        Dim simpleGraph(graphValues.Length - 1) As Object

        ' Visits every position. graphTypes is read with the same index, so each value is paired
        ' with its type by position.
        For i As Integer = 0 To graphValues.Length - 1
            ' Each value is copied first, so any early Continue leaves the original value in
            ' place.
            simpleGraph(i) = graphValues(i)
            ' Non-enumerable positions keep the copied value and skip the triplet scan.
            If Not IsEnumerablePropertyType(graphTypes, i) Then Continue For

            ' TryCast succeeds only for an actual String array. An Object array that happens to
            ' hold strings gives Nothing, and the value is left as it is.
            Dim enumTriplets() As String = TryCast(graphValues(i), String())
            ' Fewer than three items cannot hold a complete triplet, so the value is left as it
            ' is.
            If enumTriplets Is Nothing OrElse enumTriplets.Length < 3 Then Continue For

            ' Integer division drops trailing items that do not form a complete triplet. For
            ' example, 7 items give 2 triplets and the seventh item is ignored.
            For j As Integer = 0 To (enumTriplets.Length \ 3) - 1
                ' Compared with the exact text "1". Any other marker, such as "0" or "", lets the
                ' scan go on.
                If enumTriplets(j * 3 + 2) = "1" Then
                    ' Takes the item just before the marker. Example: for
                    ' {"a","Low","0","b","High","1"}, triplet j = 1 covers indexes 3, 4 and 5, and
                    ' enumTriplets(4) = "High" is stored.
                    simpleGraph(i) = enumTriplets(j * 3 + 1)
                    ' Stops at the first marked triplet, so when two triplets are marked "1" the
                    ' earlier one wins.
                    Exit For
                End If
            Next
        Next

        ' Has the same length as graphValues, so positions still line up with the names array.
        Return simpleGraph
    End Function

    ''' <summary>
    ''' Accepts the type list in two shapes. A Type array matches only a type whose Name is exactly
    ''' "Enumerable". A String array matches any name ending in "Enumerable", compared ordinally and
    ''' case-sensitively, so a qualified name such as "Some.Namespace.Enumerable" also matches. Any
    ''' other shape, a null entry, or an index past the end gives False.
    ''' </summary>
    Private Shared Function IsEnumerablePropertyType(graphTypes As Object, index As Integer) As Boolean
        ' TryCast gives Nothing for any other shape, including a Nothing argument, so control
        ' falls through to the String array test.
        Dim enumerableTypes() As Type = TryCast(graphTypes, Type())
        If enumerableTypes IsNot Nothing Then
            ' AndAlso stops at the first False, so the length and null checks run before Name is
            ' read. Type.Name is the short name without its namespace, so any type called
            ' Enumerable matches, whichever namespace holds it.
            Return index < enumerableTypes.Length AndAlso enumerableTypes(index) IsNot Nothing AndAlso enumerableTypes(index).Name = "Enumerable"
        End If

        ' Tried only when graphTypes was not a Type array.
        Dim enumerableTypeNames() As String = TryCast(graphTypes, String())
        If enumerableTypeNames IsNot Nothing Then
            ' Only the end of the name is tested. Example: "DriverEnumerable" matches, while
            ' "EnumerableList" does not.
            Return index < enumerableTypeNames.Length AndAlso enumerableTypeNames(index) IsNot Nothing AndAlso enumerableTypeNames(index).EndsWith("Enumerable", StringComparison.Ordinal)
        End If

        ' Covers a Nothing argument and any array other than Type or String, such as an Object
        ' array.
        Return False
    End Function


    ''' <summary>
    ''' Reads driver configurations and maps them onto Messages.Driver objects. There are three
    ''' outcomes. With GetAllDrivers True, it returns every driver as a list. When name is
    ''' "return_defaults", it returns the default template. Otherwise it returns the one driver
    ''' whose name matches exactly. Password, OPCUAPassword, Failover_OPCUAPassword and
    ''' Failover_Password are copied only into the template.
    ''' </summary>
    Public Shared Function GetDriverInterfaceProperties(un As String, cryptpassword As String, GetAllDrivers As Boolean, name As String, networknode As String, ldc As String) As IActionResult

        ' An empty user name gets 401 before any call is made.
        If un = "" Then Return New UnauthorizedResult

        ' Before this line, a Nothing user name also gets 401, because Nothing compares equal to
        ' "" in Visual Basic. reqFields later decides between the template and the single-driver
        ' branch when GetAllDrivers is False.
        Dim reqFields As Boolean = False
        ' The name "return_defaults" switches the read to the default template.
        If name = "return_defaults" Then
            ' Set only by the exact text "return_defaults". Any other value, including Nothing, is
            ' treated as an ordinary driver name.
            reqFields = True
        End If
        ' Sent as the read flag on both paths, and it also decides how the reply is unpacked
        ' below.
        Dim getField As Boolean = False
        ' getField is False in only one case: the template was requested and GetAllDrivers is
        ' False. That case changes the reply shape read further down.
        If GetAllDrivers OrElse reqFields = False Then
            ' Truth table: GetAllDrivers True gives True; GetAllDrivers False with an ordinary
            ' name gives True; GetAllDrivers False with "return_defaults" gives False.
            getField = True
        End If

        ' An Object array, unlike the String array replies of the write methods, because the
        ' payload holds nested arrays.
        Dim ret() As Object
        ' The local path is used only when both networknode and ldc are blank.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' The local read passes getField along. The other numbers and flags are the same for
            ' every request.
            ret = FENREVELDrivers.SecureGetDriverInterfaceProperties(un, cryptpassword, name, 3, False, 1, getField, False)
        Else

            ' The remote read passes only CryptPassword, the name, the fixed 3 and getField.
            ret = GetLDCData("SecureGetDriverInterfaceProperties", New Object() {1, "", cryptpassword, name, 3, getField}, networknode, ldc)
        End If

        ' Both reply shapes need at least the status and one payload element. Anything shorter is
        ' treated as a transport failure.
        If ret Is Nothing OrElse ret.Length < 2 Then Throw New RESTNetworkException
        ' The status is converted to String before the comparison. A Nothing status compares as ""
        ' and takes the failure branch.
        If CType(ret(0), String) = "Success" Then
            ' Collects one driver per row, in the order the rows arrive.
            Dim findrivers As New List(Of Messages.Driver)

            ' Holds the column headers that every row shares.
            Dim namesForOPCAttributes() As String
            ' Holds one entry per driver row, and each entry is read as an Object array.
            Dim valsForOPCAttributes() As Object
            ' With getField True, element 1 holds the property names and element 2 the rows. Each
            ' row becomes one driver below.
            If getField Then
                ' This shape needs a third element, so a reply without one is rejected.
                If ret.Length < 3 Then Throw New RESTNetworkException
                ' Must really be a String array, or InvalidCastException is thrown.
                namesForOPCAttributes = CType(ret(1), String())
                ' Each element of this array is later read as one row.
                valsForOPCAttributes = CType(ret(2), Object())
            Else
                ' In the template shape, element 1 is itself an array. Its item 0 holds the names,
                ' item 3 the property types and item 4 the values, so at least five items are
                ' required.
                Dim defaultDriverResult = TryCast(ret(1), Object())
                ' TryCast gives Nothing for another shape, so a wrong shape is reported the same
                ' way as a short array.
                If defaultDriverResult Is Nothing OrElse defaultDriverResult.Length < 5 Then Throw New RESTNetworkException
                ' Item 0 of the template holds the headers. Items 1 and 2 are never read.
                namesForOPCAttributes = CType(defaultDriverResult(0), String())
                ' The template yields exactly one row. It is wrapped in a one-element array so
                ' that the same loop below handles it. Enumerable values are first reduced to a
                ' single value by CollapseDefaultEnumValues.
                valsForOPCAttributes = New Object(0) {CollapseDefaultEnumValues(TryCast(defaultDriverResult(4), Object()), defaultDriverResult(3))}
            End If

            ' Maps each property name to its column index. Blank names are skipped, and when a
            ' name repeats only its first index is kept.
            Dim opcnameIndexes As New Dictionary(Of String, Object)
            ' GetLength(0) is the element count of the one-dimensional names array, so every
            ' header position is visited once.
            For ii As Integer = 0 To namesForOPCAttributes.GetLength(0) - 1
                ' A Nothing header also compares equal to "" in Visual Basic, so null headers are
                ' skipped along with empty ones.
                If namesForOPCAttributes(ii) <> "" Then
                    ' The dictionary uses the default ordinal string comparer, so "Enable" and
                    ' "enable" would be two different keys. Example: headers
                    ' {"Name","Enable","Enable"} store Enable at 1, and index 2 is ignored.
                    If opcnameIndexes.ContainsKey(namesForOPCAttributes(ii)) = False Then
                        ' The index is stored as Object and cast back to Integer at each lookup
                        ' below.
                        opcnameIndexes.Add(namesForOPCAttributes(ii), ii)
                    End If
                End If
            Next

            ' Each row becomes one driver. Rows are indexed with positions taken from the names
            ' array, so every row must reach the highest index used, or the lookup throws.
            For Each opchvalues As Object() In valsForOPCAttributes
                ' The loop header has already cast each row to an Object array, so a row of
                ' another shape throws InvalidCastException before this line. A fresh Driver per
                ' row keeps values from leaking between rows, and properties not found below keep
                ' whatever defaults Driver sets.
                Dim fndRiver As New Messages.Driver
                ' The row's first element is always taken as the driver name, whatever the names
                ' array says about column 0.
                fndRiver.Name = CType(opchvalues(0), String)

                ' Shared by every block below. Each block assigns it before reading, so an index
                ' left over from the previous block is never used.
                Dim indexOpcValue As Integer

                ' Every block below follows one rule. A property is set only when its name appears
                ' in the names array and the row holds a non-null value at that index; otherwise
                ' the Driver keeps its own default. The "Driver" column goes into Driver.
                If opcnameIndexes.ContainsKey("Driver") Then
                    ' Unboxes the Integer that was stored as Object in the dictionary. Every block
                    ' below follows the same pattern.
                    indexOpcValue = CType(opcnameIndexes("Driver"), Integer)
                    ' A Nothing cell means the row gave no value, so the Driver default is kept
                    ' rather than cleared.
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        ' The value is assigned as Object, so it is converted to the property's
                        ' type at run time and throws if it cannot be converted.
                        fndRiver.Driver = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Enable") Then
                    indexOpcValue = CType(opcnameIndexes("Enable"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Enable = opchvalues(indexOpcValue)
                    End If
                End If
                ' EnableByTag and EnableTag are separate columns, each checked on its own, so a
                ' row can set one without the other.
                If opcnameIndexes.ContainsKey("EnableByTag") Then
                    indexOpcValue = CType(opcnameIndexes("EnableByTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.EnableByTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("EnableTag") Then
                    indexOpcValue = CType(opcnameIndexes("EnableTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.EnableTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("GoodQualityWhenDisabled") Then
                    indexOpcValue = CType(opcnameIndexes("GoodQualityWhenDisabled"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.GoodQualityWhenDisabled = opchvalues(indexOpcValue)
                    End If
                End If
                ' The Comm_ columns come in pairs of a value and a Tag, such as Comm_BadCount and
                ' Comm_BadCountTag. Each member of a pair is looked up separately, so a missing
                ' Tag column leaves only that property at its default.
                If opcnameIndexes.ContainsKey("Comm_BadCount") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BadCount"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BadCount = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_BadCountTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BadCountTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BadCountTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_BadReadCount") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BadReadCount"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BadReadCount = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_BadReadCountTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BadReadCountTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BadReadCountTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_BadTime") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BadTime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BadTime = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_BadTimeTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BadTimeTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BadTimeTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_BadWriteCount") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BadWriteCount"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BadWriteCount = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_BadWriteCountTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BadWriteCountTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BadWriteCountTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_GoodCount") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_GoodCount"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_GoodCount = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_GoodCountTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_GoodCountTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_GoodCountTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_GoodReadCount") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_GoodReadCount"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_GoodReadCount = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_GoodReadCountTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_GoodReadCountTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_GoodReadCountTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_GoodTime") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_GoodTime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_GoodTime = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_GoodTimeTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_GoodTimeTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_GoodTimeTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_GoodWriteCount") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_GoodWriteCount"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_GoodWriteCount = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_GoodWriteCountTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_GoodWriteCountTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_GoodWriteCountTag = opchvalues(indexOpcValue)
                    End If
                End If
                ' Comm_Bad and Comm_Good are separate from the count and time columns above. A row
                ' that lacks Comm_Bad leaves that property at its default even when the counters
                ' are present.
                If opcnameIndexes.ContainsKey("Comm_Bad") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_Bad"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_Bad = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_BadTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BadTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BadTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_Good") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_Good"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_Good = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_GoodTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_GoodTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_GoodTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_Buffering") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_Buffering"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_Buffering = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_BufferingTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_BufferingTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_BufferingTag = opchvalues(indexOpcValue)
                    End If
                End If
                ' The reset column and its Tag partner follow the same pair rule as the counters.
                If opcnameIndexes.ContainsKey("Comm_CountReset") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_CountReset"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_CountReset = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Comm_CountResetTag") Then
                    indexOpcValue = CType(opcnameIndexes("Comm_CountResetTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Comm_CountResetTag = opchvalues(indexOpcValue)
                    End If
                End If
                ' Connection and the address and port columns that follow are plain copies. Only a
                ' few columns further down get extra handling.
                If opcnameIndexes.ContainsKey("Connection") Then
                    indexOpcValue = CType(opcnameIndexes("Connection"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Connection = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Simulation") Then
                    indexOpcValue = CType(opcnameIndexes("Simulation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Simulation = opchvalues(indexOpcValue)
                    End If
                End If
                ' Only the primary address is filled here. Failover_IPAddress is read later under
                ' its own key.
                If opcnameIndexes.ContainsKey("IPAddress") Then
                    indexOpcValue = CType(opcnameIndexes("IPAddress"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.IPAddress = opchvalues(indexOpcValue)
                    End If
                End If
                ' The primary TCP port. Protocol-specific ports such as AB_CSP_TCPPortNumber and
                ' MQTTPort are separate keys and do not fall back to this one.
                If opcnameIndexes.ContainsKey("TCPPortNumber") Then
                    indexOpcValue = CType(opcnameIndexes("TCPPortNumber"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.TCPPortNumber = opchvalues(indexOpcValue)
                    End If
                End If
                ' SerialPortNumber and SerialPortName, which is read much further down, are
                ' separate columns, so both can be set from one row.
                If opcnameIndexes.ContainsKey("SerialPortNumber") Then
                    indexOpcValue = CType(opcnameIndexes("SerialPortNumber"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SerialPortNumber = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SerialType") Then
                    indexOpcValue = CType(opcnameIndexes("SerialType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SerialType = opchvalues(indexOpcValue)
                    End If
                End If
                ' BaudRate, DataBits, Parity and StopBits each write a different property, so the
                ' order of these blocks does not change the result.
                If opcnameIndexes.ContainsKey("BaudRate") Then
                    indexOpcValue = CType(opcnameIndexes("BaudRate"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BaudRate = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DataBits") Then
                    indexOpcValue = CType(opcnameIndexes("DataBits"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DataBits = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Parity") Then
                    indexOpcValue = CType(opcnameIndexes("Parity"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Parity = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("StopBits") Then
                    indexOpcValue = CType(opcnameIndexes("StopBits"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.StopBits = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("NumberOfRetries") Then
                    indexOpcValue = CType(opcnameIndexes("NumberOfRetries"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.NumberOfRetries = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("NumberOfBadMessagesToOffline") Then
                    indexOpcValue = CType(opcnameIndexes("NumberOfBadMessagesToOffline"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.NumberOfBadMessagesToOffline = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OfflineOnError") Then
                    indexOpcValue = CType(opcnameIndexes("OfflineOnError"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OfflineOnError = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("CheckToReturnToOnlineRate") Then
                    indexOpcValue = CType(opcnameIndexes("CheckToReturnToOnlineRate"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.CheckToReturnToOnlineRate = opchvalues(indexOpcValue)
                    End If
                End If
                ' The AB processor type, Backplane and Slot columns are copied one by one. Nothing
                ' here checks that they fit together.
                If opcnameIndexes.ContainsKey("ABLogixProcessorType") Then
                    indexOpcValue = CType(opcnameIndexes("ABLogixProcessorType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ABLogixProcessorType = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ABClassicProcessorType") Then
                    indexOpcValue = CType(opcnameIndexes("ABClassicProcessorType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ABClassicProcessorType = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Backplane") Then
                    indexOpcValue = CType(opcnameIndexes("Backplane"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Backplane = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Slot") Then
                    indexOpcValue = CType(opcnameIndexes("Slot"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Slot = opchvalues(indexOpcValue)
                    End If
                End If
                ' Simulate is a different key from Simulation above. Each fills only its own
                ' property.
                If opcnameIndexes.ContainsKey("Simulate") Then
                    indexOpcValue = CType(opcnameIndexes("Simulate"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Simulate = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Gateway") Then
                    indexOpcValue = CType(opcnameIndexes("Gateway"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Gateway = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ABDriver") Then
                    indexOpcValue = CType(opcnameIndexes("ABDriver"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ABDriver = opchvalues(indexOpcValue)
                    End If
                End If
                ' TransactionTimeout, ConnectionTimeout and the later Timeout are three distinct
                ' keys.
                If opcnameIndexes.ContainsKey("TransactionTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("TransactionTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.TransactionTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ConnectionTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("ConnectionTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ConnectionTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                ' Failover_AB_CSP_TCPPortNumber is read later under its own key, with no fallback
                ' to this value.
                If opcnameIndexes.ContainsKey("AB_CSP_TCPPortNumber") Then
                    indexOpcValue = CType(opcnameIndexes("AB_CSP_TCPPortNumber"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AB_CSP_TCPPortNumber = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AB_EIP_TCPPortNumber") Then
                    indexOpcValue = CType(opcnameIndexes("AB_EIP_TCPPortNumber"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AB_EIP_TCPPortNumber = opchvalues(indexOpcValue)
                    End If
                End If
                ' ModbusEthernetType here, and ModbusType and ModbusSlaveDeviceAddress further
                ' down, are separate columns.
                If opcnameIndexes.ContainsKey("ModbusEthernetType") Then
                    indexOpcValue = CType(opcnameIndexes("ModbusEthernetType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ModbusEthernetType = opchvalues(indexOpcValue)
                    End If
                End If

                ' The Siemens processor, rack and slot columns are plain copies. SiemensLinkType
                ' is read later, after the OPC UA columns.
                If opcnameIndexes.ContainsKey("SiemensProcessorType") Then
                    indexOpcValue = CType(opcnameIndexes("SiemensProcessorType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SiemensProcessorType = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SiemensRack") Then
                    indexOpcValue = CType(opcnameIndexes("SiemensRack"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SiemensRack = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SiemensSlot") Then
                    indexOpcValue = CType(opcnameIndexes("SiemensSlot"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SiemensSlot = opchvalues(indexOpcValue)
                    End If
                End If
                ' SSL and TLSVersion are copied as given. Nothing here checks that they agree.
                If opcnameIndexes.ContainsKey("SSL") Then
                    indexOpcValue = CType(opcnameIndexes("SSL"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SSL = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("TLSVersion") Then
                    indexOpcValue = CType(opcnameIndexes("TLSVersion"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.TLSVersion = opchvalues(indexOpcValue)
                    End If
                End If
                ' UserName is copied for every driver. Its password partner follows under the
                ' template-only rule.
                If opcnameIndexes.ContainsKey("UserName") Then
                    indexOpcValue = CType(opcnameIndexes("UserName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.UserName = opchvalues(indexOpcValue)
                    End If
                End If
                ' Password is copied only into the template. For a stored driver this field keeps
                ' the Driver default, so a configured value is not returned through it.
                If name = "return_defaults" Then
                    If opcnameIndexes.ContainsKey("Password") Then
                        indexOpcValue = CType(opcnameIndexes("Password"), Integer)
                        If opchvalues(indexOpcValue) IsNot Nothing Then
                            fndRiver.Password = opchvalues(indexOpcValue)
                        End If
                    End If
                End If
                ' KeepAliveTime, SessionExpiryInterval and ReconnectTime are plain copies with no
                ' range checks.
                If opcnameIndexes.ContainsKey("KeepAliveTime") Then
                    indexOpcValue = CType(opcnameIndexes("KeepAliveTime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.KeepAliveTime = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SessionExpiryInterval") Then
                    indexOpcValue = CType(opcnameIndexes("SessionExpiryInterval"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SessionExpiryInterval = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ReconnectTime") Then
                    indexOpcValue = CType(opcnameIndexes("ReconnectTime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ReconnectTime = opchvalues(indexOpcValue)
                    End If
                End If
                ' Azure_Type and Schema_Type are plain copies, read before the Azure connection
                ' columns.
                If opcnameIndexes.ContainsKey("Azure_Type") Then
                    indexOpcValue = CType(opcnameIndexes("Azure_Type"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Azure_Type = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Schema_Type") Then
                    indexOpcValue = CType(opcnameIndexes("Schema_Type"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Schema_Type = opchvalues(indexOpcValue)
                    End If
                End If
                ' Each Azure connection column below has a Failover_ partner that is read later.
                ' The two sets are independent.
                If opcnameIndexes.ContainsKey("AzureEventHubHost") Then
                    indexOpcValue = CType(opcnameIndexes("AzureEventHubHost"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureEventHubHost = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzureTenantId") Then
                    indexOpcValue = CType(opcnameIndexes("AzureTenantId"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureTenantId = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzureClientId") Then
                    indexOpcValue = CType(opcnameIndexes("AzureClientId"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureClientId = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzureClientSecret") Then
                    indexOpcValue = CType(opcnameIndexes("AzureClientSecret"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureClientSecret = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzureSchemaGroup") Then
                    indexOpcValue = CType(opcnameIndexes("AzureSchemaGroup"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureSchemaGroup = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzureSchemaGUID") Then
                    indexOpcValue = CType(opcnameIndexes("AzureSchemaGUID"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureSchemaGUID = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzureIoTDeviceID") Then
                    indexOpcValue = CType(opcnameIndexes("AzureIoTDeviceID"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureIoTDeviceID = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzureIoTConnectionString") Then
                    indexOpcValue = CType(opcnameIndexes("AzureIoTConnectionString"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureIoTConnectionString = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzureIoTHubURL") Then
                    indexOpcValue = CType(opcnameIndexes("AzureIoTHubURL"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureIoTHubURL = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzurePartitionKey") Then
                    indexOpcValue = CType(opcnameIndexes("AzurePartitionKey"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzurePartitionKey = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AzureIoTTransport") Then
                    indexOpcValue = CType(opcnameIndexes("AzureIoTTransport"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AzureIoTTransport = opchvalues(indexOpcValue)
                    End If
                End If
                ' The certificate columns carry flags, paths and passwords exactly as the reply
                ' gives them. No file is opened or checked here.
                If opcnameIndexes.ContainsKey("CreateCertificate") Then
                    indexOpcValue = CType(opcnameIndexes("CreateCertificate"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.CreateCertificate = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("CertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("CertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.CertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("PrivateKeyFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("PrivateKeyFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.PrivateKeyFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("PFXCertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("PFXCertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.PFXCertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("PFXCertificatePassword") Then
                    indexOpcValue = CType(opcnameIndexes("PFXCertificatePassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.PFXCertificatePassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ServerCertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("ServerCertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ServerCertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ServerPFXCertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("ServerPFXCertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ServerPFXCertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ServerPFXCertificatePassword") Then
                    indexOpcValue = CType(opcnameIndexes("ServerPFXCertificatePassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ServerPFXCertificatePassword = opchvalues(indexOpcValue)
                    End If
                End If
                ' IoTEndPoint and AWSBrokerPort have Failover_ partners read later under their own
                ' keys.
                If opcnameIndexes.ContainsKey("IoTEndPoint") Then
                    indexOpcValue = CType(opcnameIndexes("IoTEndPoint"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.IoTEndPoint = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AWSBrokerPort") Then
                    indexOpcValue = CType(opcnameIndexes("AWSBrokerPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AWSBrokerPort = opchvalues(indexOpcValue)
                    End If
                End If
                ' The three Publish_SpB_ filter columns are plain copies, unlike SpBFilterGroups
                ' and its siblings further down, which must be String arrays.
                If opcnameIndexes.ContainsKey("Publish_SpB_Group_ID_Filter") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_SpB_Group_ID_Filter"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_SpB_Group_ID_Filter = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_SpB_Edge_Node_ID_Filter") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_SpB_Edge_Node_ID_Filter"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_SpB_Edge_Node_ID_Filter = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_SpB_Device_ID_Filter") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_SpB_Device_ID_Filter"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_SpB_Device_ID_Filter = opchvalues(indexOpcValue)
                    End If
                End If
                ' Read before Tags_To_Publish, and the two are independent columns.
                If opcnameIndexes.ContainsKey("Publish_Selected_Tags") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Selected_Tags"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Selected_Tags = opchvalues(indexOpcValue)
                    End If
                End If


                ' Tags_To_Publish arrives as a flat String array of alternating tags and ids. For
                ' example, {"Tank1.Value", "t1", "Tank2.Value", "t2"} gives two TagAndId entries.
                If opcnameIndexes.ContainsKey("Tags_To_Publish") Then
                    ' Unboxes the column index for Tags_To_Publish.
                    indexOpcValue = CType(opcnameIndexes("Tags_To_Publish"), Integer)
                    ' A non-null value is expanded into TagAndId objects. A Nothing value goes to
                    ' the template-only example branch.
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        ' The value must be a String array. An Object array of strings throws
                        ' InvalidCastException here.
                        Dim tagsAndIds() As String = CType(opchvalues(indexOpcValue), String())
                        ' `/` is floating-point division, and the result is rounded when assigned
                        ' to Integer. An even count gives exactly count / 2 pairs, so the array is
                        ' expected to have an even length.
                        Dim loops As Integer = tagsAndIds.GetLength(0) / 2
                        ' A new list per row, so two drivers never share a tag list.
                        Dim tagAndIdList As New List(Of Messages.TagAndId)
                        ' Example: 6 items give loops = 3 and the pairs (0,1), (2,3) and (4,5). An
                        ' empty array gives loops = 0 and an empty list, which still replaces the
                        ' default.
                        For n As Integer = 0 To loops - 1
                            Dim nt As New Messages.TagAndId
                            ' Even positions hold tags.
                            nt.Tag = tagsAndIds(n * 2)
                            ' Odd positions hold ids.
                            nt.Id = tagsAndIds((n * 2) + 1)
                            tagAndIdList.Add(nt)
                        Next
                        ' The whole list replaces the Driver's value in one assignment.
                        fndRiver.Tags_To_Publish = tagAndIdList
                    Else
                        ' In the template, a null list is replaced by one example entry so that
                        ' callers see the expected shape. A stored driver with a null list keeps
                        ' the Driver default.
                        If name = "return_defaults" Then
                            ' A new one-entry list with fixed example text.
                            Dim Tags As New List(Of Messages.TagAndId)
                            Dim aTag As New Messages.TagAndId
                            aTag.Tag = "Example_TagName.Value"
                            aTag.Id = "Example_Id"
                            Tags.Add(aTag)
                            ' Assigned only when the name test above passed, so a stored driver
                            ' never receives the example entry.
                            fndRiver.Tags_To_Publish = Tags
                        End If
                    End If
                End If

                ' The Publish_ payload columns below are plain copies, except the timestamp-type
                ' columns, which get the "_x_" conversion.
                If opcnameIndexes.ContainsKey("Publish_Payload_Name") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Payload_Name"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Payload_Name = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Include_Payload_Timestamp") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Include_Payload_Timestamp"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Include_Payload_Timestamp = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Include_Payload_Timestamp_In_Each_Value") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Include_Payload_Timestamp_In_Each_Value"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Include_Payload_Timestamp_In_Each_Value = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Payload_Timestamp_Id") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Payload_Timestamp_Id"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Payload_Timestamp_Id = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Payload_Timestamp_Type") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Payload_Timestamp_Type"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        ' Each "_x_" becomes a space, so "A_x_B" is returned as "A B". The value
                        ' must be convertible to String.
                        Dim timestr As String = CType(opchvalues(indexOpcValue), String)
                        ' Replace changes every occurrence. Example: "X_x_Y_x_Z" becomes "X Y Z",
                        ' and text without "_x_" is unchanged.
                        timestr = timestr.Replace("_x_", " ")
                        ' The converted text is stored, not the raw value.
                        fndRiver.Publish_Payload_Timestamp_Type = timestr
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Payload_Timestamp_Format") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Payload_Timestamp_Format"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Payload_Timestamp_Format = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Include_Payload_Id") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Include_Payload_Id"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Include_Payload_Id = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Payload_Id_Name") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Payload_Id_Name"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Payload_Id_Name = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Payload_Id") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Payload_Id"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Payload_Id = opchvalues(indexOpcValue)
                    End If
                End If
                ' The Id columns for payload, values, tag, value, quality and timestamp are
                ' separate keys, each copied only when present.
                If opcnameIndexes.ContainsKey("Publish_Values_Id") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Values_Id"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Values_Id = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Tag_Id") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Tag_Id"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Tag_Id = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Value_Id") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Value_Id"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Value_Id = opchvalues(indexOpcValue)
                    End If
                End If
                ' Publish_Include_Quality and Publish_Quality_Id are independent, so one can be
                ' set without the other.
                If opcnameIndexes.ContainsKey("Publish_Include_Quality") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Include_Quality"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Include_Quality = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Quality_Id") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Quality_Id"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Quality_Id = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Include_Timestamp") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Include_Timestamp"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Include_Timestamp = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Timestamp_Id") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Timestamp_Id"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Timestamp_Id = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Timestamp_Type") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Timestamp_Type"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        ' Same "_x_"-to-space conversion as for Publish_Payload_Timestamp_Type.
                        Dim timestr As String = CType(opchvalues(indexOpcValue), String)
                        timestr = timestr.Replace("_x_", " ")
                        fndRiver.Publish_Timestamp_Type = timestr
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Timestamp_Format") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Timestamp_Format"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Timestamp_Format = opchvalues(indexOpcValue)
                    End If
                End If
                ' Publish_Interval, Publish_On_Startup and Publish_Latest_Value_Only are plain
                ' copies. Interval, further down, is a different key.
                If opcnameIndexes.ContainsKey("Publish_Interval") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Interval"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Interval = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_On_Startup") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_On_Startup"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_On_Startup = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Latest_Value_Only") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Latest_Value_Only"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Latest_Value_Only = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Boolean_As_Number") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Boolean_As_Number"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Boolean_As_Number = opchvalues(indexOpcValue)
                    End If
                End If
                ' The three bad-value columns are read separately. Value_When_Bad is copied
                ' whatever the override type holds.
                If opcnameIndexes.ContainsKey("Override_Value_When_Bad_Type") Then
                    indexOpcValue = CType(opcnameIndexes("Override_Value_When_Bad_Type"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Override_Value_When_Bad_Type = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Override_Value_Hold_Time") Then
                    indexOpcValue = CType(opcnameIndexes("Override_Value_Hold_Time"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Override_Value_Hold_Time = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Value_When_Bad") Then
                    indexOpcValue = CType(opcnameIndexes("Value_When_Bad"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Value_When_Bad = opchvalues(indexOpcValue)
                    End If
                End If
                ' Publish_All_Tags_As_One_Topic and the topic Id columns after it are plain
                ' copies.
                If opcnameIndexes.ContainsKey("Publish_All_Tags_As_One_Topic") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_All_Tags_As_One_Topic"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_All_Tags_As_One_Topic = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Topic_ID") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Topic_ID"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Topic_ID = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Include_Topic_Id") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Include_Topic_Id"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Include_Topic_Id = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Include_All_Tags_Each_Publish") Then
                    indexOpcValue = CType(opcnameIndexes("Include_All_Tags_Each_Publish"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Include_All_Tags_Each_Publish = opchvalues(indexOpcValue)
                    End If
                End If
                ' Include_Tags_For_Period and Include_Tags_Time are separate keys, each copied
                ' only when present.
                If opcnameIndexes.ContainsKey("Include_Tags_For_Period") Then
                    indexOpcValue = CType(opcnameIndexes("Include_Tags_For_Period"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Include_Tags_For_Period = opchvalues(indexOpcValue)
                    End If
                End If


                If opcnameIndexes.ContainsKey("Include_Tags_Time") Then
                    indexOpcValue = CType(opcnameIndexes("Include_Tags_Time"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Include_Tags_Time = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Type") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Type"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        ' Same "_x_"-to-space conversion for Publish_Type.
                        Dim termstr As String = CType(opchvalues(indexOpcValue), String)
                        ' Every "_x_" in the publish type becomes a space before it is stored.
                        termstr = termstr.Replace("_x_", " ")
                        fndRiver.Publish_Type = termstr
                    End If
                End If
                ' A plain copy of the trigger tag name, read separately from the trigger type
                ' below.
                If opcnameIndexes.ContainsKey("Publish_Trigger_Tag") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Trigger_Tag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Publish_Trigger_Tag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Publish_Digital_Trigger_Type") Then
                    indexOpcValue = CType(opcnameIndexes("Publish_Digital_Trigger_Type"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        ' Same "_x_"-to-space conversion for Publish_Digital_Trigger_Type.
                        Dim termstr As String = CType(opchvalues(indexOpcValue), String)
                        ' The digital trigger type gets the same replacement of every "_x_", so
                        ' "A_x_B" is stored as "A B".
                        termstr = termstr.Replace("_x_", " ")
                        fndRiver.Publish_Digital_Trigger_Type = termstr
                    End If
                End If
                ' Whenever the cell is non-null, the property always receives a formatted string,
                ' never the raw value.
                If opcnameIndexes.ContainsKey("Publish_Time_of_Day") Then ' needs to convert to string time of day 00:00 - 00:00
                    indexOpcValue = CType(opcnameIndexes("Publish_Time_of_Day"), Integer)
                    ' Example: a DateTime at 08:30:15.5 on any date becomes "08:30:15.5000000",
                    ' and 08:30:15 with no fraction becomes "08:30:15".
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        ' Only a DateTime value is converted. Any other type yields zero, which
                        ' prints as "00:00:00".
                        Dim timeOfDay As TimeSpan
                        ' GetType Is GetType(DateTime) needs the exact type, so a string such as
                        ' "08:30" or a TimeSpan takes the Else branch and is stored as "00:00:00".
                        If opchvalues(indexOpcValue).GetType Is GetType(DateTime) Then
                            ' The Try covers only the conversion from the boxed DateTime.
                            Try
                                ' Only the time of day is taken and the date is dropped, so
                                ' 08:30 on any date gives "08:30:00".
                                timeOfDay = CType(opchvalues(indexOpcValue), DateTime).TimeOfDay
                            Catch ex As Exception
                                ' Falls back to midnight if building the TimeSpan throws.
                                timeOfDay = TimeSpan.FromHours(0) 'default if not set
                            End Try
                        Else
                            ' Zero hours, so the stored text is "00:00:00".
                            timeOfDay = TimeSpan.FromHours(0) 'default if not set
                        End If
                        ' Uses TimeSpan's standard text form: hh:mm:ss, with a day prefix when the
                        ' span reaches a day and fractions when present.
                        fndRiver.Publish_Time_of_Day = timeOfDay.ToString
                    End If
                End If

                ' RTSEnable here and Failover_RTSEnable later are separate columns.
                If opcnameIndexes.ContainsKey("RTSEnable") Then
                    indexOpcValue = CType(opcnameIndexes("RTSEnable"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.RTSEnable = opchvalues(indexOpcValue)
                    End If
                End If

                If opcnameIndexes.ContainsKey("Timeout") Then
                    indexOpcValue = CType(opcnameIndexes("Timeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Timeout = opchvalues(indexOpcValue)
                    End If
                End If
                ' Each OPC UA column below has a Failover_ partner read later, and nothing is
                ' copied between the two sets.
                If opcnameIndexes.ContainsKey("OPCUAServer") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAServer"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAServer = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUADomainNameSecurityOverride") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUADomainNameSecurityOverride"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUADomainNameSecurityOverride = opchvalues(indexOpcValue)
                    End If
                End If

                If opcnameIndexes.ContainsKey("OPCUAUseSecurity") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAUseSecurity"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAUseSecurity = opchvalues(indexOpcValue)
                    End If
                End If

                ' The key must match the column name exactly as written here, because the
                ' dictionary comparison is ordinal.
                If opcnameIndexes.ContainsKey("MQTTProtcolVersion") Then
                    indexOpcValue = CType(opcnameIndexes("MQTTProtcolVersion"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MQTTProtcolVersion = opchvalues(indexOpcValue)
                    End If
                End If
                ' ClientID here and Kafka_ClientId further down are different keys that also
                ' differ in case, so each fills only its own property.
                If opcnameIndexes.ContainsKey("ClientID") Then
                    indexOpcValue = CType(opcnameIndexes("ClientID"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ClientID = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUADisableEndpointValidation") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUADisableEndpointValidation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUADisableEndpointValidation = opchvalues(indexOpcValue)
                    End If
                End If
                ' The authentication type is copied as given and does not decide which of the
                ' credential columns are read.
                If opcnameIndexes.ContainsKey("OPCUAAuthenticationType") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAAuthenticationType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAAuthenticationType = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAUsername") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAUsername"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAUsername = opchvalues(indexOpcValue)
                    End If
                End If
                ' OPCUAPassword, like Password, is copied only into the template.
                If name = "return_defaults" Then
                    If opcnameIndexes.ContainsKey("OPCUAPassword") Then
                        indexOpcValue = CType(opcnameIndexes("OPCUAPassword"), Integer)
                        If opchvalues(indexOpcValue) IsNot Nothing Then
                            fndRiver.OPCUAPassword = opchvalues(indexOpcValue)
                        End If
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAPFXCertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAPFXCertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAPFXCertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAPFXCertificatePassword") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAPFXCertificatePassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAPFXCertificatePassword = opchvalues(indexOpcValue)
                    End If
                End If
                ' ModbusType and ModbusSlaveDeviceAddress are plain copies, read separately from
                ' ModbusEthernetType above.
                If opcnameIndexes.ContainsKey("ModbusType") Then
                    indexOpcValue = CType(opcnameIndexes("ModbusType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ModbusType = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ModbusSlaveDeviceAddress") Then
                    indexOpcValue = CType(opcnameIndexes("ModbusSlaveDeviceAddress"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ModbusSlaveDeviceAddress = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SiemensLinkType") Then
                    indexOpcValue = CType(opcnameIndexes("SiemensLinkType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SiemensLinkType = opchvalues(indexOpcValue)
                    End If
                End If
                ' Copied as a single value. No inner structure is unpacked, unlike
                ' Tags_To_Publish.
                If opcnameIndexes.ContainsKey("UDIProperties") Then
                    indexOpcValue = CType(opcnameIndexes("UDIProperties"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.UDIProperties = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("MachineName") Then
                    indexOpcValue = CType(opcnameIndexes("MachineName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MachineName = opchvalues(indexOpcValue)
                    End If
                End If
                ' MQTTBufferTimeout, MQTTMaxBufferMessages and RetainMessages are plain copies.
                If opcnameIndexes.ContainsKey("MQTTBufferTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("MQTTBufferTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MQTTBufferTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("MQTTMaxBufferMessages") Then
                    indexOpcValue = CType(opcnameIndexes("MQTTMaxBufferMessages"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MQTTMaxBufferMessages = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("RetainMessages") Then
                    indexOpcValue = CType(opcnameIndexes("RetainMessages"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.RetainMessages = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ModbusDelayBetweenPackets") Then
                    indexOpcValue = CType(opcnameIndexes("ModbusDelayBetweenPackets"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ModbusDelayBetweenPackets = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAEndPoint") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAEndPoint"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAEndPoint = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AllowInvalidCertificate") Then
                    indexOpcValue = CType(opcnameIndexes("AllowInvalidCertificate"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AllowInvalidCertificate = opchvalues(indexOpcValue)
                    End If
                End If
                ' MTConnect_Enable does not gate the MTConnect columns after it, so each is copied
                ' whenever present.
                If opcnameIndexes.ContainsKey("MTConnect_Enable") Then
                    indexOpcValue = CType(opcnameIndexes("MTConnect_Enable"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MTConnect_Enable = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("MTConnect_AddTagsAutomatically") Then
                    indexOpcValue = CType(opcnameIndexes("MTConnect_AddTagsAutomatically"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MTConnect_AddTagsAutomatically = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("MTConnect_LiveDataUrl") Then
                    indexOpcValue = CType(opcnameIndexes("MTConnect_LiveDataUrl"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MTConnect_LiveDataUrl = opchvalues(indexOpcValue)
                    End If
                End If
                ' The BACnet_ columns are read independently, so BACnet_BBMDAddress can be set
                ' while BACnet_UseBBMD is off.
                If opcnameIndexes.ContainsKey("BACnet_LocalAddress") Then
                    indexOpcValue = CType(opcnameIndexes("BACnet_LocalAddress"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BACnet_LocalAddress = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("BACnet_LocalPort") Then
                    indexOpcValue = CType(opcnameIndexes("BACnet_LocalPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BACnet_LocalPort = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("BACnet_UseBBMD") Then
                    indexOpcValue = CType(opcnameIndexes("BACnet_UseBBMD"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BACnet_UseBBMD = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("BACnet_BBMDAddress") Then
                    indexOpcValue = CType(opcnameIndexes("BACnet_BBMDAddress"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BACnet_BBMDAddress = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("BACnet_BBMDTimeToLive") Then
                    indexOpcValue = CType(opcnameIndexes("BACnet_BBMDTimeToLive"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BACnet_BBMDTimeToLive = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("BACnet_DiscoveryCacheLifetime") Then
                    indexOpcValue = CType(opcnameIndexes("BACnet_DiscoveryCacheLifetime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BACnet_DiscoveryCacheLifetime = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("BACnet_EnableCOV") Then
                    indexOpcValue = CType(opcnameIndexes("BACnet_EnableCOV"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BACnet_EnableCOV = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("BACnet_COVLifetime") Then
                    indexOpcValue = CType(opcnameIndexes("BACnet_COVLifetime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BACnet_COVLifetime = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("BACnet_MaxObjectsPerRead") Then
                    indexOpcValue = CType(opcnameIndexes("BACnet_MaxObjectsPerRead"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BACnet_MaxObjectsPerRead = opchvalues(indexOpcValue)
                    End If
                End If
                ' Interval is a separate key from Publish_Interval.
                If opcnameIndexes.ContainsKey("Interval") Then
                    indexOpcValue = CType(opcnameIndexes("Interval"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Interval = opchvalues(indexOpcValue)
                    End If
                End If

                ' The database columns start here. Each engine-specific port is its own key, so
                ' one driver can carry several ports at once.
                If opcnameIndexes.ContainsKey("DBProvider") Then
                    indexOpcValue = CType(opcnameIndexes("DBProvider"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBProvider = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DBServerName") Then
                    indexOpcValue = CType(opcnameIndexes("DBServerName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBServerName = opchvalues(indexOpcValue)
                    End If
                End If
                ' The flag and the tag name are separate columns. DBServerName is still copied as
                ' given whatever this flag holds.
                If opcnameIndexes.ContainsKey("UseTagValueForDBServerName") Then
                    indexOpcValue = CType(opcnameIndexes("UseTagValueForDBServerName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.UseTagValueForDBServerName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("TagForDBServerName") Then
                    indexOpcValue = CType(opcnameIndexes("TagForDBServerName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.TagForDBServerName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DBEnableSSL") Then
                    indexOpcValue = CType(opcnameIndexes("DBEnableSSL"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBEnableSSL = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DBSSLCertificate") Then
                    indexOpcValue = CType(opcnameIndexes("DBSSLCertificate"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBSSLCertificate = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DBSSLKey") Then
                    indexOpcValue = CType(opcnameIndexes("DBSSLKey"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBSSLKey = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("MySQLSSLMode") Then
                    indexOpcValue = CType(opcnameIndexes("MySQLSSLMode"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MySQLSSLMode = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("CassandraPort") Then
                    indexOpcValue = CType(opcnameIndexes("CassandraPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.CassandraPort = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("PostgreSQLPort") Then
                    indexOpcValue = CType(opcnameIndexes("PostgreSQLPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.PostgreSQLPort = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SQLServerPort") Then
                    indexOpcValue = CType(opcnameIndexes("SQLServerPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SQLServerPort = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OraclePort") Then
                    indexOpcValue = CType(opcnameIndexes("OraclePort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OraclePort = opchvalues(indexOpcValue)
                    End If
                End If
                ' The key starts with a lowercase m, and because the dictionary compares ordinally
                ' only that exact spelling is read.
                If opcnameIndexes.ContainsKey("mySQLPort") Then
                    indexOpcValue = CType(opcnameIndexes("mySQLPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.mySQLPort = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("MariaDBPort") Then
                    indexOpcValue = CType(opcnameIndexes("MariaDBPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MariaDBPort = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("MongoDBPort") Then
                    indexOpcValue = CType(opcnameIndexes("MongoDBPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MongoDBPort = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("InfluxDBPort") Then
                    indexOpcValue = CType(opcnameIndexes("InfluxDBPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.InfluxDBPort = opchvalues(indexOpcValue)
                    End If
                End If
                ' InfluxDBVersion is copied independently of the InfluxDB URL, bucket,
                ' organisation and token columns below.
                If opcnameIndexes.ContainsKey("InfluxDBVersion") Then
                    indexOpcValue = CType(opcnameIndexes("InfluxDBVersion"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.InfluxDBVersion = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("InfluxDBUrl") Then
                    indexOpcValue = CType(opcnameIndexes("InfluxDBUrl"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.InfluxDBUrl = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("InfluxDBBucket") Then
                    indexOpcValue = CType(opcnameIndexes("InfluxDBBucket"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.InfluxDBBucket = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("InfluxDBOrg") Then
                    indexOpcValue = CType(opcnameIndexes("InfluxDBOrg"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.InfluxDBOrg = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("InfluxDBToken") Then
                    indexOpcValue = CType(opcnameIndexes("InfluxDBToken"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.InfluxDBToken = opchvalues(indexOpcValue)
                    End If
                End If
                ' Url is a generic key, distinct from InfluxDBUrl and from the Kafka schema
                ' registry URLs.
                If opcnameIndexes.ContainsKey("Url") Then
                    indexOpcValue = CType(opcnameIndexes("Url"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Url = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SecretKey") Then
                    indexOpcValue = CType(opcnameIndexes("SecretKey"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SecretKey = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AmazonRegion") Then
                    indexOpcValue = CType(opcnameIndexes("AmazonRegion"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AmazonRegion = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Cluster") Then
                    indexOpcValue = CType(opcnameIndexes("Cluster"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Cluster = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AccessKey") Then
                    indexOpcValue = CType(opcnameIndexes("AccessKey"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AccessKey = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("RedshiftPort") Then
                    indexOpcValue = CType(opcnameIndexes("RedshiftPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.RedshiftPort = opchvalues(indexOpcValue)
                    End If
                End If
                ' The flag and OracleTNSNamesFolder are separate columns, and neither one depends
                ' on the other.
                If opcnameIndexes.ContainsKey("OracleUseTNSNamesFile") Then
                    indexOpcValue = CType(opcnameIndexes("OracleUseTNSNamesFile"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OracleUseTNSNamesFile = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OracleTNSNamesFolder") Then
                    indexOpcValue = CType(opcnameIndexes("OracleTNSNamesFolder"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OracleTNSNamesFolder = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DatabaseName") Then
                    indexOpcValue = CType(opcnameIndexes("DatabaseName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DatabaseName = opchvalues(indexOpcValue)
                    End If
                End If
                ' The database-name flag and its tag column follow the same pattern as the
                ' server-name pair above.
                If opcnameIndexes.ContainsKey("UseTagValueForDatabaseName") Then
                    indexOpcValue = CType(opcnameIndexes("UseTagValueForDatabaseName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.UseTagValueForDatabaseName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("TagForDatabaseName") Then
                    indexOpcValue = CType(opcnameIndexes("TagForDatabaseName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.TagForDatabaseName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("UseWinNTAuthentication") Then
                    indexOpcValue = CType(opcnameIndexes("UseWinNTAuthentication"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.UseWinNTAuthentication = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DBUserName") Then
                    indexOpcValue = CType(opcnameIndexes("DBUserName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBUserName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DBPassword") Then
                    indexOpcValue = CType(opcnameIndexes("DBPassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBPassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("TrustServerCertificate") Then
                    indexOpcValue = CType(opcnameIndexes("TrustServerCertificate"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.TrustServerCertificate = opchvalues(indexOpcValue)
                    End If
                End If
                ' DBConnectTimeout, DBReconnectTime and DBTimeout are three separate keys.
                If opcnameIndexes.ContainsKey("DBConnectTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("DBConnectTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBConnectTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DBReconnectTime") Then
                    indexOpcValue = CType(opcnameIndexes("DBReconnectTime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBReconnectTime = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DBTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("DBTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DBTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                ' AllowWrites and DisableWritingNullValues are plain copies.
                If opcnameIndexes.ContainsKey("AllowWrites") Then
                    indexOpcValue = CType(opcnameIndexes("AllowWrites"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AllowWrites = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DisableWritingNullValues") Then
                    indexOpcValue = CType(opcnameIndexes("DisableWritingNullValues"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DisableWritingNullValues = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("MQTTPort") Then
                    indexOpcValue = CType(opcnameIndexes("MQTTPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MQTTPort = opchvalues(indexOpcValue)
                    End If
                End If
                ' The OPC UA timing columns are plain copies, and no range checks are applied
                ' here.
                If opcnameIndexes.ContainsKey("OPCUAWatchdogTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAWatchdogTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAWatchdogTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUASessionTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUASessionTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUASessionTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAOperationTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAOperationTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAOperationTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAPublishTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAPublishTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAPublishTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUASecureChannelTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUASecureChannelTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUASecureChannelTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAMaxKeepAliveTime") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAMaxKeepAliveTime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAMaxKeepAliveTime = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUALifetime") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUALifetime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUALifetime = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAMaxNotificationsPerPublish") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAMaxNotificationsPerPublish"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAMaxNotificationsPerPublish = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAPriority") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAPriority"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAPriority = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAWatchdogCycleTime") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAWatchdogCycleTime"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAWatchdogCycleTime = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAReconnectDelay") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAReconnectDelay"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAReconnectDelay = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUAReconnectTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUAReconnectTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUAReconnectTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("OPCUADefaultNamespaceIndex") Then
                    indexOpcValue = CType(opcnameIndexes("OPCUADefaultNamespaceIndex"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OPCUADefaultNamespaceIndex = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("DisableNagle") Then
                    indexOpcValue = CType(opcnameIndexes("DisableNagle"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.DisableNagle = opchvalues(indexOpcValue)
                    End If
                End If
                ' EnableSingleWrite and SingleWrite, which is read below, are separate keys.
                If opcnameIndexes.ContainsKey("EnableSingleWrite") Then
                    indexOpcValue = CType(opcnameIndexes("EnableSingleWrite"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.EnableSingleWrite = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("EnableMultipleWrite") Then
                    indexOpcValue = CType(opcnameIndexes("EnableMultipleWrite"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.EnableMultipleWrite = opchvalues(indexOpcValue)
                    End If
                End If
                ' The serial port name is copied here, apart from SerialPortNumber above.
                If opcnameIndexes.ContainsKey("SerialPortName") Then
                    indexOpcValue = CType(opcnameIndexes("SerialPortName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SerialPortName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("WriteLatestValueOnly") Then
                    indexOpcValue = CType(opcnameIndexes("WriteLatestValueOnly"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.WriteLatestValueOnly = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SingleWrite") Then
                    indexOpcValue = CType(opcnameIndexes("SingleWrite"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SingleWrite = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("ReadAfterWrite") Then
                    indexOpcValue = CType(opcnameIndexes("ReadAfterWrite"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.ReadAfterWrite = opchvalues(indexOpcValue)
                    End If
                End If
                ' EnableStoreAndForward and LastInFirstOut are read separately.
                If opcnameIndexes.ContainsKey("EnableStoreAndForward") Then
                    indexOpcValue = CType(opcnameIndexes("EnableStoreAndForward"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.EnableStoreAndForward = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("LastInFirstOut") Then
                    indexOpcValue = CType(opcnameIndexes("LastInFirstOut"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.LastInFirstOut = opchvalues(indexOpcValue)
                    End If
                End If
                ' EnableFailover is copied on its own. The Failover_ columns below are read
                ' whether or not it is set.
                If opcnameIndexes.ContainsKey("EnableFailover") Then
                    indexOpcValue = CType(opcnameIndexes("EnableFailover"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.EnableFailover = opchvalues(indexOpcValue)
                    End If
                End If
                ' The Failover_ blocks are read independently of their primary counterparts. A
                ' missing Failover_ value is not filled from the primary one.
                If opcnameIndexes.ContainsKey("Failover_SerialPortNumber") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_SerialPortNumber"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_SerialPortNumber = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_SerialPortName") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_SerialPortName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_SerialPortName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_BaudRate") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_BaudRate"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_BaudRate = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_Parity") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_Parity"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_Parity = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_DataBits") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_DataBits"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_DataBits = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_StopBits") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_StopBits"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_StopBits = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_RTSEnable") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_RTSEnable"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_RTSEnable = opchvalues(indexOpcValue)
                    End If
                End If
                ' The failover address is read under its own key and is not filled from IPAddress.
                If opcnameIndexes.ContainsKey("Failover_IPAddress") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_IPAddress"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_IPAddress = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AWSBrokerPort") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AWSBrokerPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AWSBrokerPort = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_TCPPortNumber") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_TCPPortNumber"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_TCPPortNumber = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_MQTTPort") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_MQTTPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_MQTTPort = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AB_CSP_TCPPortNumber") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AB_CSP_TCPPortNumber"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AB_CSP_TCPPortNumber = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AB_EIP_TCPPortNumber") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AB_EIP_TCPPortNumber"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AB_EIP_TCPPortNumber = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_Backplane") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_Backplane"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_Backplane = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_Slot") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_Slot"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_Slot = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_SiemensRack") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_SiemensRack"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_SiemensRack = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_SiemensSlot") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_SiemensSlot"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_SiemensSlot = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureEventHubHost") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureEventHubHost"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureEventHubHost = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureTenantId") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureTenantId"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureTenantId = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureClientId") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureClientId"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureClientId = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureClientSecret") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureClientSecret"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureClientSecret = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureSchemaGroup") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureSchemaGroup"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureSchemaGroup = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureSchemaGUID") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureSchemaGUID"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureSchemaGUID = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureIoTDeviceID") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureIoTDeviceID"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureIoTDeviceID = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureIoTConnectionString") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureIoTConnectionString"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureIoTConnectionString = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureIoTHubURL") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureIoTHubURL"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureIoTHubURL = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzurePartitionKey") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzurePartitionKey"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzurePartitionKey = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_AzureIoTTransport") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_AzureIoTTransport"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_AzureIoTTransport = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_IoTEndPoint") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_IoTEndPoint"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_IoTEndPoint = opchvalues(indexOpcValue)
                    End If
                End If
                ' The failover OPC UA server and endpoint come from their own keys.
                If opcnameIndexes.ContainsKey("Failover_OPCUAServer") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_OPCUAServer"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_OPCUAServer = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_OPCUAEndPoint") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_OPCUAEndPoint"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_OPCUAEndPoint = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_OPCUAAuthenticationType") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_OPCUAAuthenticationType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_OPCUAAuthenticationType = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_OPCUAUsername") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_OPCUAUsername"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_OPCUAUsername = opchvalues(indexOpcValue)
                    End If
                End If
                ' Failover_OPCUAPassword is copied only into the template.
                If name = "return_defaults" Then
                    If opcnameIndexes.ContainsKey("Failover_OPCUAPassword") Then
                        indexOpcValue = CType(opcnameIndexes("Failover_OPCUAPassword"), Integer)
                        If opchvalues(indexOpcValue) IsNot Nothing Then
                            fndRiver.Failover_OPCUAPassword = opchvalues(indexOpcValue)
                        End If
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_OPCUAPFXCertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_OPCUAPFXCertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_OPCUAPFXCertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_OPCUAPFXCertificatePassword") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_OPCUAPFXCertificatePassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_OPCUAPFXCertificatePassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_OPCUAUseSecurity") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_OPCUAUseSecurity"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_OPCUAUseSecurity = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_MTConnect_LiveDataUrl") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_MTConnect_LiveDataUrl"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_MTConnect_LiveDataUrl = opchvalues(indexOpcValue)
                    End If
                End If
                ' Failover_UserName is copied for every driver, while its password partner follows
                ' under the template-only rule.
                If opcnameIndexes.ContainsKey("Failover_UserName") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_UserName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_UserName = opchvalues(indexOpcValue)
                    End If
                End If
                ' Failover_Password is copied only into the template.
                If name = "return_defaults" Then
                    If opcnameIndexes.ContainsKey("Failover_Password") Then
                        indexOpcValue = CType(opcnameIndexes("Failover_Password"), Integer)
                        If opchvalues(indexOpcValue) IsNot Nothing Then
                            fndRiver.Failover_Password = opchvalues(indexOpcValue)
                        End If
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_CreateCertificate") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_CreateCertificate"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_CreateCertificate = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_CertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_CertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_CertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_PrivateKeyFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_PrivateKeyFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_PrivateKeyFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_PFXCertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_PFXCertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_PFXCertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_PFXCertificatePassword") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_PFXCertificatePassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_PFXCertificatePassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_ServerCertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_ServerCertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_ServerCertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_ServerPFXCertificateFilePath") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_ServerPFXCertificateFilePath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_ServerPFXCertificateFilePath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_ServerPFXCertificatePassword") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_ServerPFXCertificatePassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_ServerPFXCertificatePassword = opchvalues(indexOpcValue)
                    End If
                End If
                ' Read here, ahead of the Snowflake columns, while the other Kafka_ columns come
                ' after them. The order of blocks does not affect the result.
                If opcnameIndexes.ContainsKey("Kafka_BootstrapServers") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_BootstrapServers"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_BootstrapServers = opchvalues(indexOpcValue)
                    End If
                End If

                If opcnameIndexes.ContainsKey("Snowflake_TransportType") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_TransportType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_TransportType = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_AccountIdentifier") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_AccountIdentifier"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_AccountIdentifier = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_AccountHostOverride") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_AccountHostOverride"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_AccountHostOverride = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_User") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_User"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_User = opchvalues(indexOpcValue)
                    End If
                End If
                ' Snowflake_AuthType is copied as given and does not decide which of the following
                ' columns are read.
                If opcnameIndexes.ContainsKey("Snowflake_AuthType") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_AuthType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_AuthType = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_PrivateKeyPem") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_PrivateKeyPem"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_PrivateKeyPem = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_PrivateKeyPath") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_PrivateKeyPath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_PrivateKeyPath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_PrivateKeyPassphrase") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_PrivateKeyPassphrase"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_PrivateKeyPassphrase = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_ProgrammaticAccessToken") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_ProgrammaticAccessToken"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_ProgrammaticAccessToken = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_IngestHostOverride") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_IngestHostOverride"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_IngestHostOverride = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Database") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Database"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Database = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_SchemaName") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_SchemaName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_SchemaName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Table") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Table"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Table = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Pipe") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Pipe"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Pipe = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_ChannelName") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_ChannelName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_ChannelName = opchvalues(indexOpcValue)
                    End If
                End If
                ' Snowflake_CreateTableIfMissing and Snowflake_FailOnUncommittedRows are plain
                ' copies.
                If opcnameIndexes.ContainsKey("Snowflake_CreateTableIfMissing") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_CreateTableIfMissing"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_CreateTableIfMissing = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_FailOnUncommittedRows") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_FailOnUncommittedRows"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_FailOnUncommittedRows = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_ColumnMap") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_ColumnMap"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_ColumnMap = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_MaxRequestBytes") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_MaxRequestBytes"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_MaxRequestBytes = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_MaxLatencyMs") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_MaxLatencyMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_MaxLatencyMs = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Compression") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Compression"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Compression = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_RequestTimeoutMs") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_RequestTimeoutMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_RequestTimeoutMs = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_MaxRetries") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_MaxRetries"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_MaxRetries = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_RetryBackoffMs") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_RetryBackoffMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_RetryBackoffMs = opchvalues(indexOpcValue)
                    End If
                End If
                ' Snowflake_EnableValidation does not gate the validation columns that follow, so
                ' each is read whenever present.
                If opcnameIndexes.ContainsKey("Snowflake_EnableValidation") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_EnableValidation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_EnableValidation = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_ValidationInterval") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_ValidationInterval"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_ValidationInterval = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_ValidationErrorAction") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_ValidationErrorAction"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_ValidationErrorAction = opchvalues(indexOpcValue)
                    End If
                End If
                ' Each validation value has a Tag partner that is mapped as a separate key.
                If opcnameIndexes.ContainsKey("Snowflake_Validation_RowsInserted") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_RowsInserted"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_RowsInserted = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Validation_RowsInsertedTag") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_RowsInsertedTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_RowsInsertedTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Validation_RowsErrorCount") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_RowsErrorCount"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_RowsErrorCount = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Validation_RowsErrorCountTag") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_RowsErrorCountTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_RowsErrorCountTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Validation_LastErrorMessage") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_LastErrorMessage"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_LastErrorMessage = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Validation_LastErrorMessageTag") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_LastErrorMessageTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_LastErrorMessageTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Validation_LatencyMs") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_LatencyMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_LatencyMs = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Validation_LatencyMsTag") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_LatencyMsTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_LatencyMsTag = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Validation_LastCommittedOffset") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_LastCommittedOffset"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_LastCommittedOffset = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Validation_LastCommittedOffsetTag") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Validation_LastCommittedOffsetTag"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Validation_LastCommittedOffsetTag = opchvalues(indexOpcValue)
                    End If
                End If
                ' The Snowflake_Failover_ fields likewise stand on their own, with no fallback to
                ' the primary Snowflake_ values.
                If opcnameIndexes.ContainsKey("Snowflake_Failover_AccountIdentifier") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_AccountIdentifier"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_AccountIdentifier = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_AccountHostOverride") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_AccountHostOverride"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_AccountHostOverride = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_User") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_User"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_User = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_PrivateKeyPem") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_PrivateKeyPem"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_PrivateKeyPem = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_PrivateKeyPath") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_PrivateKeyPath"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_PrivateKeyPath = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_PrivateKeyPassphrase") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_PrivateKeyPassphrase"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_PrivateKeyPassphrase = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_ProgrammaticAccessToken") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_ProgrammaticAccessToken"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_ProgrammaticAccessToken = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_Database") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_Database"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_Database = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_SchemaName") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_SchemaName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_SchemaName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_Table") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_Table"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_Table = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Snowflake_Failover_Pipe") Then
                    indexOpcValue = CType(opcnameIndexes("Snowflake_Failover_Pipe"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Snowflake_Failover_Pipe = opchvalues(indexOpcValue)
                    End If
                End If
                ' The Kafka security and SASL columns are plain copies, and Kafka_SecurityProtocol
                ' does not decide which of them are read.
                If opcnameIndexes.ContainsKey("Kafka_SecurityProtocol") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SecurityProtocol"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SecurityProtocol = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SaslMechanism") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SaslMechanism"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SaslMechanism = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SaslUsername") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SaslUsername"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SaslUsername = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SaslPassword") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SaslPassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SaslPassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SslCaLocation") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SslCaLocation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SslCaLocation = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SslCaPem") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SslCaPem"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SslCaPem = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SslCertificateLocation") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SslCertificateLocation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SslCertificateLocation = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SslCertificatePem") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SslCertificatePem"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SslCertificatePem = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SslKeyLocation") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SslKeyLocation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SslKeyLocation = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SslKeyPassword") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SslKeyPassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SslKeyPassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SslKeyPem") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SslKeyPem"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SslKeyPem = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SslKeystoreLocation") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SslKeystoreLocation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SslKeystoreLocation = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SslKeystorePassword") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SslKeystorePassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SslKeystorePassword = opchvalues(indexOpcValue)
                    End If
                End If
                ' Kafka_Acks and the producer tuning columns after it are plain copies with no
                ' range checks.
                If opcnameIndexes.ContainsKey("Kafka_Acks") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Acks"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Acks = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_BatchNumMessages") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_BatchNumMessages"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_BatchNumMessages = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_BatchSize") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_BatchSize"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_BatchSize = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_ClientId") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_ClientId"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_ClientId = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_CompressionType") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_CompressionType"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_CompressionType = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_LingerMs") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_LingerMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_LingerMs = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_MaxInFlight") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_MaxInFlight"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_MaxInFlight = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_MessageMaxBytes") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_MessageMaxBytes"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_MessageMaxBytes = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_MessageTimeoutMs") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_MessageTimeoutMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_MessageTimeoutMs = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_QueueBufferingMaxKbytes") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_QueueBufferingMaxKbytes"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_QueueBufferingMaxKbytes = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_QueueBufferingMaxMessages") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_QueueBufferingMaxMessages"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_QueueBufferingMaxMessages = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_RequestTimeoutMs") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_RequestTimeoutMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_RequestTimeoutMs = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SocketConnectionSetupTimeoutMs") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SocketConnectionSetupTimeoutMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SocketConnectionSetupTimeoutMs = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SocketKeepaliveEnable") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SocketKeepaliveEnable"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SocketKeepaliveEnable = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SocketTimeoutMs") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SocketTimeoutMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SocketTimeoutMs = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_TransactionTimeoutMs") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_TransactionTimeoutMs"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_TransactionTimeoutMs = opchvalues(indexOpcValue)
                    End If
                End If
                ' The Kafka_Failover_ fields are separate columns, read with the same
                ' present-and-non-null rule and no fallback to the primary Kafka_ values.
                If opcnameIndexes.ContainsKey("Kafka_Failover_BootstrapServers") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_BootstrapServers"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_BootstrapServers = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SecurityProtocol") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SecurityProtocol"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SecurityProtocol = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SaslMechanism") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SaslMechanism"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SaslMechanism = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SaslUsername") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SaslUsername"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SaslUsername = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SaslPassword") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SaslPassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SaslPassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SslCaLocation") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SslCaLocation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SslCaLocation = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SslCaPem") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SslCaPem"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SslCaPem = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SslCertificateLocation") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SslCertificateLocation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SslCertificateLocation = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SslCertificatePem") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SslCertificatePem"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SslCertificatePem = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SslKeyLocation") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SslKeyLocation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SslKeyLocation = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SslKeyPassword") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SslKeyPassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SslKeyPassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SslKeyPem") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SslKeyPem"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SslKeyPem = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SslKeystoreLocation") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SslKeystoreLocation"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SslKeystoreLocation = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SslKeystorePassword") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SslKeystorePassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SslKeystorePassword = opchvalues(indexOpcValue)
                    End If
                End If
                ' Read independently of Kafka_ReplicationFactor and Kafka_NumberPartitions.
                If opcnameIndexes.ContainsKey("Kafka_AutomaticallyCreateTopics") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_AutomaticallyCreateTopics"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_AutomaticallyCreateTopics = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_ReplicationFactor") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_ReplicationFactor"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_ReplicationFactor = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_NumberPartitions") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_NumberPartitions"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_NumberPartitions = opchvalues(indexOpcValue)
                    End If
                End If
                ' The registry flag does not gate the URL, username and key columns below.
                If opcnameIndexes.ContainsKey("Kafka_EnableSchemaRegistry") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_EnableSchemaRegistry"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_EnableSchemaRegistry = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SchemaRegistryUrl") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SchemaRegistryUrl"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SchemaRegistryUrl = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SchemaRegistryUsername") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SchemaRegistryUsername"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SchemaRegistryUsername = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_SchemaRegistryApiKey") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SchemaRegistryApiKey"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SchemaRegistryApiKey = opchvalues(indexOpcValue)
                    End If
                End If


                ' The failover registry columns come from their own keys, with no fallback to the
                ' primary registry values.
                If opcnameIndexes.ContainsKey("Kafka_Failover_SchemaRegistryUrl") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SchemaRegistryUrl"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SchemaRegistryUrl = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SchemaRegistryUsername") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SchemaRegistryUsername"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SchemaRegistryUsername = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Kafka_Failover_SchemaRegistryApiKey") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_Failover_SchemaRegistryApiKey"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_Failover_SchemaRegistryApiKey = opchvalues(indexOpcValue)
                    End If
                End If


                If opcnameIndexes.ContainsKey("Kafka_SchemaSubjectName") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_SchemaSubjectName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_SchemaSubjectName = opchvalues(indexOpcValue)
                    End If
                End If

                ' OutputFormat, AvroSchema and AvroSchemaMap are plain copies.
                If opcnameIndexes.ContainsKey("OutputFormat") Then
                    indexOpcValue = CType(opcnameIndexes("OutputFormat"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.OutputFormat = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AvroSchema") Then
                    indexOpcValue = CType(opcnameIndexes("AvroSchema"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AvroSchema = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("AvroSchemaMap") Then
                    indexOpcValue = CType(opcnameIndexes("AvroSchemaMap"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AvroSchemaMap = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("BatchedMessages") Then
                    indexOpcValue = CType(opcnameIndexes("BatchedMessages"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.BatchedMessages = opchvalues(indexOpcValue)
                        ' The single "BatchedMessages" column fills both BatchedMessages and
                        ' Kafka_BatchedMessages, so the two get the same value.
                        fndRiver.Kafka_BatchedMessages = opchvalues(indexOpcValue)
                    End If
                End If
                ' A plain copy, independent of OutputFormat.
                If opcnameIndexes.ContainsKey("Kafka_ForceAvroBinary") Then
                    indexOpcValue = CType(opcnameIndexes("Kafka_ForceAvroBinary"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Kafka_ForceAvroBinary = opchvalues(indexOpcValue)
                    End If
                End If
                ' SNMP_Port and SNMP_TrapPort are separate keys.
                If opcnameIndexes.ContainsKey("SNMP_Port") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_Port"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_Port = opchvalues(indexOpcValue)
                    End If
                End If
                ' SNMP_Version does not decide which of the community or V3 columns are read, so
                ' every one that is present is copied.
                If opcnameIndexes.ContainsKey("SNMP_Version") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_Version"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_Version = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_ReadCommunity") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_ReadCommunity"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_ReadCommunity = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_WriteCommunity") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_WriteCommunity"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_WriteCommunity = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_V3User") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_V3User"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_V3User = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_V3AuthProtocol") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_V3AuthProtocol"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_V3AuthProtocol = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_V3AuthPassword") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_V3AuthPassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_V3AuthPassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_V3PrivProtocol") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_V3PrivProtocol"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_V3PrivProtocol = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_V3PrivPassword") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_V3PrivPassword"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_V3PrivPassword = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_V3ContextName") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_V3ContextName"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_V3ContextName = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_MaxOidsPerRequest") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_MaxOidsPerRequest"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_MaxOidsPerRequest = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_MaxRepetitions") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_MaxRepetitions"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_MaxRepetitions = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_Timeout") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_Timeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_Timeout = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_ReceiveTraps") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_ReceiveTraps"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_ReceiveTraps = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SNMP_TrapPort") Then
                    indexOpcValue = CType(opcnameIndexes("SNMP_TrapPort"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SNMP_TrapPort = opchvalues(indexOpcValue)
                    End If
                End If
                ' MaxTagsPerPublish is a plain copy.
                If opcnameIndexes.ContainsKey("MaxTagsPerPublish") Then
                    indexOpcValue = CType(opcnameIndexes("MaxTagsPerPublish"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.MaxTagsPerPublish = opchvalues(indexOpcValue)
                    End If
                End If
                ' Host here and Failover_Host below are separate keys.
                If opcnameIndexes.ContainsKey("Host") Then
                    indexOpcValue = CType(opcnameIndexes("Host"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Host = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("Failover_Host") Then
                    indexOpcValue = CType(opcnameIndexes("Failover_Host"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.Failover_Host = opchvalues(indexOpcValue)
                    End If
                End If
                ' SpBMode and the SCADA host columns are plain copies, read independently of each
                ' other.
                If opcnameIndexes.ContainsKey("SpBMode") Then
                    indexOpcValue = CType(opcnameIndexes("SpBMode"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SpBMode = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SpBSCADAHostMode") Then
                    indexOpcValue = CType(opcnameIndexes("SpBSCADAHostMode"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SpBSCADAHostMode = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SpBSCADAHostID") Then
                    indexOpcValue = CType(opcnameIndexes("SpBSCADAHostID"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SpBSCADAHostID = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SpBSubscribe") Then
                    indexOpcValue = CType(opcnameIndexes("SpBSubscribe"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SpBSubscribe = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SpBVersion") Then
                    indexOpcValue = CType(opcnameIndexes("SpBVersion"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SpBVersion = opchvalues(indexOpcValue)
                    End If
                End If
                If opcnameIndexes.ContainsKey("SpBReorderTimeout") Then
                    indexOpcValue = CType(opcnameIndexes("SpBReorderTimeout"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SpBReorderTimeout = opchvalues(indexOpcValue)
                    End If
                End If
                ' AddTagsAutomatically is separate from MTConnect_AddTagsAutomatically above.
                If opcnameIndexes.ContainsKey("AddTagsAutomatically") Then
                    indexOpcValue = CType(opcnameIndexes("AddTagsAutomatically"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.AddTagsAutomatically = opchvalues(indexOpcValue)
                    End If
                End If
                ' The four SpB filter blocks, together with Tags_To_Publish, are the only ones
                ' here that require an array shape.
                If opcnameIndexes.ContainsKey("SpBFilterGroups") Then
                    indexOpcValue = CType(opcnameIndexes("SpBFilterGroups"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        ' Cast to a String array rather than assigned as Object, so a value of any
                        ' other shape throws InvalidCastException here.
                        fndRiver.SpBFilterGroups = CType(opchvalues(indexOpcValue), String())
                    End If
                End If
                ' Uses the same String array cast as SpBFilterGroups.
                If opcnameIndexes.ContainsKey("SpBFilterEdgeNodes") Then
                    indexOpcValue = CType(opcnameIndexes("SpBFilterEdgeNodes"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SpBFilterEdgeNodes = CType(opchvalues(indexOpcValue), String())
                    End If
                End If
                ' Uses the same String array cast as SpBFilterGroups.
                If opcnameIndexes.ContainsKey("SpBFilterDevices") Then
                    indexOpcValue = CType(opcnameIndexes("SpBFilterDevices"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SpBFilterDevices = CType(opchvalues(indexOpcValue), String())
                    End If
                End If
                ' Uses the same String array cast as SpBFilterGroups.
                If opcnameIndexes.ContainsKey("SpBExcludeMetrics") Then
                    indexOpcValue = CType(opcnameIndexes("SpBExcludeMetrics"), Integer)
                    If opchvalues(indexOpcValue) IsNot Nothing Then
                        fndRiver.SpBExcludeMetrics = CType(opchvalues(indexOpcValue), String())
                    End If
                End If
                ' The oBIX properties are mapped by ReadoBIXFields using the same name index and
                ' row, under the same present-and-non-null rule.
                ReadoBIXFields(fndRiver, opcnameIndexes, opchvalues)

                ' Added after every block and ReadoBIXFields have run, so the list holds fully
                ' mapped drivers in row order.
                findrivers.Add(fndRiver)
            Next

            ' The list is returned even when it is empty.
            If GetAllDrivers Then
                ' The whole list is returned, and name is not used to filter it.
                Return New ObjectResult(findrivers)
            Else
                ' With GetAllDrivers False, reqFields True is exactly the case where getField was
                ' False, so this branch reads the template shape.
                If reqFields Then
                    ' A template request must produce a driver. An empty result is treated as a
                    ' transport failure.
                    If findrivers.Count = 0 Then Throw New RESTNetworkException
                    ' Only the first driver is returned, and the template shape yields a single
                    ' row.
                    Return New ObjectResult(findrivers(0))
                Else
                    ' The reply may carry more than one driver, so the requested one is picked by
                    ' exact, case-sensitive name. No match gives 404.
                    For Each drv As Messages.Driver In findrivers
                        ' The comparison is ordinal, so "pump1" does not match "Pump1".
                        If String.Equals(drv.Name, name, StringComparison.Ordinal) Then
                            ' Returns the first match. Later drivers with the same name are never
                            ' looked at.
                            Return New ObjectResult(drv)
                        End If
                    Next
                    ' No row carried the requested name, even though the reply reported Success.
                    Return New NotFoundResult
                End If
            End If
        Else
            ' The failure text is in element 1. The 404 phrase here is "Does Not Exist" with
            ' capitals, and the match is case-sensitive.
            Dim errmsg As String = CType(ret(1), String)
            ' Checked before the not-found phrase, so a message that contains both gives 401.
            If errmsg.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult
            ElseIf errmsg.Contains("Does Not Exist") Then
                ' The write methods look for lowercase "does not exist", while this read matches
                ' "Does Not Exist".
                Return New NotFoundResult
            Else
                ' Any other failure escapes as a plain Exception carrying the server's message.
                Throw New Exception(errmsg)
            End If
        End If
    End Function


    ''' <summary>
    ''' Maps the oBIX properties from one row onto d, using the name-to-index dictionary built in
    ''' GetDriverInterfaceProperties. Each property is set only when its name is present and its
    ''' value is non-null. localValues must be long enough for every index found.
    ''' </summary>
    Friend Shared Sub ReadoBIXFields(d As Messages.Driver, localNamesAndIndexes As Dictionary(Of String, Object), localValues() As Object)
        ' Shared by every block below, and each block assigns it before reading.
        Dim index As Integer
        ' oBIX_LobbyUrl and Failover_oBIX_LobbyUrl are separate keys read one after the other,
        ' with no fallback between them.
        If localNamesAndIndexes.ContainsKey("oBIX_LobbyUrl") Then
            ' Unboxes the stored index. The dictionary built in GetDriverInterfaceProperties
            ' stores only Integers, so this conversion matches what it holds.
            index = CType(localNamesAndIndexes("oBIX_LobbyUrl"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_LobbyUrl = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("Failover_oBIX_LobbyUrl") Then
            index = CType(localNamesAndIndexes("Failover_oBIX_LobbyUrl"), Integer)
            If localValues(index) IsNot Nothing Then
                d.Failover_oBIX_LobbyUrl = localValues(index)
            End If
        End If
        ' oBIX_Version, oBIX_Binding and oBIX_Encoding are copied as given, and nothing here
        ' checks that they fit together.
        If localNamesAndIndexes.ContainsKey("oBIX_Version") Then
            index = CType(localNamesAndIndexes("oBIX_Version"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_Version = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_Binding") Then
            index = CType(localNamesAndIndexes("oBIX_Binding"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_Binding = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_Encoding") Then
            index = CType(localNamesAndIndexes("oBIX_Encoding"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_Encoding = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_ReadMode") Then
            index = CType(localNamesAndIndexes("oBIX_ReadMode"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_ReadMode = localValues(index)
            End If
        End If
        ' oBIX_WatchLease and oBIX_MaxItemsPerRequest are plain copies with no range checks.
        If localNamesAndIndexes.ContainsKey("oBIX_WatchLease") Then
            index = CType(localNamesAndIndexes("oBIX_WatchLease"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_WatchLease = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_MaxItemsPerRequest") Then
            index = CType(localNamesAndIndexes("oBIX_MaxItemsPerRequest"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_MaxItemsPerRequest = localValues(index)
            End If
        End If
        ' oBIX_ImportAlarms does not gate the alarm columns that follow, so each is copied
        ' whenever present.
        If localNamesAndIndexes.ContainsKey("oBIX_ImportAlarms") Then
            index = CType(localNamesAndIndexes("oBIX_ImportAlarms"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_ImportAlarms = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_AlarmSubjectHref") Then
            index = CType(localNamesAndIndexes("oBIX_AlarmSubjectHref"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_AlarmSubjectHref = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_AlarmType") Then
            index = CType(localNamesAndIndexes("oBIX_AlarmType"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_AlarmType = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_AlarmGroupSource") Then
            index = CType(localNamesAndIndexes("oBIX_AlarmGroupSource"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_AlarmGroupSource = localValues(index)
            End If
        End If
        ' oBIX_AlarmGroup, oBIX_AlarmGroupChild and oBIX_AlarmGroupSource are three separate keys.
        If localNamesAndIndexes.ContainsKey("oBIX_AlarmGroup") Then
            index = CType(localNamesAndIndexes("oBIX_AlarmGroup"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_AlarmGroup = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_AlarmGroupChild") Then
            index = CType(localNamesAndIndexes("oBIX_AlarmGroupChild"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_AlarmGroupChild = localValues(index)
            End If
        End If
        ' The priority child and default priority columns are read independently, so either can be
        ' set alone.
        If localNamesAndIndexes.ContainsKey("oBIX_AlarmPriorityChild") Then
            index = CType(localNamesAndIndexes("oBIX_AlarmPriorityChild"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_AlarmPriorityChild = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_AlarmDefaultPriority") Then
            index = CType(localNamesAndIndexes("oBIX_AlarmDefaultPriority"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_AlarmDefaultPriority = localValues(index)
            End If
        End If
        If localNamesAndIndexes.ContainsKey("oBIX_AlarmAckRemote") Then
            index = CType(localNamesAndIndexes("oBIX_AlarmAckRemote"), Integer)
            If localValues(index) IsNot Nothing Then
                d.oBIX_AlarmAckRemote = localValues(index)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tests a schema registry connection with the given URL, user name and API key. Only an
    ''' authorisation failure becomes 401. Every other outcome, including a failed connection, comes
    ''' back as 200 with the status and message from the reply.
    ''' </summary>
    Public Shared Function TestSchemaRegistry(session As WebRESTSession, request As Messages.TestSchemaRegistryRequest, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        ' No call is made in this case. The status here is lowercase "error", unlike the "ERROR"
        ' used by the driver methods.
        If request Is Nothing OrElse String.IsNullOrWhiteSpace(request.Url) Then
            ' Return 200 with error in response for invalid input
            Return New OkObjectResult(New With {.status = "error", .message = "Schema Registry URL is required"})
        End If

        ' A String array reply, as in the write methods.
        Dim ret() As String
        ' The same test on networknode and ldc selects the local path.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' The local test passes the user name and CryptPassword together with the three
            ' request fields.
            ret = FENREVELDrivers.TestSchemaRegistryConnection(session.Username, session.CryptPassword, request.Url, request.Username, request.ApiKey)
        Else
            ' The remote test sends CryptPassword without the user name, after the same two
            ' leading arguments the other remote calls use.
            ret = GetLDCData("TestSchemaRegistryConnection", New Object() {1, "", session.CryptPassword,
                                                                           request.Url, request.Username, request.ApiKey}, networknode, ldc)
        End If

        ' An empty reply counts as a transport failure, the same as null.
        If ret Is Nothing OrElse ret.Length = 0 Then
            ' Thrown both for Nothing and for a zero-length reply, so the lines after it can read
            ' ret(0).
            Throw New RESTNetworkException
        End If

        ' A null status becomes "", so the body never carries a null status.
        Dim result As String = If(ret(0), "")
        ' With only one element, the message is "", so the check below still has a string to
        ' search.
        Dim message As String = If(ret.Length > 1, ret(1), "")

        ' Return 401 only for Invalid Security Access
        If message.Contains("Invalid Security Access") Then
            ' The search is an ordinal, case-sensitive Contains, so only this exact phrase gives
            ' 401. Everything else returns 200 with the reply's status text unchanged.
            Return New UnauthorizedResult
        End If

        ' Return 200 for all other cases (success or operational error)
        Return New OkObjectResult(New With {.status = result, .message = message})
    End Function

End Class

End Namespace
