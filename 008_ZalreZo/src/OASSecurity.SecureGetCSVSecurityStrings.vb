' Exports every security group as CSV text after checking that the caller holds both the
' security-group-names and security-parameter permissions. The groups are copied into a key-sorted
' list, and each group becomes one delimited row of flags, priorities and a dashboard level, with
' the "Default" group written first. When a base file name is given, each group also yields a set
' of child CSV files, one per include or disable list. DBNames and Fields grow in lockstep so that
' index i of one matches index i of the other. The result is packed into a
' CSV_DB_With_Fields_Export or a plain object array, depending on UseProtobuf.
Imports BrilaRel
Imports ToolboxVB

Partial Class OASSecurity

    ''' <summary>
    ''' Returns Object because the shape depends on UseProtobuf and baseFileName. With UseProtobuf
    ''' it returns a CSV_DB_With_Fields_Export carrying either CSVDBFields with Success = True, or
    ''' only an ErrorString. Without it, errors come back as the two-element array {"Error",
    ''' message}. With an empty baseFileName the result is a flat string array whose first element
    ''' is "Success", followed by one row per group. With a name it is {"Success", file names,
    ''' per-file string arrays}. Every exception is caught and turned into a generic error result of
    ''' the matching shape.
    ''' </summary>
    Friend Shared Function SecureGetCSVSecurityStrings(SecUserName As String, SecPasswordEncrypted As String, baseFileName As String, UseProtobuf As Boolean) As Object

        Try

            'Secure the Command
            Dim ErrString As String = ""
            ' Two separate permission checks must both pass, so a user allowed to list group names
            ' but not to read parameters is still refused. On failure the text that ValidUserID
            ' put into ErrString is appended after a blank line, and the error is shaped to match
            ' UseProtobuf.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSecurityGroupNames", ErrString, True) Then
                If UseProtobuf Then Return New CSV_DB_With_Fields_Export With {.ErrorString = ("Invalid Security Access for Obtaining Security Group Names" & vbCrLf & vbCrLf & ErrString)}
                Return {"Error", "Invalid Security Access for Obtaining Security Group Names" & vbCrLf & vbCrLf & ErrString}
            End If
            ' ErrString is passed ByRef again. If the first check passed, whatever it left in
            ' ErrString is the starting value for this second call.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSecurityParameter", ErrString, True) Then
                If UseProtobuf Then Return New CSV_DB_With_Fields_Export With {.ErrorString = ("Invalid Security Access for Obtaining Security Parameters" & vbCrLf & vbCrLf & ErrString)}
                Return {"Error", "Invalid Security Access for Obtaining Security Parameters" & vbCrLf & vbCrLf & ErrString}
            End If

            ' DBNames holds output file names and Fields holds the String() contents for the file
            ' at the same index. Both are appended only in pairs, and the export loop at the end
            ' relies on that pairing.
            Dim DBNames As New List(Of String)
            Dim Fields As New List(Of Object)
            ' VarFields collects the main file: a leading marker or header line, then one row per
            ' exported group.
            Dim VarFields As New List(Of String)

            ' With no base file name, no header row is written. Instead "Success" becomes element
            ' 0, so the flat array returned later already has the success marker in front of the
            ' rows.
            If baseFileName = "" Then
                VarFields.Add("Success")
            Else
                ' The extension is stripped case-insensitively so it can be re-added uniformly.
                ' For example "Groups.CSV" becomes "Groups", giving the main file "Groups.csv" and
                ' children such as "Groups_WriteTagsInclude_Default.csv". A name without ".csv" is
                ' kept whole.
                If baseFileName.ToLower.EndsWith(".csv") Then baseFileName = baseFileName.Substring(0, baseFileName.Length - 4)
                ' The first line of the main file is the header text from CSVSecurityHeaderString.
                ' The rows built below are positional, so their column order is what a reader
                ' matches against this header.
                VarFields.Add(CSVSecurityHeaderString())
            End If

            Dim SecGroup As ClassSecurity
            Dim reccount As Integer = 0

            Dim workstring As String

            ' Copying into a non-generic SortedList orders the groups by key, which gives the
            ' export a stable order. Add throws if the source yields the same key twice; that
            ' exception would fall through to the Catch below.
            Dim RecSet As New SortedList
            For Each r In Securities.GetSecurities
                RecSet.Add(r.Key, r.Value)
            Next
            ' When there are no groups at all, reccount stays 0 and the "Could not obtain Security
            ' Groups" error is returned further down.
            If RecSet.Count > 0 Then
                '  We process the Default group first, then all others
                Dim s As Integer = 0
                Dim i As Integer
                ' Two passes over the same sorted list: pass 0 keeps only the group named exactly
                ' "Default", and pass 1 keeps all the others. With keys Admin, Default and
                ' Operators, the rows come out as Default, Admin, Operators. If no group is named
                ' "Default", pass 0 writes nothing and the others still follow in key order.
                For s = 0 To 1
                    For i = 0 To RecSet.Count - 1
                        ' DirectCast throws if a stored value is not a ClassSecurity. That
                        ' surfaces as the generic export error from the Catch, not as a partial
                        ' result.
                        SecGroup = DirectCast(RecSet.GetByIndex(i), ClassSecurity)
                        If s = 0 Then
                            ' Setting SecGroup to Nothing is the filter: a group not wanted in the
                            ' current pass is simply skipped by the IsNot Nothing test below.
                            If SecGroup.GroupName <> "Default" Then SecGroup = Nothing
                        Else
                            If SecGroup.GroupName = "Default" Then SecGroup = Nothing
                        End If

                        If SecGroup IsNot Nothing Then

                            ' One row is built per group. Each field is followed by CSVDelimiter,
                            ' and the order of these appends fixes the column positions. Inserting
                            ' or moving a line shifts every later column, both in this row and in
                            ' anything that reads it back by position.
                            workstring = ""

                            ' The group name is the only free-text column, so it alone goes
                            ' through FullConvertForExcel. Every other column is a "1"/"0" flag,
                            ' an integer, or one of three fixed words.
                            workstring &= FullConvertForExcel(SecGroup.GroupName) & CSVDelimiter
                            ' Booleans are written as "1" or "0", never as True/False. Most flags
                            ' come from GetEnableFeature with a feature name, but some columns,
                            ' such as this one, read a property of the group directly.
                            workstring &= If(SecGroup.EnableAll, "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("StartRuntime"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("StopRuntime"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetSystemStatus"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("BrowseOPCServers"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetNetworkNodeNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("KillLicense"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("UpdateOASVersion"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetCustomObjectNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetCustomObject"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetCustomObject"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteCustomObject"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("ClearCustomObjects"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("BrowseFiles"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddTagGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteTagGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("RenameTagGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddTag"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteTag"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteAllTags"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetTagGroupNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetTagNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetTagParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetTagParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveTagConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadTagConfiguration"), "1", "0") & CSVDelimiter
                            ' This column and the other *DisableAll columns below come from
                            ' properties, not GetEnableFeature, yet they are still written as 1/0
                            ' in the same row. Their place in the sequence matters as much as the
                            ' feature columns around them.
                            workstring &= If(SecGroup.BrowseTagsDisableAll, "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddDriver"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteDriver"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetDriverNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetDriverParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetDriverParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.DriversDisableAll, "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.ReadTagsDisableAll, "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.WriteTagsDisableAll, "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetTrendPointTagNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetHistoryTagNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.TrendRealTimeDisableAll, "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.TrendHistoryDisableAll, "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetDataLoggingGroupNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddDataLoggingGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteDataLoggingGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetDataLoggingParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetDataLoggingParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveDataLoggingConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadDataLoggingConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetAlarmGroupNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddAlarmsProgrammatically"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteAlarms"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddAlarmComments"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("EditAlarmComments"), "1", "0") & CSVDelimiter
                            ' Alarm priority bounds are written as plain numbers through ToString.
                            ' Each acknowledge, real-time and history block is laid out as min,
                            ' max, then its groups-disable flag.
                            workstring &= SecGroup.AlarmAckMinPriority.ToString & CSVDelimiter
                            workstring &= SecGroup.AlarmAckMaxPriority.ToString & CSVDelimiter
                            workstring &= If(SecGroup.AlarmAckGroupsDisableAll, "1", "0") & CSVDelimiter
                            workstring &= SecGroup.AlarmRealTimeMinPriority.ToString & CSVDelimiter
                            workstring &= SecGroup.AlarmRealTimeMaxPriority.ToString & CSVDelimiter
                            workstring &= If(SecGroup.AlarmRealTimeGroupsDisableAll, "1", "0") & CSVDelimiter
                            workstring &= SecGroup.AlarmHistoryMinPriority.ToString & CSVDelimiter
                            workstring &= SecGroup.AlarmHistoryMaxPriority.ToString & CSVDelimiter
                            workstring &= If(SecGroup.AlarmHistoryGroupsDisableAll, "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetAlarmLoggingGroupNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddAlarmLoggingGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteAlarmLoggingGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetAlarmLoggingParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetAlarmLoggingParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveAlarmLoggingConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadAlarmLoggingConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetAlarmNotificationGroupNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddAlarmNotificationGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteAlarmNotificationGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetAlarmNotificationParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetAlarmNotificationParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveAlarmNotificationConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadAlarmNotificationConfiguration"), "1", "0") & CSVDelimiter
                            ' The dashboard level is written as a word. A value matching none of
                            ' the three cases appends nothing, but the delimiter on the next line
                            ' is still added, so the column is left empty and the row keeps its
                            ' width.
                            Select Case SecGroup.DashboardAccessLevel
                                Case ClassOASProperties.DashboardAccessTypes.Admin
                                    workstring &= "Admin"
                                Case ClassOASProperties.DashboardAccessTypes.Access
                                    workstring &= "Access"
                                Case ClassOASProperties.DashboardAccessTypes.No_x_Access
                                    workstring &= "No Access"
                            End Select
                            workstring &= CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetReportNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddReport"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteReport"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetReportParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetReportParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveReportConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadReportConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetRecipeNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddRecipe"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteRecipe"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetRecipeParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetRecipeParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveRecipeConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadRecipeConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetDataRouteGroupNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddDataRouteGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteDataRouteGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetDataRouteParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetDataRouteParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveDataRouteConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadDataRouteConfiguration"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetUDPBroadcastIPAddresses"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddUDPBroadcastIPAddress"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteUDPBroadcastIPAddress"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetUDPBroadcastParameters"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetUDPBroadcastParameters"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveUDPBroadcast"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadUDPBroadcast"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddRemoteSCADAHostServers"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("DeleteRemoteSCADAHostServers"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetRemoteSCADAHostServers"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetRemoteSCADAHostServers"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveRemoteSCADAHostServers"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadRemoteSCADAHostServers"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetSecurityGroupNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddSecurityGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("RemoveSecurityGroup"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetSecurityParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetSecurityParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetSecurityUserNames"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("AddUser"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("RemoveUser"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetUserParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetUserParameter"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveSecurity"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadSecurity"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SetOptions"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("GetOptions"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("SaveOptions"), "1", "0") & CSVDelimiter
                            workstring &= If(SecGroup.GetEnableFeature("LoadOptions"), "1", "0") & CSVDelimiter
                            ' The row ends with the literal "Last Column" and no delimiter after
                            ' it. The final real value therefore keeps a delimiter, and the row
                            ' ends with this fixed marker text.
                            workstring &= "Last Column"

                            VarFields.Add(workstring)
                            ' reccount counts rows actually written. Zero at the end, whether
                            ' because there were no groups or because nothing passed the filters,
                            ' produces the error result instead of an empty export.
                            reccount += 1
                            ' Child files are produced only when a base name was supplied. With an
                            ' empty name the export is just the flat row array.
                            If baseFileName <> "" Then
                                Dim strings As New List(Of String)
                                Dim oneString As String
                                '  Now add the child files
                                DBNames.Add(baseFileName & "_ReadTagsDisable_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.ReadTagsDisableList
                                    strings.Add(oneString)
                                Next
                                ' ToArray takes a separate array before Clear, so the one scratch
                                ' list can be reused for every child file without earlier files
                                ' losing their contents. Adding to Fields right after DBNames
                                ' keeps the two lists index-aligned.
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_ReadTagsInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.ReadTagsIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_ReadTagsThatStartWithDisable_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.ReadTagsThatStartWithDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_ReadTagsThatStartWithInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.ReadTagsThatStartWithIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                ' Write-tag lists follow the same pattern and the same "Tag"
                                ' header as the read-tag lists above.
                                DBNames.Add(baseFileName & "_WriteTagsDisable_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.WriteTagsDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_WriteTagsInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.WriteTagsIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_WriteTagsThatStartWithDisable_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.WriteTagsThatStartWithDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_WriteTagsThatStartWithInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.WriteTagsThatStartWithIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                ' Browse has only "ThatStartWith" include and disable lists here.
                                ' There is no plain browse list file, matching the single
                                ' BrowseTagsDisableAll flag in the row.
                                DBNames.Add(baseFileName & "_BrowseTagsThatStartWithDisable_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.BrowseTagsThatStartWithDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_BrowseTagsThatStartWithInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.BrowseTagsThatStartWithIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_TrendRealTimeDisable_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.TrendRealTimeDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_TrendRealTimeInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Tag")
                                For Each oneString In SecGroup.TrendRealTimeIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_TrendHistoryDisable_" & SecGroup.GroupName & ".csv")
                                ' Trend-history lists use the header "Field Name", not "Tag". A
                                ' reader of these child files must check the header per file type,
                                ' not assume a tag column.
                                strings.Add("Field Name")
                                For Each oneString In SecGroup.TrendHistoryDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_TrendHistoryInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Field Name")
                                For Each oneString In SecGroup.TrendHistoryIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_AlarmAckGroupsDisable_" & SecGroup.GroupName & ".csv")
                                ' The three alarm areas (acknowledge, real-time, history) each get
                                ' a disable and an include file, with the header "Alarm Group".
                                strings.Add("Alarm Group")
                                For Each oneString In SecGroup.AlarmAckGroupsDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_AlarmAckGroupsInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Alarm Group")
                                For Each oneString In SecGroup.AlarmAckGroupsIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_AlarmRealTimeGroupsDisable_" & SecGroup.GroupName & ".csv")
                                strings.Add("Alarm Group")
                                For Each oneString In SecGroup.AlarmRealTimeGroupsDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_AlarmRealTimeGroupsInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Alarm Group")
                                For Each oneString In SecGroup.AlarmRealTimeGroupsIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_AlarmHistoryGroupsDisable_" & SecGroup.GroupName & ".csv")
                                strings.Add("Alarm Group")
                                For Each oneString In SecGroup.AlarmHistoryGroupsDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_AlarmHistoryGroupsInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Alarm Group")
                                For Each oneString In SecGroup.AlarmHistoryGroupsIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_DriversThatStartWithDisable_" & SecGroup.GroupName & ".csv")
                                ' Driver lists use the header "Driver" and, like browse, only the
                                ' "ThatStartWith" variants are written.
                                strings.Add("Driver")
                                For Each oneString In SecGroup.DriversThatStartWithDisableList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                                DBNames.Add(baseFileName & "_DriversThatStartWithInclude_" & SecGroup.GroupName & ".csv")
                                strings.Add("Driver")
                                For Each oneString In SecGroup.DriversThatStartWithIncludeList
                                    strings.Add(oneString)
                                Next
                                Fields.Add(strings.ToArray)
                                strings.Clear()

                            End If
                        End If
                    Next
                Next

            End If

            ' Success path. reccount counts group rows, so this branch always has at least one
            ' data row in VarFields.
            If reccount > 0 Then
                If UseProtobuf Then
                    ' The main file is appended last, after all child files, so it is always the
                    ' final entry. With an empty baseFileName its name is just ".csv" and its
                    ' first string is "Success", not a header, because no child files or header
                    ' were created in that case.
                    DBNames.Add(baseFileName & ".csv")
                    Fields.Add(VarFields.ToArray)
                    ' VB array bounds are upper indexes, so DBNames.Count - 1 gives exactly one
                    ' slot per file. For example, two groups with a base name give 2 × 22 child
                    ' files plus the main file = 45 slots.
                    Dim CSVDBFields(DBNames.Count - 1) As CSV_DB_Fields
                    For i As Integer = 0 To DBNames.Count - 1
                        Dim CSV_DB_Fields As New CSV_DB_Fields
                        CSV_DB_Fields.DBName = DBNames(i)
                        ' The cast holds because every Fields entry was produced by List(Of
                        ' String).ToArray, which returns String().
                        CSV_DB_Fields.CSVStrings = DirectCast(Fields(i), String())
                        CSVDBFields(i) = CSV_DB_Fields
                    Next
                    Return New CSV_DB_With_Fields_Export With {.CSVDBFields = CSVDBFields, .Success = True}
                Else
                    If baseFileName = "" Then
                        ' Flat form: element 0 is "Success" and each later element is one group
                        ' row, Default first if present.
                        Return VarFields.ToArray
                    Else
                        DBNames.Add(baseFileName & ".csv")
                        Fields.Add(VarFields.ToArray)
                        ' Three-part result: element 0 is "Success", element 1 is the String() of
                        ' file names, element 2 is an Object() of String() contents. Element 2 at
                        ' index i belongs to element 1 at index i, and the main file is last in
                        ' both.
                        Return New Object() {"Success", DBNames.ToArray, Fields.ToArray}
                    End If
                End If
            Else
                ' No rows were written. In both result shapes the caller gets an error, not an
                ' empty success.
                If UseProtobuf Then
                    Return New CSV_DB_With_Fields_Export With {.ErrorString = "Could not obtain Security Groups"}
                Else
                    Return {"Error", "Could not obtain Security Groups"}
                End If
            End If


        Catch ex As Exception
            ' The exception text goes only to the log, and only when error logging is enabled. The
            ' caller receives a fixed message, in the protobuf object or the {"Error", message}
            ' array, without exception details.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetCSVSecurityStrings: Main Exception: " & ex.Message)
            If UseProtobuf Then
                Return New CSV_DB_With_Fields_Export With {.ErrorString = "Error Obtaining Security CSV Export"}
            Else
                Return {"Error", "Error Obtaining Security CSV Export"}
            End If
        End Try

    End Function

End Class
