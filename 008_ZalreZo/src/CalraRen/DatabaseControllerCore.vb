Imports ZalreZo.CalraRen.Messages
Imports ZalreZo.CalraRen

Namespace CalraRen
    Public Class DatabaseControllerCore

        Public Shared Function GetDatabaseData(session As WebRESTSession, q As DatabaseQuery) As List(Of Object)

            Dim strSQL As String = ""

            If q.dtfieldname IsNot Nothing AndAlso q.dtfieldname.Trim = "" Then q.dtfieldname = "DateAndTime"

            If String.IsNullOrWhiteSpace(q.networknode) Then q.networknode = "localhost"

            'Validate FieldNames and FieldDataTypes arrays have same count!
            If (q.fieldnames.Count <> q.datatypes.Count) Then Throw New ApplicationException("FieldNames array length is not the same as the FieldDataTypes")
            Dim dtypes(q.datatypes.Count - 1) As String
            For x As Integer = 0 To q.datatypes.Count - 1
                dtypes(x) = q.datatypes(x)
            Next
            'If the query is direct to SQL then make sure the startdate and enddate are empty and the query
            'string value is filled and then probably just return.
            If q.usedates Then
                If Not String.IsNullOrWhiteSpace(q.query) Then Throw New ApplicationException("Query cannot be used when usedates is true")
                Dim utcstartdate As DateTime = dt1970.AddMilliseconds(q.startdate).ToLocalTime
                Dim utcenddate As DateTime = dt1970.AddMilliseconds(q.enddate).ToLocalTime
                If utcstartdate >= utcenddate Then Throw New ApplicationException("StartDate must be less than EndDate")
                strSQL = "WHERE " & q.dtfieldname & " Between '" & Format(utcstartdate, OASDataLog.SQLDateFormat) & "' And '" & Format(utcenddate, OASDataLog.SQLDateFormat) & "'"
            Else
                If String.IsNullOrWhiteSpace(q.query) Then Throw New ApplicationException("Query must be included when usedates is false to prevent all data from being retrieved")
                strSQL = q.query
                If Not strSQL.ToUpper.Trim.StartsWith("WHERE") Then strSQL = "WHERE " & strSQL
            End If
            If Not String.IsNullOrEmpty(strSQL) Then q.query = strSQL
            Dim strID As String = Guid.NewGuid.ToString
            Dim args(14) As Object
            args(0) = 1
            args(1) = session.Username
            args(2) = session.CryptPassword
            args(3) = strID
            args(4) = q.provider
            args(5) = q.server
            args(6) = q.db
            args(7) = q.tableview
            If q.dbuser = "" And q.dbpass = "" Then
                args(8) = True
                args(9) = ""
                args(10) = ""
            Else
                args(8) = False
                args(9) = q.dbuser
                args(10) = q.dbpass
            End If
            args(11) = q.fieldnames.ToArray
            args(12) = q.query
            args(13) = q.dtfieldname
            args(14) = q.datatypes.ToArray
            q.dtoffset = q.dtoffset * 3600000  'Convert hours to milliseconds
            Dim data() As Object = OASTrends.GetDatabaseData(args)
            If data Is Nothing Then
                LogSystemErrorWithStack(0, True, "REST", "GetDatabaseData", "Main", 3, "Exception: Error obtaining Database Data.  Value returned was null.", False, False, "", New StackFrame(0, True))
                REST_SystemError_GetDatabaseData_03 = True
                Throw New ApplicationException("Error obtaining Database Data.  Value returned was null.")
            ElseIf CStr(data(0)) = "Success" AndAlso data.Length = 2 AndAlso data(1).GetType Is GetType(DataTable) Then
                Dim inputtable As DataTable = data(1)
                Dim lstfieldnames As New List(Of String)
                Dim lstvalues As New List(Of Object)
                'New for v4.4.5 - allows the user to specify the name of the first (primary) date time field when selecting data.  V4.4.5 introduces processing of data in different timezones by saving the UTC offset at the time of the creation of the data.  The first value is used to extract data.  need to support this using human readable syntax.

                If String.IsNullOrWhiteSpace(q.dtfieldname) Then q.dtfieldname = "DateAndTime"
                'First build a list of all column names including 'DateAndTime' renamed to the one specified in the parameters of the request or DateAndTime where nothing is specified
                For Each col As DataColumn In inputtable.Columns
                    Dim name As String = col.ColumnName
                    If name = "Date/Time" Then name = q.dtfieldname 'If field name is Date/Time then GetDatabaseData() returned the default DT field name.
                    lstfieldnames.Add(name)
                Next
                lstvalues.Add(lstfieldnames.ToArray)
                If inputtable.Rows IsNot Nothing AndAlso inputtable.Rows.Count > 0 Then
                    Dim iconv As Boolean = False
                    For Each Row As DataRow In inputtable.Rows
                        Dim lstItems() As Object = Row.ItemArray

                        Dim itm As Object
                        Dim index As Integer = 0
                        For Each itm In lstItems
                            Dim itmType As Type = itm.GetType

                            If lstItems(index) Is DBNull.Value Then
                                lstItems(index) = Nothing
                            ElseIf itmType Is GetType(System.DateTime) OrElse (index > 0 AndAlso q.datatypes(index - 1) = "DateTimeData") Then
                                'First check if any incolumns are set to DateTime.  This will be true if the 'DateTimeData' tag is an input
                                Dim v As DateTime = DirectCast(itm, DateTime)
                                'Correct for ZalreZo v4.4.5 and higher, we need to save the UTCOffset (current in XML file processing)
                                If v.Kind <> DateTimeKind.Utc Then lstItems(index) = (v.ToUniversalTime() - dt1970).TotalMilliseconds + q.dtoffset Else lstItems(index) = (v - (dt1970)).TotalMilliseconds + q.dtoffset
                            Else
                                If index > 0 Then 'We need to resolve the data type since we are logging real data
                                    Try
                                        Select Case q.datatypes(index - 1)
                                            Case "BooleanData" : lstItems(index) = Convert.ToBoolean(lstItems(index))
                                            Case "DoubleFloatData" : lstItems(index) = Convert.ToDouble(lstItems(index))
                                            Case "IntegerData" : lstItems(index) = Convert.ToInt32(lstItems(index))
                                            Case "LongInteger" : lstItems(index) = Convert.ToInt64(lstItems(index))
                                            Case "SByteInteger" : lstItems(index) = Convert.ToSByte(lstItems(index))
                                            Case "ShortInteger" : lstItems(index) = Convert.ToInt16(lstItems(index))
                                            Case "SingleFloatData" : lstItems(index) = Convert.ToSingle(lstItems(index))
                                            Case "StringData" : lstItems(index) = Convert.ToString(lstItems(index))
                                        End Select
                                    Catch ex As Exception
                                        If Not iconv Then
                                            LogSystemErrorWithStack(0, True, "REST", "GetDatabaseData", "Main", 2, "Exception: Error casting data for type: " & q.datatypes(index - 1), False, False, "", New StackFrame(0, True))
                                            REST_SystemError_GetDatabaseData_02 = True
                                        End If
                                        lstItems(index) = Nothing
                                        iconv = True
                                    End Try
                                End If
                            End If
                            index += 1
                        Next
                        lstvalues.Add(lstItems)
                    Next
                End If
                'Add code to return the error message once only when the error routine was faulting and resolved to a non error state
                'once it resolved the second time when the message is suppressed it is reset if it was originally set.
                'In this way this error will log the first time it occurs (event log) but not (hopefully not ever) flood the event log with offending exceptions.
                If REST_SystemError_GetDatabaseData_02 Then
                    REST_SystemError_GetDatabaseData_02 = False
                    LogSystemError(0, False, "REST", "GetDatabaseData", "Main", 2, "OK", False, False, "")
                End If
                'This is to allow unset of the error once the notification of not being able to connect to the database is unset.
                If REST_SystemError_GetDatabaseData_03 Then
                    REST_SystemError_GetDatabaseData_03 = False
                    LogSystemError(0, False, "REST", "GetDatabaseData", "Main", 3, "OK", False, False, "")
                End If

                If m_LogTransactionsReadDB Then
                    If lstvalues.Count > 0 Then
                        Dim sbout As New Text.StringBuilder
                        sbout.AppendLine("REST API call data returned:")

                        For Each valueArray As Object() In lstvalues
                            Dim isFirstItem As Boolean = True ' Track the first item to handle the separator logic

                            For Each itm As Object In valueArray
                                If Not isFirstItem Then ' Add the separator only if it's not the first item
                                    sbout.Append(", ")
                                End If

                                If itm Is Nothing Then
                                    ' Handle the case where an item is Nothing
                                    sbout.Append("null")
                                Else
                                    Try
                                        sbout.Append(itm.ToString())
                                    Catch ex As Exception
                                        ' If ToString fails, just append "null"
                                        sbout.Append("null")
                                    End Try
                                End If

                                isFirstItem = False ' After the first item, set the flag to false
                            Next

                            sbout.AppendLine() ' Adds a newline after each row
                        Next
                        LogCustomString("ReadDB" & strID, sbout.ToString)



                    Else
                        LogCustomString("ReadDB" & strID, "REST API call returned no rows.")
                    End If
                End If

                Return lstvalues
            Else
                LogSystemErrorWithStack(0, True, "REST", "GetDatabaseData", "Main", 2, "Exception: An unexpected error occured accessing data.", False, False, "", New StackFrame(0, True))
                REST_SystemError_GetDatabaseData_02 = True
                Throw New ApplicationException("An unexpected error occured accessing data.")
            End If
        End Function
    End Class
End Namespace
