' Exposes alarm analytics, shelving, alarm history and rationalization records as HTTP routes
' under the alarmanalytics, alarms, alarmhistory and rationalization prefixes. Each action is a
' thin pass-through. It hands the session inherited from RESTControllerBase, plus its bound route,
' query or body values, to a shared method of AlarmAnalyticsControllerCore and returns that
' method's IActionResult unchanged. The controller keeps no state of its own, so any required
' order between calls, such as configuring before testing or seeding, is left to the core. Shelve
' and unshelve share the ShelveRequest body type declared at the end of the file.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.Modules

Namespace CalraRen
    Public Class AlarmAnalyticsController
        Inherits RESTControllerBase

        <HttpGet, Route("alarmanalytics/readiness")>
        Public Function Readiness() As IActionResult
            Return AlarmAnalyticsControllerCore.GetReadiness(session)
        End Function

        ''' <summary>
        ''' When the query omits top it arrives as 0 and is forwarded as is. GetCoverage decides
        ''' what 0 means.
        ''' </summary>
        <HttpGet, Route("alarmanalytics/coverage")>
        Public Function Coverage(<FromQuery> Optional top As Integer = 0) As IActionResult
            Return AlarmAnalyticsControllerCore.GetCoverage(session, top)
        End Function

        <HttpGet, Route("alarms/suppression")>
        Public Function SuppressionInventory() As IActionResult
            Return AlarmAnalyticsControllerCore.GetSuppressionInventory(session)
        End Function

        <HttpGet, Route("alarms/shelves")>
        Public Function Shelves() As IActionResult
            Return AlarmAnalyticsControllerCore.GetShelves(session)
        End Function

        <HttpPost, Route("alarms/shelve")>
        Public Function Shelve(<FromBody> req As ShelveRequest) As IActionResult
            ' A missing body binds req to Nothing. The action then answers 400 with a
            ' status/message object and never reaches the core, which reads req's fields directly.
            If req Is Nothing Then Return BadRequest(New With {.status = "error", .message = "Missing body."})
            Return AlarmAnalyticsControllerCore.
                ShelveAlarm(session, req.tag, req.limit, req.minutes, req.reason, req.confirmCritical)
        End Function

        <HttpPost, Route("alarms/unshelve")>
        Public Function Unshelve(<FromBody> req As ShelveRequest) As IActionResult
            If req Is Nothing Then Return BadRequest(New With {.status = "error", .message = "Missing body."})
            ' Only tag and limit identify the shelf to remove. Any minutes, reason or
            ' confirmCritical values in the same body are ignored here.
            Return AlarmAnalyticsControllerCore.
                UnshelveAlarm(session, req.tag, req.limit)
        End Function

        <HttpGet, Route("alarmhistory/{name}")>
        Public Function History(name As String,
                                <FromQuery> Optional from As String = Nothing,
                                <FromQuery> Optional [to] As String = Nothing,
                                <FromQuery> Optional group As String = Nothing,
                                <FromQuery> Optional minPriority As String = Nothing,
                                <FromQuery> Optional maxPriority As String = Nothing,
                                <FromQuery> Optional limit As Integer = 500) As IActionResult
            ' The route segment is passed through RouteValue before use. From, to, group and both
            ' priority bounds stay raw strings for GetHistory to interpret. Without a limit query
            ' value, 500 is passed on.
            name = RouteValue(name)
            Return AlarmAnalyticsControllerCore.
                GetHistory(session, name, from, [to], group, minPriority, maxPriority, limit)
        End Function

        <HttpGet, Route("alarmanalytics/summary/{name}")>
        Public Function Summary(name As String,
                                <FromQuery> Optional from As String = Nothing,
                                <FromQuery> Optional [to] As String = Nothing,
                                <FromQuery> Optional group As String = Nothing,
                                <FromQuery> Optional top As Integer = 10) As IActionResult
            ' Takes the same name, time range and group inputs as History, but with a top count
            ' that defaults to 10 instead of a row limit.
            name = RouteValue(name)
            Return AlarmAnalyticsControllerCore.
                GetSummary(session, name, from, [to], group, top)
        End Function

        <HttpGet, Route("alarmanalytics/badactors/{name}")>
        Public Function BadActors(name As String,
                                  <FromQuery> Optional from As String = Nothing,
                                  <FromQuery> Optional [to] As String = Nothing,
                                  <FromQuery> Optional group As String = Nothing,
                                  <FromQuery> Optional top As Integer = 10) As IActionResult
            ' Takes exactly the parameter set of Summary, including the default top of 10, and
            ' sends it to a different core method.
            name = RouteValue(name)
            Return AlarmAnalyticsControllerCore.
                GetBadActors(session, name, from, [to], group, top)
        End Function

        <HttpGet, Route("alarmanalytics/standing")>
        Public Function Standing(<FromQuery> Optional staleMinutes As Integer = 1440,
                                 <FromQuery> Optional group As String = Nothing,
                                 <FromQuery> Optional top As Integer = 100) As IActionResult
            ' With no name in the route, this works across alarms. The default staleMinutes of
            ' 1440 is 24 hours, and top defaults to 100.
            Return AlarmAnalyticsControllerCore.GetStanding(session, staleMinutes, group, top)
        End Function

        <HttpGet, Route("alarmanalytics/alarmtrend/{name}")>
        Public Function AlarmTrend(name As String,
                                   <FromQuery> Optional alarmId As String = Nothing,
                                   <FromQuery> Optional splitTicks As Long = 0,
                                   <FromQuery> Optional from As String = Nothing,
                                   <FromQuery> Optional [to] As String = Nothing,
                                   <FromQuery> Optional splitAt As String = Nothing) As IActionResult
            name = RouteValue(name)
            ' Both a numeric splitTicks (default 0) and a textual splitAt are forwarded.
            ' GetAlarmTrend decides how they combine when both are given.
            Return AlarmAnalyticsControllerCore.GetAlarmTrend(session, name, alarmId, splitTicks, from, [to], splitAt)
        End Function

        <HttpGet, Route("alarmanalytics/config")>
        Public Function GetConfig() As IActionResult
            ' GET and PUT on the same route read and replace the analytics config. The philosophy
            ' and rationalization config pairs below follow the same pattern.
            Return AlarmAnalyticsControllerCore.GetConfig(session)
        End Function

        <HttpPut, Route("alarmanalytics/config")>
        Public Function PutConfig(<FromBody> cfg As AlarmAnalyticsConfig) As IActionResult
            Return AlarmAnalyticsControllerCore.PutConfig(session, cfg)
        End Function

        <HttpGet, Route("alarmanalytics/philosophy")>
        Public Function GetPhilosophy() As IActionResult
            Return AlarmAnalyticsControllerCore.GetPhilosophy(session)
        End Function

        <HttpPut, Route("alarmanalytics/philosophy")>
        Public Function PutPhilosophy(<FromBody> cfg As AlarmPhilosophyConfig) As IActionResult
            Return AlarmAnalyticsControllerCore.PutPhilosophy(session, cfg)
        End Function

        '=========================================================================
        ' MADB — Master Alarm Database (rationalization annotations)
        '=========================================================================
        <HttpGet, Route("rationalization/config")>
        Public Function GetMADBConfig() As IActionResult
            Return AlarmAnalyticsControllerCore.GetMADBConfig(session)
        End Function

        <HttpPut, Route("rationalization/config")>
        Public Function PutMADBConfig(<FromBody> cfg As MADBConfig) As IActionResult
            Return AlarmAnalyticsControllerCore.PutMADBConfig(session, cfg)
        End Function

        <HttpPost, Route("rationalization/test")>
        Public Function TestMADB() As IActionResult
            ' Takes no body or query values, only the session, as does SeedMADB below.
            Return AlarmAnalyticsControllerCore.TestMADB(session)
        End Function

        <HttpPost, Route("rationalization/seed")>
        Public Function SeedMADB() As IActionResult
            Return AlarmAnalyticsControllerCore.SeedMADB(session)
        End Function

        <HttpGet, Route("rationalization")>
        Public Function GetRationalization(<FromQuery> Optional status As String = Nothing,
                                           <FromQuery> Optional tag As String = Nothing,
                                           <FromQuery> Optional limit As Integer = 0) As IActionResult
            ' Status and tag are optional filters that stay Nothing when absent, and limit
            ' defaults to 0. All three go to the core unchanged.
            Return AlarmAnalyticsControllerCore.GetRationalization(session, status, tag, limit)
        End Function

        <HttpPut, Route("rationalization/{alarmId}")>
        Public Function PutRationalization(alarmId As String,
                                           <FromBody> dto As MADBRecordDto) As IActionResult
            ' The alarm id from the route goes through RouteValue, like the name routes above,
            ' before it is paired with the body record.
            alarmId = RouteValue(alarmId)
            Return AlarmAnalyticsControllerCore.PutRationalization(session, alarmId, dto)
        End Function

    End Class

    ''' <summary>
    ''' Request DTO for shelve / unshelve.
    ''' </summary>
    Public Class ShelveRequest
        Public Property tag As String
        ''' <summary>
        ''' Limit is a string, not a number. It is passed unchanged, together with tag, to both
        ''' ShelveAlarm and UnshelveAlarm.
        ''' </summary>
        Public Property limit As String
        ''' <summary>
        ''' As a value type this becomes 0 when the JSON omits it. Unshelve never reads it.
        ''' </summary>
        Public Property minutes As Integer
        Public Property reason As String
        ''' <summary>
        ''' This defaults to False when omitted. Only ShelveAlarm receives it.
        ''' </summary>
        Public Property confirmCritical As Boolean
    End Class

End Namespace
