' Serves alarm list endpoints that create, fetch, update and delete lists and apply batches of
' updates, each delegating to AlarmListControllerCore with the caller's session. Every action
' except create turns a Nothing result from the core into 404 and wraps anything else in an
' ObjectResult. A private helper converts an AlarmList request into the argument set of
' OASWebComm.GetWebAlarmData. It resolves the history time bounds, fills in a default filter and
' passes the action as its enum name text.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Imports ZalreZo.Modules

Namespace CalraRen
    Public Class AlarmListController
        Inherits RESTControllerBase

#Region "Utilities"


        ''' <summary>
        ''' Members are sent by name as text, so renaming one changes the action string given to
        ''' GetWebAlarmData.
        ''' </summary>
        Private Enum AlarmAction
            RefreshAllData
            HistoryRequest
            NewData
            HistoryData
        End Enum

        Private Function GetAlarmData(session As WebRESTSession, alarmlist As Messages.AlarmList, action As AlarmAction) As Object()

            ' Both bounds default to now. They change only when history is requested and the
            ' matching millisecond value is positive, so a 0 or negative value keeps now.
            Dim start As DateTime = DateTime.Now
            Dim [end] As DateTime = DateTime.Now

            If alarmlist.history Then
                If alarmlist.starthistorydate > 0 Then
                    ' Example: starthistorydate 90000 gives dt1970 plus 90 seconds.
                    ' AddMilliseconds keeps dt1970's Kind, so the local conversion runs only when
                    ' that Kind is Utc and TimeStampIsUTC is False.
                    start = dt1970.AddMilliseconds(alarmlist.starthistorydate)
                    If TimeStampIsUTC = False AndAlso start.Kind = DateTimeKind.Utc Then start = start.ToLocalTime
                End If
                If alarmlist.endhistorydate > 0 Then
                    [end] = dt1970.AddMilliseconds(alarmlist.endhistorydate)
                    If TimeStampIsUTC = False AndAlso [end].Kind = DateTimeKind.Utc Then [end] = [end].ToLocalTime
                End If
            End If

            ' fill in empty fields in case any are missing
            If alarmlist.filter Is Nothing Then
                'defaults
                alarmlist.filter = New Messages.AlarmFilter With {.alarmgroups = New List(Of String), .alarmtypes = New List(Of String), .includeactive = True, .includeactiveacked = True, .includenotactive = True, .includenotactivenotacked = True, .maxpriority = 10000, .minpriority = 0}
            End If

            'this is un-boxed here to avoid issues with parameter passing.
            Dim networknodes() As String
            Dim alarmgroups() As String
            Dim alarmtypes() As String
            With alarmlist.filter
                ' Missing and empty lists both become Nothing rather than empty arrays, so the
                ' downstream call sees one value for both cases.
                networknodes = If(.networknodes Is Nothing OrElse .networknodes.Count = 0, Nothing, .networknodes.ToArray)
                alarmgroups = If(.alarmgroups Is Nothing OrElse .alarmgroups.Count = 0, Nothing, .alarmgroups.ToArray)
                alarmtypes = If(.alarmtypes Is Nothing OrElse .alarmtypes.Count = 0, Nothing, .alarmtypes.ToArray)
                ' A maxpriority of 0, which is what a filter lacking that field carries, is
                ' widened to 10000 to match the default filter built above.
                If .maxpriority = 0 Then .maxpriority = 10000
            End With

            ' For example, HistoryRequest becomes the string "HistoryRequest".
            Dim actionstr As String = System.Enum.GetName(GetType(AlarmAction), action)

            ' Credentials come from the session, the filter's priority range and include flags are
            ' passed field by field, and the last two arguments are always True.
            Return OASWebComm.GetWebAlarmData(session.Username, session.CryptPassword, actionstr, alarmlist.id,
                                               networknodes, alarmgroups,
                                               alarmlist.filter.minpriority, alarmlist.filter.maxpriority, alarmtypes,
                                               alarmlist.filter.includeactive, alarmlist.filter.includeactiveacked, alarmlist.filter.includenotactive, alarmlist.filter.includenotactivenotacked,
                                               start, [end], True, True)

        End Function

#End Region

        ''Rest Calls ------------------------------------------

        <HttpPost("alarmlists")>
        Public Function CreateAlarmList(<FromBody> alarmlist As AlarmList) As IActionResult
            ' The core's result is wrapped as is, with no 404 branch, unlike the other actions.
            Return New ObjectResult(AlarmListControllerCore.CreateAlarmList(session, alarmlist))
        End Function

        <HttpDelete("alarmlists/{id}")>
        Public Function DeleteAlarmList(id As String) As IActionResult
            Dim response = AlarmListControllerCore.DeleteAlarmList(session, id)
            If response Is Nothing Then
                Return New NotFoundResult
            Else
                Return New ObjectResult(response)
            End If
        End Function

        <HttpGet("alarmlists/{id}")>
        Public Function GetAlarmList(id As String) As IActionResult
            Dim al = AlarmListControllerCore.GetAlarmList(session, id)
            If al Is Nothing Then
                Return New NotFoundResult
            Else
                Return New ObjectResult(al)
            End If
        End Function

        <HttpPut("alarmlists")>
        Public Function UpdateAlarmList(<FromBody> alarmlist As AlarmList) As IActionResult
            Dim response = AlarmListControllerCore.UpdateAlarmList(session, alarmlist)
            If response Is Nothing Then
                Return New NotFoundResult
            Else
                Return New ObjectResult(response)
            End If
        End Function

        <Route("alarmlists/set"), HttpPost>
        Public Function SetAlarmList(<FromBody> updates As List(Of AlarmUpdate)) As IActionResult
            ' Applies a whole list of AlarmUpdate entries in one core call. A Nothing reply
            ' becomes 404.
            Dim response = AlarmListControllerCore.SetAlarmList(session, updates)
            If response Is Nothing Then
                Return New NotFoundResult
            Else
                Return New ObjectResult(response)
            End If
        End Function

    End Class
End Namespace
