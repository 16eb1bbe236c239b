' Provides the core logic behind REST endpoints for trend lists and for UDP broadcast and UDP
' receive settings, plus a date helper for a partial tags controller. Each method turns message
' objects into the positional arrays that the backend calls take, and turns the arrays those calls
' return back into responses. A trend list is stored in the WebRESTSession when created or
' updated, and every later read rebuilds its parallel tag arrays through getTrendData. The UDP
' getters and setters call the local backend when both networknode and ldc are blank and otherwise
' route through RESTServiceModule.GetLDCData. Backend results are judged by a leading "Success"
' string, and an error containing "Invalid Security Access" becomes a 401 result.
Imports System.IO
Imports System.Text
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen

    Partial Public Class TagsControllerCore

        ''' <summary>
        ''' Converts a boxed date to milliseconds since OASTime.dt1970 after moving it to UTC; for
        ''' example a UTC value one second after that base gives 1000. Values before the base give
        ''' 0, and Nothing or a value that is not a date gives Nothing, so callers must accept three
        ''' kinds of result.
        ''' </summary>
        Private Shared Function dateOrNull(ByVal localVal As Object) As Object
            ' returns null if date cannot be converted
            ' converts val to datetime, then to epoch milliseconds 
            If localVal Is Nothing Then Return Nothing

            Try
                If TypeOf (localVal) Is Date OrElse TypeOf (localVal) Is DateTime Then
                    Dim dt As DateTime = localVal
                    ' ToUniversalTime treats a DateTime whose Kind is Unspecified as local time,
                    ' so the millisecond count depends on the server time zone for such values.
                    Dim datetimeval As Double = dt.ToUniversalTime.Subtract(OASTime.dt1970).TotalMilliseconds
                    If datetimeval < 0 Then
                        ' not in valid range
                        Return 0
                    End If
                    Return datetimeval
                End If
            Catch ex As Exception
                ' do nothing, just return null
            End Try
            ' Reached for any non-date input and after any exception in the conversion, so the
            ' caller cannot tell these two cases apart.
            Return Nothing

        End Function

    End Class

    Public Class TrendListControllerCore

        ''' <summary>
        ''' The member name, not the number, is what reaches the backend, because getTrendData sends
        ''' it as a string through Enum.GetName; renaming a member changes the request.
        ''' </summary>
        Private Enum TrendAction
            RefreshAllData = 0
            HistoryRequest = 1
            NewData = 2
            HistoryData = 3
        End Enum

        ''' <summary>
        ''' Builds the arrays and time range from the stored trend list and makes one
        ''' GetWebTrendData call, returning its result array unchanged; GetTrendList later reads
        ''' positions 1, 2, 4, 5 and 6 of that array.
        ''' </summary>
        Private Shared Function getTrendData(ByVal session As WebRESTSession, ByVal trendlist As Messages.TrendList, ByVal action As TrendAction) As Object()

            ' populate tag lists
            Dim taglists As New List(Of String)
            ' Gets an entry only for trends with a non-blank history tag, so it can be shorter
            ' than taglists and need not line up with it by position.
            Dim histtags As New List(Of String)
            ' Always gets exactly one entry per trend, so it stays parallel to taglists.
            Dim histprocs As New List(Of String)

            ' Throws if trendlist.tags is Nothing; an empty list sends empty arrays.
            For Each t As Messages.Trend In trendlist.tags
                taglists.Add(t.tag)
                If Not String.IsNullOrWhiteSpace(t.historytag) Then
                    histtags.Add(t.historytag)
                End If
                If Not String.IsNullOrWhiteSpace(t.historyprocess) Then
                    ' For example, trends with history processes "max", blank and "min" give
                    ' {"max", "avg", "min"}.
                    histprocs.Add(t.historyprocess)
                Else
                    ' populate with avg if not specified
                    histprocs.Add("avg")
                End If
            Next

            ' populate times
            Dim firsttime As DateTime = DateTime.Now
            ' Both ends of the range stay at the current local time unless the list is a history
            ' list and the matching epoch value is above zero.
            Dim lasttime As DateTime = DateTime.Now
            If trendlist.history Then
                If trendlist.firsttime > 0 Then
                    ' convert from unix epoch to date time and check if UTC
                    firsttime = OASTime.dt1970.AddMilliseconds(trendlist.firsttime)
                    If ModuleCommon.TimeStampIsUTC = False Then
                        firsttime = firsttime.ToLocalTime
                    End If
                End If
                If trendlist.lasttime > 0 Then
                    ' convert from unix epoch to date time and check if UTC
                    lasttime = OASTime.dt1970.AddMilliseconds(trendlist.lasttime)
                    If ModuleCommon.TimeStampIsUTC = False Then
                        lasttime = lasttime.ToLocalTime
                    End If
                End If
            End If
            ' populate other properties
            Dim rw As Boolean = False ' do not include read/write tags
            ' Gives "RefreshAllData", "HistoryRequest", "NewData" or "HistoryData" for the four
            ' enum members.
            Dim actionstr As String = [Enum].GetName(GetType(TrendAction), action)
            ' retrieve data 
            Dim rtn As Object() = OASWebComm.GetWebTrendData(session.Username, session.CryptPWforLocal, actionstr, trendlist.id, trendlist.samplerate, trendlist.timeframe, _
                                                taglists.ToArray, histtags.ToArray, firsttime, lasttime, rw, histprocs.ToArray, False, True, False)

            ' The result is Nothing or whatever array the backend produced; no status check
            ' happens here.
            Return rtn
        End Function

        ''' <summary>
        ''' Registers the list in the session and then makes a priming backend call whose result is
        ''' discarded, so a failing backend call can still leave the list stored in the session.
        ''' </summary>
        Public Shared Function CreateTrendList(ByVal session As WebRESTSession,
                                      ByVal trendlist As Messages.TrendList) As Response


            ' create the new trendlist
            Dim id As String = session.AddTrendList(trendlist)

            ' create get request to intialize
            Dim trendact As TrendAction = IIf(trendlist.history, TrendAction.HistoryRequest, TrendAction.RefreshAllData)
            ' History lists are primed with HistoryRequest and live lists with RefreshAllData;
            ' GetTrendList later asks for HistoryData or NewData for the same id.
            getTrendData(session, trendlist, trendact)

            ' The response carries the id that the session assigned, which the client must keep
            ' for later get, update and delete calls.
            Dim rtn As New Response
            rtn.status = "OK"
            rtn.data = New CRUDData
            rtn.data.id = id
            rtn.messages = New List(Of String)({"CREATE COMPLETE"})
            Return rtn

        End Function

        Public Shared Function UpdateTrendList(ByVal session As WebRESTSession,
                                      ByVal trendlist As Messages.TrendList) As Response

            ' Returns Nothing when the id is unknown. The remove and add keep the same id, and the
            ' refresh below issues a history request for a history trend.
            If session.GetTrendList(trendlist.id) Is Nothing Then
                ' not found
                Return Nothing
            End If

            ' remove and add
            session.RemoveTrendList(trendlist.id)
            ' Re-adding under the caller's id keeps the same key, so clients holding the id see
            ' the new settings on their next read.
            session.AddTrendList(trendlist.id, trendlist)

            ' create get request to intialize
            getTrendData(session, trendlist, If(trendlist.history, TrendAction.HistoryRequest, TrendAction.RefreshAllData))

            Dim rtn As New Response
            rtn.status = "OK"
            rtn.data = New CRUDData
            ' ToString is applied to trendlist.id here, while CreateTrendList returns the
            ' session's string id directly.
            rtn.data.id = trendlist.id.ToString
            rtn.messages = New List(Of String)({"UPDATE COMPLETE"})
            Return rtn

        End Function

        ''' <summary>
        ''' Returns Nothing for a missing session, a blank id or an unknown id, so the caller must
        ''' map Nothing to a not-found result; backend errors surface as an ApplicationException
        ''' instead.
        ''' </summary>
        Public Shared Function GetTrendList(ByVal session As WebRESTSession,
                                      ByVal id As String) As Messages.TrendData
            ' returns data for trend list
            ' default will return "new" data if historical not specified
            ' if historical date times are specified, will return historical data

            ' check the parameters
            If session Is Nothing OrElse String.IsNullOrWhiteSpace(id) Then
                Return Nothing
            End If

            Dim trendlist As Messages.TrendList = session.GetTrendList(id)

            If trendlist Is Nothing Then
                Return Nothing
            End If

            ' History lists read back HistoryData and live lists read NewData, pairing with the
            ' request that CreateTrendList or UpdateTrendList sent.
            Dim trendact As TrendAction = If(trendlist.history, TrendAction.HistoryData, TrendAction.NewData)
            Dim rtn As Object() = getTrendData(session, trendlist, trendact)

            ' turn result into trendata
            Dim trenddata As New Messages.TrendData
            trenddata.id = trendlist.id

            ' return the values in the trendlist
            If trendlist.history Then
                ' Only history lists get their flag and times copied here; firsttime and lasttime
                ' are then set again from the backend result below.
                trenddata.history = trendlist.history
                trenddata.firsttime = trendlist.firsttime
                trenddata.lasttime = trendlist.lasttime
            End If

            ' process result
            Dim stat As String = rtn(5)
            If stat <> "Success" AndAlso stat <> "History data not yet available." Then
                ' handle exception
                Throw New ApplicationException(stat)
            End If

            ' Positions 1 and 2 hold epoch milliseconds as Double; Nothing or any negative value
            ' both become -1, so -1 is the only "no time" marker clients see.
            trenddata.firsttime = If(rtn(1) Is Nothing, -1, DirectCast(rtn(1), Double))
            If trenddata.firsttime < 0 Then trenddata.firsttime = -1
            trenddata.lasttime = If(rtn(2) Is Nothing, -1, DirectCast(rtn(2), Double))
            If trenddata.lasttime < 0 Then trenddata.lasttime = -1

            If rtn(4) Is Nothing Then
                trenddata.data = Nothing
            Else
                ' Position 4 holds the data, with element 0 used below for the count.
                trenddata.data = rtn(4)
            End If

            ' make sure non null for response and number of rows is greater than 0
            trenddata.count = If(trenddata.data Is Nothing, 0, trenddata.data(0).Count)
            ' With no rows, data and datatimes are both cleared so the client gets Nothing rather
            ' than empty arrays.
            If trenddata.count < 1 Then
                trenddata.data = Nothing
                trenddata.datatimes = Nothing
            ElseIf rtn.GetLength(0) > 6 AndAlso trendlist.includetimes Then
                ' get data times if requested
                If rtn(6) Is Nothing Then
                    trenddata.datatimes = Nothing
                Else
                    trenddata.datatimes = rtn(6)
                End If
            End If

            ' return the trended data
            Return trenddata
        End Function

        ''' <summary>
        ''' Returns Nothing for an unknown id so the caller can answer not found; no backend call is
        ''' made.
        ''' </summary>
        Public Shared Function DeleteTrendList(ByVal session As WebRESTSession,
                                      ByVal id As String) As Response

            If session.GetTrendList(id) Is Nothing Then
                Return Nothing
            End If

            session.RemoveTrendList(id)

            Dim rtn As New Response
            rtn.status = "OK"
            rtn.data = New CRUDData
            rtn.data.id = id
            rtn.messages = New List(Of String)({"DELETE COMPLETE"})
            Return rtn
        End Function


    End Class

    Public Class UDPBroadcastControllerCore
        ''' <summary>
        ''' Failures split three ways: a missing body gives an ERROR response, a Nothing backend
        ''' result throws RESTNetworkException, and a security error gives a 401 result.
        ''' </summary>
        Public Shared Function UpdateUDPBroadcast(ByVal session As WebRESTSession, ByVal udpbroadast As Messages.UDPBroadcast, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As Microsoft.AspNetCore.Mvc.IActionResult

            ' An undefined body is answered as a normal response with status ERROR instead of an
            ' exception.
            If udpbroadast Is Nothing Then
                Dim rtn0 As New Response
                rtn0.status = "ERROR"
                rtn0.messages = New List(Of String)({"UDPBROADCAST NOT DEFINED"})
                Return New ObjectResult(rtn0)
            End If

            ' call setter
            Dim res As String()
            ' GetNamesAndValues is expected to return a two-element array holding parallel
            ' property names and values, which the setter takes as separate arguments.
            Dim rtn1 As Object() = udpbroadast.GetNamesAndValues()
            Dim proparr As String() = rtn1(0)
            Dim valarr As Object() = rtn1(1)

            ' The local setter runs only when both networknode and ldc are blank; if either is
            ' given, the call goes through GetLDCData under the setter's name.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                res = OASUDPBroadcast.SecureSetUDPBroadcastProperties(session.Username, session.CryptPassword, proparr, valarr)
            Else
                ' The positional argument list here has to match the remote setter's parameters,
                ' with the encrypted password third and the name and value arrays last.
                res = RESTServiceModule.GetLDCData("SecureSetUDPBroadcastProperties", New Object() {1, "", session.CryptPassword, proparr, valarr}, networknode, ldc)
            End If

            ' successful return
            Dim rtn As New Response
            ' The OK status is set first and overwritten below only when the backend reports a
            ' failure.
            rtn.status = "OK"
            rtn.messages = New List(Of String)({"UPDATE COMPLETE"})
            If res Is Nothing Then
                Throw New RESTNetworkException
            ElseIf res(0) <> "Success" Then
                ' retrieve error
                Dim errval As String = res(1)
                ' The security check is a substring test on the error text, so any message
                ' containing that phrase becomes a 401 result.
                If errval.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                rtn.status = "ERROR"
                rtn.messages = New List(Of String)({errval})
            End If

            ' return the response
            Return New ObjectResult(rtn)
        End Function

        ''' <summary>
        ''' Reads the settings either locally or remotely and copies each known property by name
        ''' into a UDPBroadcast; properties the backend leaves out or returns as Nothing keep the
        ''' message object's defaults.
        ''' </summary>
        Public Shared Function GetUDPBroadcast(ByVal return_defaults As Boolean, ByVal session As WebRESTSession, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As Microsoft.AspNetCore.Mvc.IActionResult

            Dim username As String = session.Username
            Dim crypt_passwd As String = session.CryptPassword
            ' call getter
            Dim rtn As Object()
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                rtn = OASUDPBroadcast.SecureGetUDPBroadcastProperties(username, crypt_passwd,
                                                        1, return_defaults, False)

            Else
                rtn = RESTServiceModule.GetLDCData("SecureGetUDPBroadcastProperties", New Object() {1, "", crypt_passwd, 1, return_defaults}, networknode, ldc)
            End If
            If rtn Is Nothing Then Throw New RESTNetworkException
            ' Position 0 holds the status; on success position 1 holds property names and position
            ' 2 the matching values.
            If CStr(rtn(0)) <> "Success" Then
                ' so far failure is due to password so return unauthorized
                Dim errString As String = CStr(rtn(1))
                If errString.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                ' Any non-security failure is thrown as a general exception carrying the backend's
                ' message.
                Throw New System.Exception(errString)
            End If

            Dim rtnprop As String() = rtn(1)
            Dim rtnval As Object() = rtn(2)
            Dim propdict As New System.Collections.Generic.Dictionary(Of String, Object)
            For i = 0 To rtnprop.GetLength(0) - 1
                ' Maps each property name to its index in the value array; blank names are skipped
                ' and for duplicates the first index wins, so a later duplicate value is ignored.
                If rtnprop(i) <> "" AndAlso Not propdict.ContainsKey(rtnprop(i)) Then propdict.Add(rtnprop(i), i)
            Next
            ' Im sure there is a simpler way to do this but I cant figure it out right now
            Dim udpbroadcast As New Messages.UDPBroadcast
            Dim indx As Integer
            If propdict.ContainsKey("EnableUDPBroadcast") Then
                indx = propdict("EnableUDPBroadcast")
                If Not rtnval(indx) Is Nothing Then
                    udpbroadcast.EnableUDPBroadcast = rtnval(indx)
                End If
            End If
            If propdict.ContainsKey("UDPBroadcastRate") Then
                indx = propdict("UDPBroadcastRate")
                If Not rtnval(indx) Is Nothing Then
                    udpbroadcast.UDPBroadcastRate = rtnval(indx)
                End If
            End If
            If propdict.ContainsKey("BindToNetworkAdapter") Then
                indx = propdict("BindToNetworkAdapter")
                If Not rtnval(indx) Is Nothing Then
                    udpbroadcast.BindToNetworkAdapter = rtnval(indx)
                End If
            End If
            If propdict.ContainsKey("NetworkAdapterIPAddress") Then
                indx = propdict("NetworkAdapterIPAddress")
                If Not rtnval(indx) Is Nothing Then
                    udpbroadcast.NetworkAdapterIPAddress = rtnval(indx)
                End If
            End If

            If propdict.ContainsKey("ClientIPsAndPorts") Then
                indx = propdict("ClientIPsAndPorts")

                If Not rtnval(indx) Is Nothing Then
                    ' The value is a two-element array of parallel IP address strings and integer
                    ' ports; the loop length comes from the address array, so the ports array must
                    ' be at least as long.
                    Dim ipports As Object() = rtnval(indx)
                    Dim ipaddresses As String() = ipports(0)
                    Dim ports As Integer() = ipports(1)
                    Dim addrlist As New List(Of Messages.IPAddressAndPort)
                    For i = 0 To ipaddresses.GetLength(0) - 1
                        Dim addrs As New Messages.IPAddressAndPort
                        addrs.IP_Address = ipaddresses(i)
                        ' For example addresses {"a", "b"} with ports {1, 2} give two entries, a
                        ' with 1 and b with 2.
                        addrs.Port_Number = ports(i)
                        addrlist.Add(addrs)
                    Next
                    udpbroadcast.ClientIPsAndPorts = addrlist
                Else
                    ' set to default
                    If return_defaults Then
                        ' A Nothing value with return_defaults set yields a one-entry list;
                        ' without return_defaults the property is left unset.
                        Dim addrlist As New List(Of Messages.IPAddressAndPort)
                        Dim addrs As New Messages.IPAddressAndPort
                        addrs.IP_Address = "111.111.111.111"
                        addrs.Port_Number = 50001
                        addrlist.Add(addrs)
                        udpbroadcast.ClientIPsAndPorts = addrlist
                    End If
                End If
            End If

            If propdict.ContainsKey("UDPSendAllTags") Then
                indx = propdict("UDPSendAllTags")
                If Not rtnval(indx) Is Nothing Then
                    udpbroadcast.UDPSendAllTags = rtnval(indx)
                End If
            End If
            If propdict.ContainsKey("UDPTagsToSend") Then
                indx = propdict("UDPTagsToSend")
                If Not rtnval(indx) Is Nothing Then
                    udpbroadcast.UDPTagsToSend = rtnval(indx)
                End If
            End If

            ' return udpbroadcast structure
            Return New ObjectResult(udpbroadcast)

        End Function

        ''' <summary>
        ''' Requires the user to pass the "AddUDPBroadcastIPAddress" check and throws
        ''' UnauthorizedAccessException otherwise, unlike the import, which returns a 401 result.
        ''' </summary>
        Public Shared Function ExportCSVUDPBroadcast(session As WebRESTSession) As String
            ' session is base for a user login

            ' check for valid user
            Dim message As String = ""
            If Not OASUsers.ValidUserID(session.Username, session.CryptPassword, "AddUDPBroadcastIPAddress", message, False) Then
                Throw New UnauthorizedAccessException
            End If

            ' create a csv with IP address and port number
            Dim eststr As New StringBuilder
            ' The header line is always written, so when there is no broadcast object or no
            ' addresses the output is just the header.
            eststr.AppendLine(OASUDPBroadcast.localUDPBroadcastCSVHeaderString())
            If OASUDPBroadcast.m_UDPBroadcast IsNot Nothing Then
                Dim ipaddrs = OASUDPBroadcast.m_UDPBroadcast.CSVExportIPAddresses
                If ipaddrs IsNot Nothing Then
                    For Each ipaddr In ipaddrs
                        ' Entries equal to "Success" are status markers from the export call and
                        ' are left out of the CSV.
                        If ipaddr <> "Success" Then
                            eststr.AppendLine(ipaddr)
                        End If
                    Next
                End If
            End If
            Return eststr.ToString
        End Function

        ''' <summary>
        ''' Requires the same permission check as the export, then passes every non-empty line of
        ''' the request body, header line included, to the broadcast object's import.
        ''' </summary>
        Public Shared Function ImportCSVUDPBroadcast(session As WebRESTSession, body As Stream) As Microsoft.AspNetCore.Mvc.IActionResult
            ' session is base for a user login

            ' check for valid user
            Dim message As String = ""
            If Not OASUsers.ValidUserID(session.Username, session.CryptPassword, "AddUDPBroadcastIPAddress", message, False) Then
                Return New UnauthorizedResult
            End If

            ' Without a broadcast object there is nothing to import into, which is reported as a
            ' network failure.
            If OASUDPBroadcast.m_UDPBroadcast Is Nothing Then
                Throw New RESTNetworkException
            End If

            ' now perform CSV import
            Dim sr As New System.IO.StreamReader(body)
            Dim csvtext As String = sr.ReadToEnd()
            ' Closing the reader also closes the request body stream, so the body cannot be read
            ' again afterwards.
            sr.Close()
            ' split by line feed and remove empty entries
            Dim header = csvtext.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            ' allow for multiple return code access
            ' localize to udpbroadcast
            Return CSVImportResult(OASUDPBroadcast.m_UDPBroadcast.CSVImportIPAddresses(header))

        End Function

        ''' <summary>
        ''' Element 0 is the status; on success every later element is returned as a warning, so
        ''' {"Success", "w1", "w2"} gives an OK response with messages w1 and w2.
        ''' </summary>
        Friend Shared Function CSVImportResult(res As String()) As Microsoft.AspNetCore.Mvc.IActionResult
            If res Is Nothing OrElse res.Length < 1 Then
                ' A Nothing or empty result is treated as a failed backend call.
                Throw New RESTNetworkException
            End If
            If res(0) <> "Success" Then
                ' A failure with no second element is reported as "Import failed".
                Dim errstr As String = If(res.Length > 1, res(1), "Import failed")
                If errstr.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                Dim rtn0 As New Response
                rtn0.status = "ERROR"
                rtn0.messages = New List(Of String)({errstr})
                Return New ObjectResult(rtn0)
            End If
            ' return all warnings
            Dim warnings As New List(Of String)
            For i = 1 To res.Length - 1
                warnings.Add(res(i))
            Next
            ' imported without error so return OK status with messages
            Return New ObjectResult(New Response With {.status = "OK", .messages = warnings})
        End Function

    End Class


    Public Class UDPReceiveControllerCore
        ''' <summary>
        ''' Mirrors UpdateUDPBroadcast for UDP receive settings, with the same local or remote
        ''' routing and the same three-way failure handling.
        ''' </summary>
        Public Shared Function UpdateUDPReceive(ByVal session As WebRESTSession, ByVal udpbroadast As Messages.UDPReceive, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As Microsoft.AspNetCore.Mvc.IActionResult

            If udpbroadast Is Nothing Then
                Dim rtn0 As New Response
                rtn0.status = "ERROR"
                rtn0.messages = New List(Of String)({"UDPReceive NOT DEFINED"})
                Return New ObjectResult(rtn0)
            End If

            ' call setter
            Dim res As String()
            Dim rtn1 As Object() = udpbroadast.GetNamesAndValues()
            Dim proparr As String() = rtn1(0)
            Dim valarr As Object() = rtn1(1)

            ' Both networknode and ldc must be blank for the local setter; otherwise GetLDCData is
            ' called under the setter's name with the password and the two arrays.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                res = OASUDPReceive.SecureSetUDPReceiveProperties(session.Username, session.CryptPassword, proparr, valarr)
            Else
                res = RESTServiceModule.GetLDCData("SecureSetUDPReceiveProperties", New Object() {1, "", session.CryptPassword, proparr, valarr}, networknode, ldc)
            End If

            ' successful return
            Dim rtn As New Response
            rtn.status = "OK"
            rtn.messages = New List(Of String)({"UPDATE COMPLETE"})
            If res Is Nothing Then
                Throw New RESTNetworkException
            ElseIf res(0) <> "Success" Then
                ' retrieve error
                Dim errval As String = res(1)
                ' A security error becomes a 401 result; other errors return status ERROR with the
                ' backend text.
                If errval.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                rtn.status = "ERROR"
                rtn.messages = New List(Of String)({errval})
            End If

            ' return the response
            Return New ObjectResult(rtn)
        End Function

        ''' <summary>
        ''' Mirrors GetUDPBroadcast for UDP receive settings, reading the status from position 0 and
        ''' parallel names and values from positions 1 and 2.
        ''' </summary>
        Public Shared Function GetUDPReceive(ByVal return_defaults As Boolean, ByVal session As WebRESTSession, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As Microsoft.AspNetCore.Mvc.IActionResult

            Dim username As String = session.Username
            Dim crypt_passwd As String = session.CryptPassword
            ' call getter
            Dim rtn As Object()
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                rtn = OASUDPReceive.SecureGetUDPReceiveProperties(username, crypt_passwd,
                                                        1, return_defaults, False)

            Else
                rtn = RESTServiceModule.GetLDCData("SecureGetUDPReceiveProperties", New Object() {1, "", crypt_passwd, 1, return_defaults}, networknode, ldc)
            End If
            If rtn Is Nothing Then Throw New RESTNetworkException
            If CStr(rtn(0)) <> "Success" Then
                ' so far failure is due to password so return unauthorized
                Dim errString As String = CStr(rtn(1))
                If errString.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                Throw New System.Exception(errString)
            End If

            Dim rtnprop As String() = rtn(1)
            Dim rtnval As Object() = rtn(2)
            Dim propdict As New System.Collections.Generic.Dictionary(Of String, Object)
            For i = 0 To rtnprop.GetLength(0) - 1
                ' Blank names are skipped and the first index wins for duplicate names.
                If rtnprop(i) <> "" AndAlso Not propdict.ContainsKey(rtnprop(i)) Then propdict.Add(rtnprop(i), i)
            Next
            ' Im sure there is a simpler way to do this but I cant figure it out right now
            Dim udpreceive As New Messages.UDPReceive
            Dim indx As Integer
            If propdict.ContainsKey("EnableUDPReceive") Then
                indx = propdict("EnableUDPReceive")
                If Not rtnval(indx) Is Nothing Then
                    udpreceive.EnableUDPReceive = rtnval(indx)
                End If
            End If
            If propdict.ContainsKey("WatchdogRate") Then
                indx = propdict("WatchdogRate")
                If Not rtnval(indx) Is Nothing Then
                    udpreceive.WatchdogRate = rtnval(indx)
                End If
            End If
            If propdict.ContainsKey("PortNumbers") Then
                indx = propdict("PortNumbers")

                If Not rtnval(indx) Is Nothing Then
                    ' A Nothing value always becomes an empty array whether or not return_defaults
                    ' is set, so present-but-empty ports are sent as an empty list rather than
                    ' null.
                    udpreceive.PortNumbers = rtnval(indx)
                Else
                    ' set to default
                    udpreceive.PortNumbers = {}
                End If
            End If

            ' return udpreceive structure
            Return New ObjectResult(udpreceive)

        End Function

        ''' <summary>
        ''' Uses the same "AddUDPBroadcastIPAddress" permission as the broadcast export and throws
        ''' UnauthorizedAccessException when it fails.
        ''' </summary>
        Public Shared Function ExportCSVUDPReceive(session As WebRESTSession) As String
            ' session is base for a user login

            ' check for valid user
            Dim message As String = ""
            If Not OASUsers.ValidUserID(session.Username, session.CryptPassword, "AddUDPBroadcastIPAddress", message, False) Then
                Throw New UnauthorizedAccessException
            End If

            ' create a csv with port numbers
            Dim eststr As New StringBuilder
            ' The header is always written, so with no receive object or no port numbers the
            ' output is the header alone.
            eststr.AppendLine(OASUDPReceive.localUDPReceiveCSVHeaderString())
            If OASUDPReceive.m_UDPReceive IsNot Nothing Then
                Dim portnumbers = OASUDPReceive.m_UDPReceive.CSVExportPortNumbers
                If portnumbers IsNot Nothing Then
                    For Each portnumber In portnumbers
                        ' "Success" entries are status markers and are skipped.
                        If portnumber <> "Success" Then
                            eststr.AppendLine(portnumber)
                        End If
                    Next
                End If
            End If
            Return eststr.ToString
        End Function

        ''' <summary>
        ''' Runs the permission check and a receive-object check, then passes each non-empty body
        ''' line to CSVImportPortNumbers and shapes the result with the shared CSVImportResult.
        ''' </summary>
        Public Shared Function ImportCSVUDPReceive(session As WebRESTSession, body As Stream) As Microsoft.AspNetCore.Mvc.IActionResult
            ' session is base for a user login

            ' check for valid user
            Dim message As String = ""
            If Not OASUsers.ValidUserID(session.Username, session.CryptPassword, "AddUDPBroadcastIPAddress", message, False) Then
                Return New UnauthorizedResult
            End If

            ' A missing receive object is reported as a network failure before the body is read.
            If OASUDPReceive.m_UDPReceive Is Nothing Then
                Throw New RESTNetworkException
            End If

            ' now perform CSV import
            Dim sr As New System.IO.StreamReader(body)
            Dim csvtext As String = sr.ReadToEnd()
            ' The body stream is closed along with the reader.
            sr.Close()
            ' split by line feed and remove empty entries
            Dim header = csvtext.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            ' allow for multiple return code access
            Return UDPBroadcastControllerCore.CSVImportResult(OASUDPReceive.m_UDPReceive.CSVImportPortNumbers(header))

        End Function

    End Class

End Namespace
