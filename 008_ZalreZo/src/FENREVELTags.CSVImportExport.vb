' Provides permission-checked CSV import and export of tags, and each result is a string array
' whose first element is a status such as "Error" or "Success" and whose second element is a
' message. An import is wrapped in a ClassCSVImport, put on the shared m_CSVImportTagsQueue, and
' the caller then polls the shared m_CSVImportTagsResultsHashtable until an entry under that
' import's GUID appears. Producing that entry is left to whatever consumes the queue. An export
' wraps one group name in an array, delegates to localReturnCSVTagStringsProcess and flattens an
' Object() result into strings.
Imports System.Collections.Concurrent
Partial Friend Class OASTags

#Region "CSV Stuff"

#Region "CSV Import"

    Friend Shared Function SecureCSVImport(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagStrings() As String) As String()
        ' Two slots, status then message, used only by the permission-failure and exception paths;
        ' a successful import returns the array produced by localCSVImport instead.
        Dim ReturnStrings(1) As String

        Try

            Dim ErrorString As String = ""

            ' All three permissions (add groups, add tags, set parameters) must pass, and the
            ' first failure returns at once with its own message plus ErrorString.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTagGroup", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Adding Tag Groups" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If

            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTag", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Adding Tags" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If

            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetTagParameter", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Setting Tag Parameters" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If

            ' Blocks until the queued import has a result, with no values, not from the REST API
            ' and without master override.
            Dim returnStrings1() As String = localCSVImport(SecUserName, SecPasswordEncrypted, TagStrings, Nothing, False, False, False, "")

            ' Only a result whose first element is "Success" is recorded, and the second element
            ' is appended to the log text as the import summary.
            If FENREVELLogs.m_LogTransactionsConfig Then
                If returnStrings1 IsNot Nothing AndAlso returnStrings1(0) = "Success" Then
                    FENREVELLogs.LogTransaction("Tags added by User: " & SecUserName & " with CSV Import: " & returnStrings1(1))
                End If
            End If

            If FENREVELLogs.OPCUATracking Then
                If returnStrings1 IsNot Nothing AndAlso returnStrings1(0) = "Success" Then
                    FENREVELLogs.LogCustomString("OPCUATracking", "Tags added by User: " & SecUserName & " with CSV Import: " & returnStrings1(1))
                End If
            End If

            Return returnStrings1

        Catch ex As Exception

            ' Any exception, including one thrown while waiting on the import, is turned into the
            ' generic error pair; the message is logged only when error logging is enabled.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureCSVImport: Main Exception: " & ex.Message)

            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Import"
        End Try

        Return ReturnStrings

    End Function

    Private Shared Function localCSVImport(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagStrings() As String, ByVal Values As Object(), ByVal SetWithValues As Boolean, ByVal FromRESTAPI As Boolean, ByVal localMasterOverride As Boolean, ByVal guidString As String) As String()

        Try

            Dim importGUID As String

            ' Creating the import and enqueuing it happen under the queue's lock, and its
            ' UniqueGUID is captured so the matching result can be found later.
            SyncLock m_CSVImportTagsQueue

                Dim newImport As New ClassCSVImport(SecUserName, SecPasswordEncrypted, TagStrings, Values, SetWithValues, FromRESTAPI, localMasterOverride, guidString)
                importGUID = newImport.UniqueGUID
                m_CSVImportTagsQueue.Enqueue(newImport)

            End SyncLock

            ' Polls every 100 ms until an entry under importGUID appears, so a result posted 250
            ' ms after enqueuing is seen on roughly the third or fourth check. The entry is
            ' removed on reading, so each result is returned once.
            While True

                SyncLock m_CSVImportTagsResultsHashtable

                    If m_CSVImportTagsResultsHashtable.ContainsKey(importGUID) Then
                        Dim ReturnStrings() As String = CType(m_CSVImportTagsResultsHashtable(importGUID), String())
                        m_CSVImportTagsResultsHashtable.Remove(importGUID)
                        Return ReturnStrings
                    End If

                End SyncLock

                Threading.Thread.Sleep(100)

            End While

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localCSVImport: Main Exception: " & ex.Message)

        End Try

        ' Reached only after an exception, and unlike the public callers it returns an empty array
        ' rather than the Error pair.
        Return New String() {}

    End Function

#End Region

#Region "CSV Export"

    Friend Shared Function SecureGetCSVTagStringsByGroup(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroup As String, ByVal DesiredColumns() As String, ByVal CallDirectly As Boolean, Optional ByVal IncludeGroupColumns As Boolean = False) As String()
        Dim ReturnStrings(1) As String

        Try

            Dim ErrorString As String = ""

            ' ErrorString is cleared before each of the three checks, so a failure message carries
            ' only the text from the check that failed.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Obtaining Tag Group Names" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If

            ErrorString = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If

            ErrorString = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Obtaining Tag Parameters" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If

            ' The processing routine accepts a list of groups, so the single requested group is
            ' passed as a one-element array.
            Dim ReferenceGroups(0) As String

            ReferenceGroups(0) = ReferenceGroup

            ' No specific tag names are requested, values come back as strings, and version 1 is
            ' used without protobuf.
            Dim ReturnObject As Object = localReturnCSVTagStrings(SecUserName, SecPasswordEncrypted, ReferenceGroups, DesiredColumns, Nothing, False, 1, CallDirectly, False, IncludeGroupColumns)

            ' A String() result is returned as is, and an Object() result is converted element by
            ' element with Nothing becoming an empty string, so {"A", Nothing, 5} becomes {"A",
            ' "", "5"}.
            If TypeOf ReturnObject Is String() Then
                Return CType(ReturnObject, String())
            ElseIf TypeOf ReturnObject Is Object() Then
                Dim returnObjects() As Object = CType(ReturnObject, Object())
                Dim ReturnStrings1(returnObjects.Length - 1) As String
                For ObjectIndex As Integer = 0 To returnObjects.Length - 1
                    ReturnStrings1(ObjectIndex) = If(returnObjects(ObjectIndex) Is Nothing, "", returnObjects(ObjectIndex).ToString)
                Next
                Return ReturnStrings1
            Else
                ' Any other type goes through CType, and if that cast fails the exception is
                ' caught below and reported as the error pair.
                Return CType(ReturnObject, String())
            End If

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("Tags: SecureGetCSVTagStringsByGroup: Main Exception: " & ex.Message)

            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Obtaining Tag Group Names"

        End Try

        Return ReturnStrings

    End Function

    Private Shared Function localReturnCSVTagStrings(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroups() As String, ByVal DesiredColumns() As String, ByVal TagNamesRequested() As String, ByVal ValuesAsObjects As Boolean, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean, Optional ByVal IncludeGroupColumns As Boolean = False) As Object

        Try

            Return localReturnCSVTagStringsProcess(SecUserName, SecPasswordEncrypted, ReferenceGroups, DesiredColumns, TagNamesRequested, ValuesAsObjects, Version, UseProtobuf, IncludeGroupColumns)

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("Tags: localReturnCSVTagStrings: Main Exception: " & ex.Message)

            ' The error result takes the same shape the caller requested, Object() when
            ' ValuesAsObjects is set and String() otherwise, so the caller's type checks still
            ' find the status in element zero.
            If ValuesAsObjects Then
                Return New Object() {"Error", "Error performing Export for Tags"}
            End If

            Return New String() {"Error", "Error performing CSV Export for Tags"}

        End Try

    End Function

#End Region

#End Region

End Class
