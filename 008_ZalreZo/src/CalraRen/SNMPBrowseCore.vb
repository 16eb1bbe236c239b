' Turns SNMP browse, MIB, discovery and tag-plan operations into HTTP results. Each one runs in
' this process when both networknode and ldc are blank. Otherwise it is sent by command name
' through RESTServiceModule.GetLDCData. Every backend returns an Object array whose element 0 is
' "Success" or an error, and later elements carry flattened string arrays. Those arrays are cut
' into fixed-width records using field-count constants. Walk does its own dispatch and error
' mapping, while Mibs, Discover and TagPlan share Run, which also maps failures to a 401 or an
' ERROR Response.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen

Public Class SNMPBrowseCore

    Public Shared Function Walk(drivername As String, root As String, max As Integer, session As WebRESTSession,
            Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        ' The backend reads the arguments by position: a leading 1, the driver name, the root OID
        ' (null becomes "") and the row limit.
        Dim params(3) As Object
        params(0) = 1
        params(1) = drivername
        params(2) = If(root, "")
        params(3) = max

        Dim ret() As Object
        ' A local call happens only when both routing targets are blank. Naming either one sends
        ' the request remotely, wrapped with the credentials in a four-element array.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ret = CType(OASSNMP.SecureSNMPBrowse(session.Username, session.CryptPassword, params, False, False), Object())
        Else
            ret = RESTServiceModule.GetLDCData("SNMPBrowse", {1, session.Username, session.CryptPassword, params}, networknode, ldc)
        End If
        If ret Is Nothing Then Throw New RESTNetworkException

        ' On failure, element 1 holds the error text. A text containing "Invalid Security Access"
        ' gives a 401; anything else gives a Response with status "ERROR".
        If CStr(ret(0)) <> "Success" Then
            Dim es As String = CStr(ret(1))
            If es.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
            Dim fail As Response = New Response
            fail.status = "ERROR"
            fail.messages = New List(Of String) From {es}
            Return New ObjectResult(fail)
        End If

        Dim result As New SNMPBrowseResult
        Dim flat() As String = CType(ret(1), String())
        ' The loop steps one whole row at a time. For n full rows it visits 0, RowFields, ... up
        ' to (n-1)*RowFields. A trailing partial row starts past Length - RowFields and is
        ' skipped. An empty array runs no iterations. Seven fields are read per row, at offsets 0
        ' to 6.
        For i As Integer = 0 To flat.Length - OASSNMP.RowFields Step OASSNMP.RowFields
            Dim item As New SNMPBrowseItem
            item.Oid = flat(i)
            item.ObjectOid = flat(i + 1)
            item.Module = flat(i + 2)
            item.Name = flat(i + 3)
            item.Instance = flat(i + 4)
            item.SnmpType = flat(i + 5)
            item.Value = flat(i + 6)
            result.Items.Add(item)
        Next i
        ' Element 2 holds the object metadata, flattened six fields per object with a stride of
        ' ObjectFields, using the same partial-row rule.
        Dim flatObj() As String = CType(ret(2), String())
        For i As Integer = 0 To flatObj.Length - OASSNMP.ObjectFields Step OASSNMP.ObjectFields
            Dim obj As New SNMPBrowseObject
            obj.Oid = flatObj(i)
            obj.Kind = flatObj(i + 1)
            obj.Access = flatObj(i + 2)
            obj.Units = flatObj(i + 3)
            obj.Enums = flatObj(i + 4)
            obj.Description = flatObj(i + 5)
            result.Objects.Add(obj)
        Next i
        ' Element 3 tells whether the walk stopped at the row limit. Element 4 is a free-text
        ' message.
        result.Truncated = CBool(ret(3))
        result.Message = CStr(ret(4))
        Return New ObjectResult(result)
    End Function

    ' Runs an SNMP command here, or on the given network node or LDC.
    Private Shared Function Run(command As String, values() As Object, session As WebRESTSession,
            networknode As String, ldc As String, ByRef failure As IActionResult) As Object()
        ' Callers must check the return value. Nothing means failure is already set to the result
        ' to return, and a non-null array means failure stays Nothing.
        failure = Nothing
        Dim ret() As Object
        ' Any command other than SNMPDiscover or SNMPMibs runs the local tag-plan routine. On the
        ' remote path the command string itself picks the remote operation.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            If command = "SNMPDiscover" Then
                ret = CType(SNMPDiscovery.SecureSNMPDiscover(session.Username, session.CryptPassword, values, False, False), Object())
            ElseIf command = "SNMPMibs" Then
                ret = CType(SNMPMibImport.SecureSNMPMibs(session.Username, session.CryptPassword, values, False, False), Object())
            Else
                ret = CType(SNMPDiscovery.SecureSNMPTagPlan(session.Username, session.CryptPassword, values, False, False), Object())
            End If
        Else
            ret = RESTServiceModule.GetLDCData(command, {1, session.Username, session.CryptPassword, values}, networknode, ldc)
        End If
        If ret Is Nothing Then Throw New RESTNetworkException
        If CStr(ret(0)) <> "Success" Then
            Dim es As String = CStr(ret(1))
            If es.Contains("Invalid Security Access") Then
                failure = New UnauthorizedResult()
            Else
                Dim fail As Response = New Response
                fail.status = "ERROR"
                fail.messages = New List(Of String) From {es}
                failure = New ObjectResult(fail)
            End If
            ' Returning Nothing rather than throwing lets each caller hand back failure directly.
            Return Nothing
        End If
        Return ret
    End Function

    Public Shared Function Mibs(action As String, session As WebRESTSession,
            Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        Dim failure As IActionResult = Nothing
        ' Layout on success: 1 is the MIB folder, 2 is the flattened file report, 3 and 4 are the
        ' built-in and imported counts, 5 is a note and 6 is the load time.
        Dim ret() As Object = Run("SNMPMibs", {1, action}, session, networknode, ldc, failure)
        If ret Is Nothing Then Return failure
        Dim result As New SNMPMibsResult With {.Folder = CStr(ret(1)),
                                               .BuiltIn = CInt(ret(3)),
                                               .Imported = CInt(ret(4)),
                                               .Note = CStr(ret(5)),
                                               .LoadedAt = CStr(ret(6))}
        Dim flat() As String = CType(ret(2), String())
        ' Problems arrive joined by " | ". For example, "bad syntax | unknown import" splits into
        ' two entries, while an empty field gives an empty list because empty entries are removed.
        For i As Integer = 0 To flat.Length - SNMPMibImport.ReportFields Step SNMPMibImport.ReportFields
            result.Files.Add(New SNMPMibFile With {.File = flat(i),
                                                   .Modules = flat(i + 1),
                                                   .Added = CInt(flat(i + 2)),
                                                   .AlreadyKnown = CInt(flat(i + 3)),
                                                   .Problems = flat(i + 4).Split(New String() {" | "}, StringSplitOptions.RemoveEmptyEntries).ToList})
        Next
        Return New ObjectResult(result)
    End Function

    ''' <summary>
    ''' Probes a subnet for live SNMP agents, or suggests a range to probe.
    ''' </summary>
    Public Shared Function Discover(request As SNMPDiscoverRequest, session As WebRESTSession,
            Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        ' A null body is treated as a request with every field at its default, so the call below
        ' never dereferences null.
        If request Is Nothing Then request = New SNMPDiscoverRequest
        ' Order matters, because the backend reads these values by position. Null strings become
        ' "", Mode defaults to "v2c", and TimeoutMs and Port are passed unchanged.
        Dim values() As Object = {1, If(request.Range, ""), If(request.Mode, "v2c"),
                                  If(request.Communities, ""), If(request.V3User, ""),
                                  If(request.V3AuthProtocol, ""), If(request.V3AuthPassword, ""),
                                  If(request.V3PrivProtocol, ""), If(request.V3PrivPassword, ""),
                                  request.TimeoutMs, request.Port}
        Dim failure As IActionResult = Nothing
        Dim ret() As Object = Run("SNMPDiscover", values, session, networknode, ldc, failure)
        If ret Is Nothing Then Return failure
        Dim result As New SNMPDiscoverResult
        Dim flat() As String = CType(ret(1), String())
        ' Each device takes eleven consecutive strings, with a stride of
        ' SNMPDiscovery.DeviceFields.
        For i As Integer = 0 To flat.Length - SNMPDiscovery.DeviceFields Step SNMPDiscovery.DeviceFields
            result.Devices.Add(New SNMPDiscoveredDevice With {.Ip = flat(i), .Version = flat(i + 1),
                                                              .Credential = flat(i + 2), .SysName = flat(i + 3),
                                                              .SysDescr = flat(i + 4), .SysObjectId = flat(i + 5),
                                                              .Vendor = flat(i + 6), .UpTime = flat(i + 7),
                                                              .Interfaces = flat(i + 8), .ExistingDriver = flat(i + 9),
                                                              .Note = flat(i + 10)})
        Next
        ' Element 2 holds suggested ranges, 3 the number of addresses scanned and 4 a message.
        result.Suggestions.AddRange(CType(ret(2), String()))
        result.Scanned = CInt(ret(3))
        result.Message = CStr(ret(4))
        Return New ObjectResult(result)
    End Function

    Public Shared Function TagPlan(drivername As String, session As WebRESTSession,
            Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        Dim failure As IActionResult = Nothing
        Dim ret() As Object = Run("SNMPTagPlan", {1, drivername}, session, networknode, ldc, failure)
        If ret Is Nothing Then Return failure
        Dim result As New SNMPTagPlanResult
        Dim flat() As String = CType(ret(1), String())
        ' Each planned tag takes ten consecutive strings. Element 2 of the result is the closing
        ' message.
        For i As Integer = 0 To flat.Length - SNMPDiscovery.PlannedTagFields Step SNMPDiscovery.PlannedTagFields
            result.Tags.Add(New SNMPPlannedTag With {.Path = flat(i), .Oid = flat(i + 1),
                                                     .SnmpType = flat(i + 2), .DataType = flat(i + 3),
                                                     .WriteType = flat(i + 4), .Description = flat(i + 5),
                                                     .Units = flat(i + 6), .Category = flat(i + 7),
                                                     .Value = flat(i + 8), .Access = flat(i + 9)})
        Next
        result.Message = CStr(ret(2))
        Return New ObjectResult(result)
    End Function

End Class
End Namespace
