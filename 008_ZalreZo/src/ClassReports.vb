' Keeps the program's named reports in one dictionary keyed by report name, and saves or restores
' that collection through .NET custom serialization. Every change to the collection, and every
' shutdown, kill or restart of a report, is done while holding a lock on the dictionary itself, so
' callers on different threads are serialized. Removal always calls Shutdown before KillReport and
' only then drops the entry; renaming shuts a report down, changes its name, starts it again and
' then moves it to the new key. Most failures are logged and turned into a False result or an
' early exit rather than thrown to the caller.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization

<Serializable()> Friend Class ClassReports
    Implements ISerializable

    ''' <summary>
    ''' Keys are report names and values are ClassReport instances stored as Object; this same
    ''' dictionary object is the lock target in every method here.
    ''' </summary>
    Private colReports As New Dictionary(Of String, Object)
    Private m_OPCSystemsRuntimeActive As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        ' Any failure while reading is logged and not rethrown, so the object is still built,
        ' holding whatever reports were added before the failure.
        Try
            'This constructor is called when the entries are deserialized from the disk 

            'verify the version number of this module is the same as when serialized
            Dim VersionNumber As Integer
            VersionNumber = info.GetInt32("ReportsVersionNumber")

            ' A stored version below 1 leaves the collection empty; version 1 is the only version
            ' GetObjectData writes.
            If VersionNumber >= 1 Then
                SyncLock colReports
                    Dim x As ClassReport
                    Dim ReportCount As Integer
                    ' Entries are read as Report0 up to Report(count-1); a stored count of 0 runs
                    ' no iterations.
                    For ReportCount = 0 To info.GetInt32("ReportCount") - 1
                        x = info.GetValue("Report" & ReportCount.ToString("0"), GetType(ClassReport))
                        ' The key comes from the report's own Name, not from the serialized
                        ' position, so two saved reports with the same name make Add throw and
                        ' stop loading the rest.
                        colReports.Add(x.Name, x)
                    Next
                End SyncLock
            End If

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim VersionNumber As Integer
        Dim x As ClassReport
        Dim ReportCount As Integer
        With info
            Try
                'serialzie these settings
                'increment the version number if the serialized variables change
                'this is primarily used for debugging purposes
                VersionNumber = 1
                info.AddValue("ReportsVersionNumber", VersionNumber)

                ' The count and the entries are written under one lock, so the stored ReportCount
                ' always matches the number of Report entries written.
                SyncLock colReports
                    info.AddValue("ReportCount", colReports.Count)
                    ReportCount = 0
                    For Each kvp As KeyValuePair(Of String, Object) In colReports
                        x = kvp.Value
                        ' Entries are numbered by enumeration order, for example three reports
                        ' become Report0, Report1 and Report2, which is the sequence the
                        ' deserializing constructor reads back.
                        info.AddValue("Report" & ReportCount.ToString("0"), x, GetType(ClassReport))
                        ReportCount += 1
                    Next kvp
                End SyncLock
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: GetObjectData: Main Exception: " & ex.Message)
            End Try
        End With
    End Sub

    Friend Function NumberOfReports() As Integer
        'return number of reports
        Return colReports.Count
    End Function

    ''' <summary>
    ''' Returns True only when the report was added; an empty name, a name already present, or a
    ''' Nothing report (which makes reading Name throw into the outer handler) all return False.
    ''' </summary>
    Public Function AddReport(ByRef localReport As ClassReport) As Boolean
        Try
            If localReport.Name = "" Then
                Return False
            End If

            Dim status As Boolean = True
            Try
                SyncLock colReports
                    If (colReports.ContainsKey(localReport.Name) = False) Then
                        colReports.Add(localReport.Name, localReport)
                    Else
                        'Already Exists
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: AddReport: Report Already Exists: Name: " & localReport.Name)
                        ' Returning from inside SyncLock still releases the lock, because the
                        ' language exits the monitor when the block is left.
                        Return False
                    End If
                End SyncLock
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: AddReport: Name: " & localReport.Name & " Exception: " & ex.Message)
                status = False
            End Try
            Return status
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: AddReport: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False for an empty name, an unknown name, or any failure in Shutdown, KillReport or
    ''' Remove.
    ''' </summary>
    Public Function RemoveReport(ReportName As String) As Boolean
        Try
            If (ReportName = "") Then
                Return False
            End If

            Dim status As Boolean = True

            Try
                SyncLock colReports
                    If (colReports.ContainsKey(ReportName)) Then
                        Dim localReport As ClassReport
                        localReport = colReports.Item(ReportName)
                        ' Shutdown runs before KillReport and the entry is only removed after both
                        ' succeed; if either throws, the report stays in the dictionary.
                        localReport.Shutdown()
                        localReport.KillReport()
                        colReports.Remove(ReportName)
                    Else
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: RemoveReport: Report Does Not Exist: Name: " & ReportName)
                        Return False
                    End If
                End SyncLock
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: RemoveReport: Name: " & ReportName & " Exception: " & ex.Message)
                status = False
            End Try
            Return status
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: RemoveReport: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each report's Shutdown and KillReport failures are swallowed without logging so that one
    ''' failing report does not stop the others from being stopped, and the dictionary is emptied
    ''' afterwards in every case.
    ''' </summary>
    Friend Sub KillAll()
        SyncLock colReports
            Dim localReport As ClassReport
            For Each lreport As Object In colReports.Values
                localReport = CType(lreport, ClassReport)
                Try
                    localReport.Shutdown()
                    localReport.KillReport()
                Catch ex As Exception
                End Try
            Next lreport
            Try
                colReports.Clear()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Public Sub ChangeReportName(OldReportName As String, NewReportName As String)
        Try
            SyncLock colReports
                Dim localReport As ClassReport
                Try
                    ' The indexer throws when the old name is missing, which lands in the catch
                    ' below; the Nothing test only covers a key that is present with a Nothing
                    ' value.
                    localReport = colReports.Item(OldReportName)
                    If localReport Is Nothing Then
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: ChangeReportName: Report Does not Exist: OldName: " & OldReportName & " NewName: " & NewReportName)
                        Exit Sub
                    End If
                Catch ex As Exception
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: ChangeReportName: OldName: " & OldReportName & " NewName: " & NewReportName & " Exception: " & ex.Message)
                    Exit Sub
                End Try
                ' Keeping the same name is allowed and simply restarts the report under its
                ' existing key.
                If NewReportName <> OldReportName AndAlso colReports.ContainsKey(NewReportName) Then
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: ChangeReportName: Report Already Exists: OldName: " & OldReportName & " NewName: " & NewReportName)
                    ' The report keeps its old name and is restarted under it.
                    NewReportName = OldReportName
                End If
                'Shutdown The Report
                localReport.Shutdown()
                ' The name is changed only between Shutdown and Startup, so the report is
                ' restarted under its new name before the dictionary is re-keyed.
                localReport.Name = NewReportName
                localReport.Startup()
                Try
                    ' Removing the old key before adding the new one lets an unchanged name be
                    ' removed and re-added without a duplicate-key error.
                    colReports.Remove(OldReportName)
                Catch ex As Exception
                End Try
                Try
                    colReports.Add(NewReportName, localReport)
                Catch ex As Exception
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: ChangeReportName: Cannot Create New Report: OldName: " & OldReportName & " NewName: " & NewReportName & " Exception: " & ex.Message)
                End Try
            End SyncLock
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: ChangeReportName: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Processes every name even after a failure, and returns False if any name was missing or
    ''' failed to stop; an empty array returns False straight away and a Nothing array fails into
    ''' the outer handler.
    ''' </summary>
    Public Function RemoveReports(ReportNames() As String) As Boolean
        Try
            If ReportNames.GetLength(0) < 1 Then
                Return False
            End If
            Dim status As Boolean = True
            SyncLock colReports
                For Each ReportName As String In ReportNames
                    If (colReports.ContainsKey(ReportName)) Then
                        Try
                            Dim localReport As ClassReport
                            localReport = colReports.Item(ReportName)
                            localReport.Shutdown()
                            localReport.KillReport()
                            colReports.Remove(ReportName)
                        Catch ex As Exception
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: ChangeReportName: ReportName: " & ReportName & " Exception: " & ex.Message)
                            status = False
                        End Try
                    Else
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: ChangeReportName: Report Does not Exist: ReportName: " & ReportName)
                        status = False
                    End If
                Next ReportName
            End SyncLock
            Return status
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: RemoveReports: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hands back the live dictionary rather than a copy, and this method takes no lock, so code
    ''' that enumerates the result while other threads change reports would need to SyncLock on the
    ''' returned object.
    ''' </summary>
    Public Function GetReports() As Dictionary(Of String, Object)
        Return colReports
    End Function

    ''' <summary>
    ''' An unknown name makes the indexer throw KeyNotFoundException, which is not caught here and
    ''' reaches the caller.
    ''' </summary>
    Public Function GetReport(ReportName As String) As ClassReport
        SyncLock colReports
            Return colReports(ReportName)
        End SyncLock
    End Function
    Public Function GetReportNames() As String()
        Try
            Dim localReport As ClassReport
            Dim NameList As New List(Of Object)
            SyncLock colReports
                For Each kvp As KeyValuePair(Of String, Object) In colReports
                    localReport = kvp.Value
                    NameList.Add(localReport.Name)
                Next kvp
            End SyncLock

            ' With no reports this declares an array with upper bound -1, which is an empty array,
            ' so callers get zero names rather than Nothing.
            Dim ReportNames(NameList.Count - 1) As String
            If NameList.Count > 0 Then
                ' Names are sorted with the default comparer after the lock is released, for
                ' example reports named B and A come back as A then B.
                NameList.Sort()
                NameList.CopyTo(ReportNames, 0)
            End If
            Return ReportNames

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReports: GetReportNames: Main Exception: " & ex.Message)
            ' On failure an empty array is returned, so callers can always loop over the result.
            Return Array.Empty(Of String)()
        End Try
    End Function

    ''' <summary>
    ''' An empty name does nothing and logs nothing; an unknown name is written to both the error
    ''' log and the transaction log when those are turned on.
    ''' </summary>
    Public Sub TestEmail(localReportName As String)
        Try
            If (localReportName <> "") Then
                Try
                    SyncLock colReports
                        If (colReports.ContainsKey(localReportName)) Then
                            Dim x As ClassReport
                            x = CType(colReports.Item(localReportName), ClassReport)
                            ' The lock is held while the report's TestEmail runs, so adding,
                            ' removing or renaming reports waits until the test finishes.
                            x.TestEmail()
                        Else
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("Reports: TestEmail: Alarm Notification Group " & localReportName & " does not exist")
                            If FENREVELLogs.m_LogTransactionsReports Then FENREVELLogs.LogTransaction("*** Reports: TestEmail: Alarm Notification Group " & localReportName & " does not exist")
                        End If
                    End SyncLock
                Catch ex As Exception
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("Reports: TestEmail: Error Testing Alarm Notification Group Name: " & localReportName & " Exception: " & ex.Message)
                    If FENREVELLogs.m_LogTransactionsReports Then FENREVELLogs.LogTransaction("*** Reports: TestEmail: Error Testing Alarm Notification Group Name: " & localReportName & " Exception: " & ex.Message)
                End Try
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("Reports: TestEmail: Main Exception: " & ex.Message)
            If FENREVELLogs.m_LogTransactionsReports Then FENREVELLogs.LogTransaction("*** Reports: TestEmail: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
