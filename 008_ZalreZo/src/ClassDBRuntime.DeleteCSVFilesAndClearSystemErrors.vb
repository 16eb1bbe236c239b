' Holds the numbered data type list and two maintenance routines that work on the class's shared
' fields. DeleteCSVFiles uses the configured folder, file name, extension and age in days to
' remove old CSV files, and ignores any error. ClearSystemErrors goes through the error flags and
' the per-tunnel error collection, which are set elsewhere in the class. For each active error it
' resets the state and writes one "Removed" log entry, so a second call logs nothing until errors
' are raised again.
Imports System.IO

Partial Public Class ClassDBRuntime


#Region " Public Enums "

	''' <summary>
	''' Each member is given an explicit number, so adding or reordering members does not change the
	''' integer value of an existing member.
	''' </summary>
	Public Enum DataTypeTypes
        DoubleFloatData = 0
        BooleanData = 1
        IntegerData = 2
        StringData = 3
        DateTimeData = 4
        SingleFloatData = 5
		LongInteger = 6
		ShortInteger = 7
        SByteInteger = 8
        NChar = 9
        Varchar = 10
        NVarchar = 11

    End Enum

#End Region

#Region " Private Variables "



#End Region

#Region " Private Methods "

    ''' <summary>
    ''' The cutoff is the current time minus m_RemoveOldCSVFilesDays days. With 7 days at noon, a
    ''' file last written 8 days ago is deleted and one written 6 days ago is kept. With 0 days the
    ''' cutoff is now, so almost every matching file goes. A missing or unreadable folder is caught
    ''' by the outer Try, and the method returns without reporting anything.
    ''' </summary>
    Private Sub DeleteCSVFiles()
        Try
            Dim FileDate As Date = DateTime.Now.AddDays(-m_RemoveOldCSVFilesDays)
            Dim pathForCSVName As String = m_PathForCSVFileName
            Dim nameOfCSVFile As String = m_CSVFileName
            Dim dirInfo As New DirectoryInfo(pathForCSVName)
            ' The name and extension are joined around a wildcard. For example, "Log" and ".csv"
            ' give the search pattern "Log*.csv", so only files in that one folder whose names
            ' start with the configured name are checked.
            For Each Fi As FileInfo In dirInfo.GetFiles(nameOfCSVFile & "*" & m_CSVFileNameExtension)
                ' The comparison is strictly less-than, so a file whose last write time equals the
                ' cutoff is kept.
                If Fi.LastWriteTime < FileDate Then
                    Dim FileName As String = Fi.FullName
                    ' Each delete has its own Try, so a locked or already removed file is skipped
                    ' and the loop moves on to the remaining files.
                    Try
                        IO.File.Delete(FileName)
                    Catch ex As exception
                    End Try
                End If
                Dim FileName2 As String = Fi.FullName
            Next
        Catch ex As exception
        End Try
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' On a single-line If, both statements after the colon run only when the flag is set. Each
    ''' active flag is therefore set back to False and logged once. The log entries are written in
    ''' the order of these checks.
    ''' </summary>
    Friend Sub ClearSystemErrors()
        ' Only this entry uses the stack-logging call, with True as its second argument. It passes
        ' a StackFrame for the current method, with file information requested.
        If m_SystemErrorLinux01 Then m_SystemErrorLinux01 = False : OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Linux", 1, "ClassDBRuntime: Removed", False, False, "", New StackFrame(0, True))
        If m_SystemErrorSetParameters3 Then m_SystemErrorSetParameters3 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 003", 3, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorSetParameters7 Then m_SystemErrorSetParameters7 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 007", 7, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess2 Then m_SystemErrorProcess2 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 002", 2, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess3 Then m_SystemErrorProcess3 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 003", 3, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess4 Then m_SystemErrorProcess4 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 004", 4, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorStop1 Then m_SystemErrorStop1 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Stop - 001", 1, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorRefresh1 Then m_SystemErrorRefresh1 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Refresh - 001", 1, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess7 Then m_SystemErrorProcess7 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 007", 7, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess8 Then m_SystemErrorProcess8 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 008", 8, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess9 Then m_SystemErrorProcess9 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 009", 9, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess10 Then m_SystemErrorProcess10 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 010", 10, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess11 Then m_SystemErrorProcess11 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 011", 11, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess12 Then m_SystemErrorProcess12 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 012", 12, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess13 Then m_SystemErrorProcess13 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 013", 13, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess14 Then m_SystemErrorProcess14 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 014", 14, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess15 Then m_SystemErrorProcess15 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 015", 15, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess16 Then m_SystemErrorProcess16 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 016", 16, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess17 Then m_SystemErrorProcess17 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 017", 17, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess18 Then m_SystemErrorProcess18 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 018", 18, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess19 Then m_SystemErrorProcess19 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 019", 19, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorLicense1 Then m_SystemErrorLicense1 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "License - 001", 1, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess20 Then m_SystemErrorProcess20 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 020", 20, "ClassDBRuntime: Removed", False, False, "")
        ' The P22 errors are kept per tunnel, so one "Removed" entry is logged per key, with the
        ' tunnel name passed and the ninth argument True. The dictionary is then emptied, so
        ' repeated calls log nothing further for these keys.
        If m_SystemErrorProcess22List.Count > 0 Then 'remove P22, Tunn Error
            For Each TunnelName As String In m_SystemErrorProcess22List.Keys
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 022", 22, "ClassDBRuntime: Removed", False, True, TunnelName)
            Next
            ' The collection is cleared after the loop and not inside it, because changing a
            ' dictionary while its Keys are being enumerated throws an exception.
            m_SystemErrorProcess22List.Clear()
        End If

        ' These flags are checked after the per-tunnel entries, so their "Removed" entries come
        ' after the Process - 022 ones in the log.
        If m_SystemErrorProcess23 Then m_SystemErrorProcess23 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 023", 23, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorProcess24 Then m_SystemErrorProcess24 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 024", 24, "ClassDBRuntime: Removed", False, False, "")
        If m_SystemErrorMerlin4 Then m_SystemErrorMerlin4 = False : OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Merlin - 004", 4, "ClassDBRuntime: Removed", False, False, "")

    End Sub

#End Region

End Class
