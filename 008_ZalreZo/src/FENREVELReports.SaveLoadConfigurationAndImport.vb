' Saves the shared Reports collection to a file with BinaryFormatter, loads a file back in place
' of the current collection, and puts caller checks in front of loading and CSV import. The Secure
' entry points compare CheckInstanceGUID with NewStartInstanceGUID and ask
' FENREVELUsers.ValidUserID for the needed permission, except on a load with localMasterOverride
' set; they then hand over to a local worker that does the file or import work. The save and load
' workers answer with a one-element "Success" array or with "Error" plus a message, while the CSV
' entry passes on whatever localCSVImportReports returns. A successful save or load records its
' path in m_LastUsedReportConfigurationFilePath.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Newtonsoft.Json

Partial Friend Class OASReports

    ''' <summary>
    ''' Writes Reports to ConfigurationFilePath exactly as given: unlike the load, no ConfigFiles
    ''' prefix, directory check or .Reports extension is applied here. FileMode.Create replaces any
    ''' existing file, so its old content is gone as soon as the stream opens, before serialization
    ''' starts.
    ''' </summary>
    Private Shared Function localSaveReportConfiguration(ConfigurationFilePath As String) As String()
        ' Index 0 holds the status and index 1 the message; the success path shrinks the array to
        ' one element, so callers may read index 1 only when index 0 is "Error".
        Dim response(1) As String
        Dim m_ReportsFileStream As FileStream
        Try
            Try
                m_ReportsFileStream = New FileStream(ConfigurationFilePath, System.IO.FileMode.Create)
                Dim formatter As BinaryFormatter = New BinaryFormatter()
                formatter.Binder = TypeOnlyBinder.Default
                ' Every object reachable from Reports is written; if a type in that graph can't be
                ' serialized, Serialize throws and the inner Catch turns that into the Error pair.
                formatter.Serialize(m_ReportsFileStream, Reports)
                m_ReportsFileStream.Close()
                m_LastUsedReportConfigurationFilePath = ConfigurationFilePath
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("SaveReportConfiguration: Exception")
                Try
                    If m_ReportsFileStream IsNot Nothing Then m_ReportsFileStream.Close()
                Catch ex2 As Exception
                End Try
                response(0) = "Error"
                response(1) = "Error Saving Report Configuration"
                Return response
            End Try

            ' ReDim without Preserve drops the second element, so a successful save returns the
            ' single element "Success".
            ReDim response(0)
            response(0) = "Success"
            Return response
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localSaveReportConfiguration: Main Exception")
            ReDim response(1)
            response(0) = "Error"
            response(1) = "Error saving report configuration"
            Return response
        End Try
    End Function

    ''' <summary>
    ''' Entry point for loading. With localMasterOverride set, both the instance and the permission
    ''' checks are skipped, and the flag is passed on so the worker also skips its directory check.
    ''' </summary>
    Friend Shared Function SecureLoadReportConfiguration(SecUserName As String, SecPasswordEncrypted As String, ConfigurationFilePath As String, localMasterOverride As Boolean, CheckInstanceGUID As String) As String()
        Dim response(1) As String
        Try
            Dim sSQL As String = ""

            ' Example: a CheckInstanceGUID other than NewStartInstanceGUID with
            ' localMasterOverride False is refused, while the same GUID with the override True
            ' gets through.
            If CheckInstanceGUID <> NewStartInstanceGUID And Not localMasterOverride Then
                response(0) = "Error"
                response(1) = "Reports can only be loaded using local configuration application."
                Return response
            End If

            '----- If not local or Master Override, validate User Security Access -----
            If Not localMasterOverride AndAlso Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "LoadReportConfiguration", sSQL, False) Then
                response(0) = "Error"
                response(1) = "Invalid Security Access for Loading Report Configuration" & vbCrLf & vbCrLf & sSQL
                Return response
            End If

            Return localLoadReportConfiguration(ConfigurationFilePath, localMasterOverride)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureLoadReportConfiguration: Main Exception: " & ex.Message)
            response(0) = "Error"
            response(1) = "Error Loading Report Configuration"
            Return response
        End Try
    End Function

    Private Shared Function localLoadReportConfiguration(ConfigurationFilePath As String, localMasterOverride As Boolean) As String()
        Dim response(1) As String
        Dim m_ReportsFileStream As System.IO.FileStream
        Try
            ' Blank names and the bare name "ConfigFiles" are rejected before any path is
            ' resolved, and the current reports stay as they are.
            If ConfigurationFilePath = "" Then
                response(0) = "Error"
                response(1) = "Cannot Load Report Configuration, File Name is Blank"
                Return response
            End If

            If ConfigurationFilePath = "ConfigFiles" Then
                response(0) = "Error"
                response(1) = "Cannot Load Report Configuration, File Name is not specified"
                Return response
            End If

            '----- Check for Relative Path Sent with File Save/Load Request -----
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ' Remove(0, 12) drops the 11 characters of "ConfigFiles" plus the slash after
                ' them. Example: "ConfigFiles/Line1" becomes configFilesDir, the system separator
                ' and "Line1", which then gains ".Reports" below. The prefix test is
                ' case-sensitive, so "configfiles\Line1" is not rewritten here.
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            If ConfigurationFilePath.StartsWith("\") AndAlso Not ConfigurationFilePath.StartsWith("\\") Then
                ' A single leading backslash means a path under baseDir, so "\Data\A.Reports"
                ' becomes baseDir followed by "Data\A.Reports"; a path starting with "\\" is left
                ' alone.
                ConfigurationFilePath = FENREVELSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If
            ' A plain name with no directory separator, such as "Plant", is placed in
            ' configFilesDir before the extension step.
            If ConfigurationFilePath.LastIndexOf(System.IO.Path.DirectorySeparatorChar) < 0 Then ConfigurationFilePath = FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath

            ' The extension test ignores case, so "Plant.REPORTS" is kept as it is, while
            ' "Plant.txt" becomes "Plant.txt.Reports".
            If ConfigurationFilePath.ToLower.EndsWith(".reports") = False Then
                ConfigurationFilePath &= ".Reports"
            End If

            ' As a save, a load asked by a user reads only a file of the ConfigFiles directory.
            If Not localMasterOverride AndAlso ConfigurationFilePath.ToLower <> OASConvert.SetConfigFilePath(ConfigurationFilePath, ".Reports").ToLower Then
                ' Without the override, the load goes on only when the resolved path equals,
                ' ignoring case, what OASConvert.SetConfigFilePath returns for it with the
                ' .Reports extension.
                response(0) = "Error"
                response(1) = "File must be loaded from " & FENREVELSystem.configFilesDir & " directory with file extension .Reports"
                Return response
            End If

            Try

                m_ReportsFileStream = New FileStream(ConfigurationFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                ' The current reports are shut down only once the file is open, so a missing or
                ' unreadable file leaves them as they were.
                If Reports IsNot Nothing Then Reports.KillAll()
                Dim formatter As BinaryFormatter = New BinaryFormatter()
                formatter.Binder = TypeOnlyBinder.Default
                ' If the file holds something other than a ClassReports, CType throws and the
                ' inner Catch returns Error. A file that opens but fails at this point has already
                ' gone through KillAll, and Reports is not reassigned.
                Reports = CType(formatter.Deserialize(m_ReportsFileStream), ClassReports)
                m_ReportsFileStream.Close()
                m_LastUsedReportConfigurationFilePath = ConfigurationFilePath
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("LoadReportConfiguration: Exception")
                Try
                    If m_ReportsFileStream IsNot Nothing Then m_ReportsFileStream.Close()
                Catch ex2 As Exception
                End Try
                '----- Build Response Array -----
                response(0) = "Error"
                response(1) = "Error Loading Report Configuration"
                Return response
            End Try

            '----- Build Response Array -----
            ReDim response(0)
            response(0) = "Success"
            Return response
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localLoadReportConfiguration: Main Exception")
            ReDim response(1)
            response(0) = "Error"
            response(1) = "Error loading report configuration"
            Return response
        End Try
    End Function

    Friend Shared Function SecureCSVImportReports(SecUserName As String, SecPasswordEncrypted As String, ReportStrings() As String, CheckInstanceGUID As String) As String()
        Dim response(1) As String
        Try
            Dim sSQL As String = ""

            ' Unlike the load, there is no master override here, so a matching instance GUID is
            ' required on every call.
            If CheckInstanceGUID <> NewStartInstanceGUID Then
                response(0) = "Error"
                response(1) = "Reports can only be added or updated using local configuration application."
                Return response
            End If

            ' Both the AddReport and the SetReportParameter permissions are required and are
            ' checked in that order; one sSQL variable is handed to both checks.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddReport", sSQL, False) Then
                response(0) = "Error"
                response(1) = "Invalid Security Access for Adding Report" & vbCrLf & vbCrLf & sSQL
                Return response
            End If

            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetReportParameter", sSQL, False) Then
                response(0) = "Error"
                response(1) = "Invalid Security Access for Setting Report Parameters" & vbCrLf & vbCrLf & sSQL
                Return response
            End If

            ' If ReportStrings is Nothing, the worker fails on its first read, and the exception
            ' comes back to the Catch below as "Error performing CSV Import for Reports".
            Return localCSVImportReports(ReportStrings, CheckInstanceGUID)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureCSVImportReports: Main Exception: " & ex.Message)
            response(0) = "Error"
            response(1) = "Error performing CSV Import for Reports"
            Return response
        End Try
    End Function

End Class
