' Turns license and version-update operations into HTTP results for the web endpoints, using only
' constants and no other shared state. Each public method first returns 401 when the session has
' no username. It then calls OASLicense or JalbeRaVersion with the session's username and
' encrypted password, and reads back an array whose first element is "Success" or a failure, with
' a message in the second element. A failure message containing "Invalid Security Access" becomes
' 401. Other failures become an ERROR body, except in GetLicense, which throws.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
''' <summary>
''' Core operations for License Info and Update Version endpoints.
''' Shared by both the standalone LicenseController (on the OAS REST Server port)
''' and the GatewayController (in the rsWebServer web host).
''' </summary>
Public Class LicenseControllerCore

    ''' <summary>
    ''' Sent as the version argument of the license-info read and as the first element of the
    ''' set-key array; UpdateMaintenance sends a literal 1 in that slot instead.
    ''' </summary>
    Private Const PROPS_VERSION As Integer = 2
    ''' <summary>
    ''' Sent as the second element of the argument arrays in SetLicenseKey and UpdateMaintenance.
    ''' </summary>
    Private Const AUTH_CODE As String = "HEKWN37813"

#Region "License Info"

    ''' <summary>
    ''' GET License — returns the machine's license info
    ''' Returns: licenseCode, licenseKey, licenseInfo, enabledProducts, disabledProducts,
    '''          demoMode, maintenanceExpired, runningUnderLicenseHost, runningUnderLicenseHub
    ''' </summary>
    Public Shared Function GetLicense(session As WebRESTSession) As IActionResult
        ' VB string equality treats Nothing as "", so a null username is also rejected here,
        ' before any license call is made.
        If session.Username = "" Then Return New UnauthorizedResult()

        Dim returnObj As Object = OASLicense.SecureGetLicenseValues(session.Username, session.CryptPassword, PROPS_VERSION, False)
        Dim valueArry As Object() = TryCast(returnObj, Object())
        ' At least two elements are needed because both branches below read element 1; a null or
        ' non-array result counts as a transport failure.
        If valueArry Is Nothing OrElse valueArry.Length < 2 Then Throw New RESTNetworkException()

        If CStr(valueArry(0)) <> "Success" Then
            Dim msg As String = If(valueArry.Length > 1, CStr(valueArry(1)), "")
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
            ' Unlike the other endpoints, a failure other than a security one is thrown here
            ' rather than returned as an ERROR body.
            Throw New Exception(msg)
        End If

        ' The payload is read by position: element 0 holds the field names and element 4 holds the
        ' matching values, while elements 1 to 3 are not used.
        Dim resultData() As Object = CType(valueArry(1), Object())
        Dim headers() As String = CType(resultData(0), String())
        Dim values() As Object = CType(resultData(4), Object())

        Dim dict As New Dictionary(Of String, Object)
        ' Names and values are paired by index, so values must have at least as many entries as
        ' headers; a repeated name keeps its last value.
        For i As Integer = 0 To headers.Length - 1
            dict(headers(i)) = values(i)
        Next

        ' Keys that are missing fall back to "" or False through the helpers, so the response
        ' always carries all nine fields.
        Return New ObjectResult(New With {
            .licenseCode = GetStr(dict, "LicenseCode"),
            .licenseKey = GetStr(dict, "LicenseKey"),
            .licenseInfo = GetStr(dict, "LicenseInfo"),
            .enabledProducts = GetStr(dict, "EnabledProducts"),
            .disabledProducts = GetStr(dict, "DisabledProducts"),
            .demoMode = GetBool(dict, "EnableDemoMode"),
            .maintenanceExpired = GetBool(dict, "MaintenanceExpired"),
            .runningUnderLicenseHost = GetBool(dict, "RunningUnderLicenseHost"),
            .runningUnderLicenseHub = GetBool(dict, "RunningUnderLicenseHub")
        })
    End Function

    Private Shared Function GetStr(d As Dictionary(Of String, Object), k As String) As String
        If d.ContainsKey(k) AndAlso d(k) IsNot Nothing Then Return CStr(d(k))
        Return ""
    End Function

    Private Shared Function GetBool(d As Dictionary(Of String, Object), k As String) As Boolean
        ' CBool converts strings such as "True" or "False", and throws InvalidCastException on
        ' text it cannot parse.
        If d.ContainsKey(k) AndAlso d(k) IsNot Nothing Then Return CBool(d(k))
        Return False
    End Function

    ''' <summary>
    ''' POST License — set a new license key.
    ''' </summary>
    Public Shared Function SetLicenseKey(session As WebRESTSession, key As String) As IActionResult
        If session.Username = "" Then Return New UnauthorizedResult()
        ' A blank or whitespace-only key is rejected with 400 before OASLicense is called;
        ' otherwise the key is trimmed before it is sent.
        If String.IsNullOrWhiteSpace(key) Then
            Return New BadRequestObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {"License Key is blank"}})
        End If

        Dim res() As String = OASLicense.localSetLicenseInfo2(session.Username, session.CryptPassword, New Object() {PROPS_VERSION, AUTH_CODE, key.Trim()})
        Return Respond(res, "License applied")
    End Function

    ''' <summary>
    ''' POST License/kill — kill the license.
    ''' </summary>
    Public Shared Function KillLicense(session As WebRESTSession) As IActionResult
        If session.Username = "" Then Return New UnauthorizedResult()
        Dim res() As String = OASLicense.localKillLicense(session.Username, session.CryptPassword)
        ' KillLicense handles the result itself instead of using Respond, because on success
        ' element 1 is returned to the caller as killCode, not as a message.
        If res Is Nothing OrElse res.Length < 1 Then Throw New RESTNetworkException()
        If res(0) <> "Success" Then
            Dim msg As String = If(res.Length > 1, res(1), "Kill failed")
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
            Return New ObjectResult(New With {.status = "ERROR", .messages = New List(Of String) From {msg}})
        End If
        Dim key As String = If(res.Length > 1, res(1), "")
        Return New ObjectResult(New With {.status = "OK", .killCode = key, .messages = New List(Of String) From {"License killed"}})
    End Function

    ''' <summary>
    ''' POST Maintenance — update maintenance expiration.
    ''' </summary>
    Public Shared Function UpdateMaintenance(session As WebRESTSession, month As Integer, day As Integer, year As Integer) As IActionResult
        If session.Username = "" Then Return New UnauthorizedResult()
        ' The date parts are sent as strings with no range check here, so a value such as month 13
        ' is passed through unchanged.
        Dim res() As String = OASLicense.localMaintenanceUpdate(session.Username, session.CryptPassword, New Object() {1, AUTH_CODE, month.ToString(), day.ToString(), year.ToString()})
        Return Respond(res, "Maintenance updated")
    End Function

#End Region

#Region "Update Version"

    ''' <summary>
    ''' GET Update/info — check for a new OAS version.
    ''' </summary>
    Public Shared Function GetUpdateInfo(session As WebRESTSession, Optional prereleaseKey As String = "") As IActionResult
        If session.Username = "" Then Return New UnauthorizedResult()

        Dim returnObj As Object = JalbeRaVersion.SecureGetUpdateVersionInfo(session.Username, session.CryptPassword, prereleaseKey)
        Dim valueArry As Object() = TryCast(returnObj, Object())
        ' Only element 0 is checked for here, but the success path reads elements 1 to 3, so a
        ' successful result needs four elements.
        If valueArry Is Nothing OrElse valueArry.Length < 1 Then Throw New RESTNetworkException()

        If CStr(valueArry(0)) <> "Success" Then
            Dim msg As String = If(valueArry.Length > 1, CStr(valueArry(1)), "Could not get version info")
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
            Return New ObjectResult(New With {.status = "ERROR", .message = msg})
        End If

        ' Returns: runningVersion (String), latestVersion (String), maintenanceExpired (Boolean)
        Dim runningVersion As String = CStr(valueArry(1))
        Dim latestVersion As String = CStr(valueArry(2))
        Dim maintenanceExpired As Boolean = CBool(valueArry(3))

        ' Compare versions numerically (dotted decimal) — string compare has
        ' broken pairs like "9.9.9" > "9.9.13".
        Dim hasUpdate As Boolean = latestVersion <> "" AndAlso CompareVersions(latestVersion, runningVersion) > 0
        Return New ObjectResult(New With {
            .currentVersion = runningVersion,
            .latestVersion = latestVersion,
            .maintenanceExpired = maintenanceExpired,
            .updateAvailable = hasUpdate,
            .prerelease = Not String.IsNullOrWhiteSpace(prereleaseKey)
        })
    End Function

    ''' <summary>
    ''' Compares two dotted-decimal versions numerically. Returns negative if a &lt; b,
    ''' zero if equal, positive if a &gt; b. Missing segments default to 0.
    ''' </summary>
    Private Shared Function CompareVersions(a As String, b As String) As Integer
        ' Segments are compared left to right, and a missing or non-numeric segment counts as 0
        ' because TryParse leaves 0 on failure; for example "10.2" and "10.2.0" compare equal.
        Dim pa() As String = a.Split("."c)
        Dim pb() As String = b.Split("."c)
        For i As Integer = 0 To Math.Max(pa.Length, pb.Length) - 1
            Dim va As Integer = 0
            Dim vb As Integer = 0
            If i < pa.Length Then Integer.TryParse(pa(i), va)
            If i < pb.Length Then Integer.TryParse(pb(i), vb)
            ' The first segment that differs decides the result, and later segments are ignored.
            If va <> vb Then Return va.CompareTo(vb)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' POST Update — download and apply the latest OAS version, then restart.
    ''' </summary>
    Public Shared Function StartUpdateVersion(session As WebRESTSession, Optional prereleaseKey As String = "") As IActionResult
        If session.Username = "" Then Return New UnauthorizedResult()

        ' Success here only means the helper reported "Success"; the OK message then tells the
        ' caller that download, apply and restart are under way.
        Dim returnObj As Object = JalbeRaVersion.SecureDownloadAndUpdateOASVersion(session.Username, session.CryptPassword, prereleaseKey)
        Dim valueArry As Object() = TryCast(returnObj, Object())
        If valueArry Is Nothing OrElse valueArry.Length < 1 Then Throw New RESTNetworkException()

        If CStr(valueArry(0)) <> "Success" Then
            Dim msg As String = If(valueArry.Length > 1, CStr(valueArry(1)), "Update failed")
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
            Return New ObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {msg}})
        End If

        Return New ObjectResult(New Response With {.status = "OK", .messages = New List(Of String) From {"Update started — the engine is downloading, will apply, and restart."}})
    End Function

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Used by SetLicenseKey and UpdateMaintenance. A null or empty result throws
    ''' RESTNetworkException, a failure becomes 401 or an ERROR Response, and success returns an OK
    ''' Response carrying okMsg.
    ''' </summary>
    Private Shared Function Respond(res() As String, okMsg As String) As IActionResult
        If res Is Nothing OrElse res.Length < 1 Then Throw New RESTNetworkException()
        If res(0) <> "Success" Then
            ' A failure with no message element still yields a readable ERROR body.
            Dim msg As String = If(res.Length > 1, res(1), "Operation failed")
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
            Return New ObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {msg}})
        End If
        Return New ObjectResult(New Response With {.status = "OK", .messages = New List(Of String) From {okMsg}})
    End Function

#End Region

End Class
End Namespace
