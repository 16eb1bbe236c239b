Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen

Namespace CalraRen
''' <summary>
''' Browse-and-tag for the BACnet driver. Discovers the devices reachable through a running
''' BACnet driver and the objects each device exposes, and adds the selected objects as tags.
'''
''' The tag names come from the object name, or are generic ("Analog_Input_1") when the
''' object carries no name. The tags bind the PresentValue of the object.
'''
''' A browse is a burst of acknowledged BACnet requests, so it is bounded by a hard budget.
''' </summary>
Public Class OneClickBACnetCore

    '-- How long WhoIs listens, bounded so a browse stays responsive while still catching
    '-- in-window I-Am responses.
    Private Const FindDeviceWindowMs As Integer = 1500
    Private Const MinDiscoveryWindowMs As Integer = 500
    Private Const MaxDiscoveryWindowMs As Integer = 15000

    '-- Every server-side enumeration runs under one hard budget: a browse always finishes
    '-- within this many milliseconds (or is stopped), independent of the driver's request
    '-- timeout.
    Friend Const BrowseBudgetMs As Integer = 60000
    '-- Ceiling of a single BACnet request during a browse, so one request timing out does
    '-- not stop the rest of the browse; the driver's own request timeout may be higher.
    Friend Const MaxBrowseRequestTimeoutMs As Integer = 5000

    '-- The generated tags bind the PresentValue of the object and id the driver as a
    '-- BACnet driver.
    Private Const TagCsvHeader As String = "Tag,Value - Data Type,Value - Source,Value - Driver Interface,Value - Driver Interface Polling Rate,Value - BACnet Device Instance,Value - BACnet Object Type,Value - BACnet Object Instance,Value - BACnet Property,Last Column"
    ''' <summary>
    ''' All numbers in CSV rows and messages are formatted with the invariant culture, so the
    ''' server's culture never adds separators or decimal commas.
    ''' </summary>
    Private Shared ReadOnly Inv As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

    ''' <summary>
    ''' For example, a driver timeout of 10000 gives 5000, and 2000 stays 2000.
    ''' </summary>
    Friend Shared Function BrowseRequestTimeoutMs(driverTimeoutMs As Integer) As Integer
        Return Math.Min(driverTimeoutMs, MaxBrowseRequestTimeoutMs)
    End Function

    ''' <summary>
    ''' Linking to requestAborted means a client disconnect or the budget running out both cancel
    ''' the token. The caller owns the source and disposes it with Using.
    ''' </summary>
    Private Shared Function NewBudget(requestAborted As Threading.CancellationToken) As Threading.CancellationTokenSource
        Dim budget = Threading.CancellationTokenSource.CreateLinkedTokenSource(requestAborted)
        budget.CancelAfter(BrowseBudgetMs)
        Return budget
    End Function

    ''' <summary>
    ''' Unlike the Allen-Bradley responses, these error bodies also carry an HTTP status code.
    ''' </summary>
    Private Shared Function ErrorResult(statusCode As Integer, message As String) As IActionResult
        Dim response As New Messages.Response
        response.status = "ERROR"
        response.messages = New List(Of String)({message})
        Return New ObjectResult(response) With {.StatusCode = statusCode}
    End Function

    ' A REST session must be a user account on the engine that is allowed to browse the
    ' devices; a request that carries no session object is refused.
    Private Shared Function MayBrowse(session As WebRESTSession) As Boolean
        If session Is Nothing Then
            Return False
        End If
        ' permission only receives the call's ByRef output. The Boolean result alone decides
        ' access.
        Dim permission As String = ""
        Return OASUsers.ValidUserID(session.Username, session.CryptPassword, "BrowseOPCServers", permission, False)
    End Function

    ''' <summary>
    ''' The live BACnet client of a running BACnet driver and its settings. Returns Nothing
    ''' when both are available, otherwise the error result to send back.
    ''' </summary>
    Private Shared Function OpenEndpoint(drivername As String, ByRef client As ZalreZo.BACnetDriver.IBACnetClient, ByRef settings As ZalreZo.BACnetDriver.BACnetDriverSettings) As IActionResult
        ' Both outputs are cleared first, so an error return never leaves the caller holding an
        ' earlier client or settings.
        client = Nothing
        settings = Nothing
        ' The license is checked before the driver lookup, so an unlicensed engine answers 403
        ' even for a running driver.
        If Not OASLicense.LicenseScanned OrElse
           Not OASLicense.BACnet_License Then
            Return ErrorResult(403, $"BACnet is not licensed on this engine, so driver ""{drivername}"" does not communicate. Check that the license includes the BACnet driver.")
        End If
        Dim drivertemp As ClassDriverInterfaceRuntime = Nothing
        ' An empty name or a missing runtime list skips the lookup and ends in the 400 below.
        If Not String.IsNullOrEmpty(drivername) AndAlso OASDrivers.m_DriverInterfacesRuntimeAll IsNot Nothing Then
            drivertemp = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(drivername)
        End If
        Dim driver As ZalreZo.BACnetDriver.DriverInterface = If(drivertemp Is Nothing, Nothing, drivertemp.BACnetDriver)
        If driver IsNot Nothing Then
            client = driver.Client
            settings = driver.Settings
        End If
        ' An unknown name, a runtime without a BACnet driver, or a driver lacking a client or
        ' settings all give the same 400.
        If client Is Nothing OrElse settings Is Nothing Then
            Return ErrorResult(400, $"Driver ""{drivername}"" is not a running BACnet driver. Enable it (and make sure its Local IP Address and Local UDP Port are valid) before browsing.")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' POST /driver/devices: discovers the devices reachable through the driver with a
    ''' WhoIs. The listening window is bounded so a browse always remains responsive.
    ''' </summary>
    Public Shared Function Devices(session As WebRESTSession, drivername As String, timeoutMs As Integer, Optional requestAborted As Threading.CancellationToken = Nothing) As IActionResult
        If Not MayBrowse(session) Then
            Return New UnauthorizedResult
        End If
        Dim client As ZalreZo.BACnetDriver.IBACnetClient = Nothing
        Dim settings As ZalreZo.BACnetDriver.BACnetDriverSettings = Nothing
        Dim openStatus = OpenEndpoint(drivername, client, settings)
        If openStatus IsNot Nothing Then
            Return openStatus
        End If

        ' The requested window is clamped to 500..15000 ms. For example, 0 gives 500, 30000 gives
        ' 15000 and 2000 stays 2000.
        Dim windowMs As Integer = Math.Min(MaxDiscoveryWindowMs, Math.Max(MinDiscoveryWindowMs, timeoutMs))
        Dim discovered As List(Of ZalreZo.BACnetDriver.BACnetDiscoveredDevice)
        Try
            Using budget = NewBudget(requestAborted)
                ' This blocks until discovery ends. Any exception here, cancellation included, is
                ' answered with 502.
                discovered = ZalreZo.BACnetDriver.BACnetBrowser.DiscoverDevicesAsync(client, windowMs, BrowseRequestTimeoutMs(settings.TimeoutMs), budget.Token).GetAwaiter.GetResult
            End Using
        Catch ex As Exception
            Return ErrorResult(502, $"BACnet device discovery through driver ""{drivername}"" failed: {ex.Message}")
        End Try

        Dim response As New Messages.BACnetDeviceList With {.Devices = New List(Of Messages.BACnetDeviceNode)}
        ' discovered is always assigned here, because every failure in the Try returns.
        For Each device As ZalreZo.BACnetDriver.BACnetDiscoveredDevice In discovered
            response.Devices.Add(New Messages.BACnetDeviceNode With {
                .DeviceInstance = device.DeviceInstance, .Address = device.Address,
                .VendorId = device.VendorId, .ObjectName = device.ObjectName, .ModelName = device.ModelName})
        Next
        Return New ObjectResult(response)
    End Function

    ''' <summary>
    ''' POST /driver/objects: the object list of a device, found first with a WhoIs and
    ''' then read through the driver's client.
    ''' </summary>
    Public Shared Function Objects(session As WebRESTSession, drivername As String, deviceInstance As UInteger, Optional requestAborted As Threading.CancellationToken = Nothing) As IActionResult
        If Not MayBrowse(session) Then
            Return New UnauthorizedResult
        End If
        ' Instances above 4194302 are refused before any BACnet traffic is sent.
        If deviceInstance > 4194302UI Then
            Return ErrorResult(400, $"Device instance must be 0 to {4194302UI.ToString(Inv)}.")
        End If
        Dim client As ZalreZo.BACnetDriver.IBACnetClient = Nothing
        Dim settings As ZalreZo.BACnetDriver.BACnetDriverSettings = Nothing
        Dim openStatus = OpenEndpoint(drivername, client, settings)
        If openStatus IsNot Nothing Then
            Return openStatus
        End If

        Dim requestTimeoutMs As Integer = BrowseRequestTimeoutMs(settings.TimeoutMs)
        Dim objectList As List(Of ZalreZo.BACnetDriver.BACnetObjectInfo)
        Try
            Using budget = NewBudget(requestAborted)
                ' The device must answer within the fixed 1500 ms window. Nothing means no answer,
                ' so the object list is never requested.
                Dim routerAddress = ZalreZo.BACnetDriver.BACnetBrowser.FindDeviceAsync(client, deviceInstance, FindDeviceWindowMs, budget.Token).GetAwaiter.GetResult
                If routerAddress Is Nothing Then
                    ' Returning inside Using still disposes the budget.
                    Return ErrorResult(404, $"Device {deviceInstance.ToString(Inv)} did not answer WhoIs through driver ""{drivername}"".")
                End If
                objectList = ZalreZo.BACnetDriver.BACnetBrowser.ListObjectsAsync(client, routerAddress, deviceInstance, settings.MaxObjectsPerRead, requestTimeoutMs, budget.Token).GetAwaiter.GetResult
            End Using
        Catch ex As OperationCanceledException
            Return ErrorResult(504, $"Reading the object list of device {deviceInstance.ToString(Inv)} did not finish within {CInt(BrowseBudgetMs / 1000).ToString(Inv)} s and was stopped.")
        Catch ex As Exception
            Return ErrorResult(502, $"Reading the objects of device {deviceInstance.ToString(Inv)} failed: {ex.Message}")
        End Try

        Dim response As New Messages.BACnetObjectList With {.Objects = New List(Of Messages.BACnetObjectNode)}
        For Each objectInfo In objectList
            response.Objects.Add(New Messages.BACnetObjectNode With {
                .DeviceInstance = deviceInstance, .ObjectType = objectInfo.ObjectType, .ObjectTypeName = objectInfo.ObjectTypeName,
                .ObjectInstance = objectInfo.ObjectInstance, .Name = objectInfo.Name, .Description = objectInfo.Description,
                .Units = objectInfo.Units, .DataType = objectInfo.SuggestedDataType})
        Next
        Return New ObjectResult(response)
    End Function

    ''' <summary>
    ''' POST /driver/addtags: adds the selected objects as tags through the engine's
    ''' CSV import (SecureCSVImport). Objects no tag can use are skipped and reported.
    ''' </summary>
    Public Shared Function AddTags(session As WebRESTSession, drivername As String, taggroup As String, pollrate As Double, objects As List(Of Messages.BACnetObjectNode)) As IActionResult
        ' Here only a missing session is refused up front. Credentials are judged by
        ' SecureCSVImport, and its "Invalid Security Access" answer becomes a 401 below.
        If session Is Nothing Then
            Return New UnauthorizedResult
        End If
        If objects Is Nothing OrElse objects.Count = 0 Then
            Dim empty As New Messages.Response
            empty.status = "ERROR"
            empty.messages = New List(Of String)({"No objects selected."})
            Return New ObjectResult(empty)
        End If
        Dim messageList As New List(Of String)
        Dim csvLines As List(Of String) = TagCsvRows(drivername, taggroup, pollrate, objects, messageList)
        ' One line means only the header is left, because every object was Nothing or skipped.
        ' Skip messages explain why, and otherwise the generic text is used.
        If csvLines.Count = 1 Then
            If messageList.Count = 0 Then
                messageList.Add("No objects selected.")
            End If
            Return New ObjectResult(New Messages.Response With {.status = "ERROR", .messages = messageList})
        End If
        Dim result As String() = OASTags.SecureCSVImport(session.Username, session.CryptPassword, csvLines.ToArray)
        ' A status-only answer is accepted here, and the error path falls back to "Import failed"
        ' when no text follows.
        If result Is Nothing OrElse result.Length < 1 Then
            Throw New RESTNetworkException
        End If
        Dim response As New Messages.Response With {
            .status = If(result(0) = "Success", "OK", "ERROR"),
            .messages = New List(Of String)}
        If result(0) = "Success" Then
            For count = 1 To result.Length - 1
                response.messages.Add(result(count))
            Next
            ' Skip reports are appended after the import's own messages, and only on success.
            response.messages.AddRange(messageList)
        Else
            Dim errormessage As String = If(result.Length > 1, result(1), "Import failed")
            If errormessage.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult
            End If
            response.messages = New List(Of String)({errormessage})
        End If
        Return New ObjectResult(response)
    End Function

    ''' <summary>
    ''' The tag rows of an addtags request: one BACnet tag per selected object, its name
    ''' coming from the object name, its value bound to the PresentValue of the object.
    ''' Objects that no tag can use are skipped, with a message per skipped object.
    ''' </summary>
    Friend Shared Function TagCsvRows(drivername As String, taggroup As String, pollrate As Double, objects As IEnumerable(Of Messages.BACnetObjectNode), skipped As List(Of String)) As List(Of String)
        ' NaN and Infinity are caught too, because "0.###" would otherwise write them into the
        ' poll rate column.
        If Double.IsNaN(pollrate) OrElse Double.IsInfinity(pollrate) OrElse pollrate <= 0.0 Then
            pollrate = 1.0
        End If
        Dim polltimeString As String = pollrate.ToString("0.###", Inv)
        ' The driver name is written unquoted too, so commas, quotes and control characters are
        ' cleaned out of it.
        Dim driverColumn As String = System.Text.RegularExpressions.Regex.Replace(CleanField(If(drivername, "")), "\p{Cc}", " ")
        ' A Nothing group means no prefix. Commas and quotes are cleaned out, since the name is
        ' written unquoted.
        Dim groupPrefix As String = CleanField(If(taggroup, "")).Trim
        Dim tagrows As New List(Of String) From {TagCsvHeader}
        ' The comparison ignores case, so "Temp" and "temp" count as the same name.
        Dim usedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each objectNode In objects
            If objectNode Is Nothing Then
                Continue For
            End If
            Dim objectid As String = objectNode.ObjectType.ToString(Inv) & ":" & objectNode.ObjectInstance.ToString(Inv)
            Dim typename As String = ZalreZo.BACnetDriver.BACnetBrowser.ObjectTypeName(objectNode.ObjectType)
            ' Types without a name are skipped and reported instead of making a tag.
            If typename = "" Then
                skipped.Add($"Object {objectid} skipped: a tag cannot use BACnet object type {objectNode.ObjectType.ToString(Inv)}.")
                Continue For
            End If
            ' The same range as the Objects request applies, so rows are never built with
            ' instances that a browse would refuse.
            If objectNode.DeviceInstance > 4194302UI OrElse
               objectNode.ObjectInstance > 4194302UI Then
                skipped.Add($"Object {objectid} of device {objectNode.DeviceInstance.ToString(Inv)} skipped: instance out of range.")
                Continue For
            End If
            ' A missing or all-blank name falls back to type and instance, for example "<type>_7".
            Dim tagname As String = CleanTagName(If(objectNode.Name, ""))
            If tagname = "" Then
                tagname = $"{typename}_{objectNode.ObjectInstance.ToString(Inv)}"
            End If
            Dim finalname As String = tagname
            If Not usedNames.Add(finalname) Then
                '-- The label is already used in this selection: the duplicate takes device,
                '-- type and instance identifiers so the tag name is unique and stable.
                finalname = $"{tagname}_{objectNode.DeviceInstance.ToString(Inv)}_{typename}_{objectNode.ObjectInstance.ToString(Inv)}"
                Dim basename As String = finalname
                Dim suffix As Integer = 1
                While Not usedNames.Add(finalname)
                    suffix += 1
                    finalname = $"{basename}_{suffix.ToString(Inv)}"
                End While
            End If
            Dim fulltagname As String = If(groupPrefix <> "", groupPrefix & "." & finalname, finalname)
            ' A data type sent with the request wins. A blank one falls back to the suggested type
            ' for the object type. Either way it is cleaned for the CSV.
            Dim datatype As String = CleanField(If(String.IsNullOrWhiteSpace(objectNode.DataType),
                                                   ZalreZo.BACnetDriver.BACnetBrowser.SuggestedDataType(CType(objectNode.ObjectType, System.IO.BACnet.BacnetObjectTypes)), objectNode.DataType)).Trim
            ' Fields are joined without quoting, which is why names, the driver and the data type
            ' pass through CleanField first.
            tagrows.Add(String.Join(",", {fulltagname, datatype, "BACnet", driverColumn, polltimeString, objectNode.DeviceInstance.ToString(Inv), typename, objectNode.ObjectInstance.ToString(Inv), "PresentValue", "Last Column"}))
        Next
        Return tagrows
    End Function

    ''' <summary>
    ''' Commas become spaces and double quotes become single quotes, so a value cannot split a row
    ''' or open a quoted field. For example, Zone "A", 1 becomes Zone 'A'  1.
    ''' </summary>
    Private Shared Function CleanField(text As String) As String
        Return text.Replace(","c, " "c).Replace(""""c, "'"c)
    End Function

    ''' <summary>
    ''' Dots become underscores because a dot separates the group from the tag name. Control
    ''' characters become spaces, and the result is trimmed. For example, "Floor.2&lt;tab&gt;Temp"
    ''' becomes "Floor_2 Temp", and an all-blank name becomes "", which leads to a generated name.
    ''' </summary>
    Private Shared Function CleanTagName(text As String) As String
        Dim cleanedchars As Char() = CleanField(text).Replace("."c, "_"c).ToCharArray
        For count As Integer = 0 To cleanedchars.Length - 1
            If Char.IsControl(cleanedchars(count)) Then
                cleanedchars(count) = " "c
            End If
        Next
        Return New String(cleanedchars).Trim
    End Function

End Class
End Namespace
