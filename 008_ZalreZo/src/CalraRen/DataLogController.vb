' Serves the REST endpoints for data-log groups under the datalog path. Most actions pass the path
' name through RouteValue and hand the session, the body and the networknode and ldc query values
' to DataLogControllerCore, returning its result unchanged. GetGroupData does its own work. It
' turns two millisecond offsets into local dates and fetches logged rows either locally or through
' GetLDCData. It then rebuilds those rows from one flat object array into a JSON array of per-row
' objects keyed by column name. Every failure in that path returns an ObjectResult holding
' Nothing, not an error status.
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OasComEngineBase
Imports System.Web
Namespace CalraRen
Partial Public Class DataLogController
    Inherits RESTControllerBase

    ' POST {domain}:{port}/OPCREST/v2/datalog
    ' Create a new object of this type
    <Route("datalog")> <HttpPost>
    Public Function CreateGroups(<FromBody> groups As List(Of DataLog), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The list body and both node selectors go to the core as received, and the session
        ' supplies the caller's identity.
        Return DataLogControllerCore.CreateGroups(session, groups, networknode, ldc)
    End Function

    ' POST {domain}:{port}/OPCREST/v2/datalog/{name}
    ' Create a new object of this type
    <Route("datalog/{name}")> <HttpPost>
    Public Function CreateGroup(name As String, <FromBody> group As DataLog, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The path segment passes through RouteValue before use, as in each {name} route of this
        ' class.
        name = RouteValue(name)
        Return DataLogControllerCore.CreateGroup(session, name, group, networknode, ldc)
    End Function

    ' PUT {domain}:{port}/OPCREST/v2/datalog
    ' Update object properties
    <Route("datalog")> <HttpPut>
    Public Function UpdateGroups(<FromBody> groups As List(Of DataLog), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return DataLogControllerCore.UpdateGroups(session, groups, networknode, ldc)
    End Function

    ' PUT {domain}:{port}/OPCREST/v2/datalog/{name}
    ' Update object properties
    <Route("datalog/{name}")> <HttpPut>
    Public Function UpdateGroup(name As String, <FromBody> group As DataLog, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        Return DataLogControllerCore.UpdateGroup(session, name, group, networknode, ldc)
    End Function

    ' DELETE {domain}:{port}/OPCREST/v2/datalog/{name}
    <Route("datalog/{name}")> <HttpDelete>
    Public Function DeleteGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        Return DataLogControllerCore.DeleteGroup(session, name, networknode, ldc)
    End Function

    ' GET {domain}:{port}/OPCREST/v2/datalog/{name}
    <Route("datalog/{name}")> <HttpGet>
    Public Function GetGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' Reads give the core the username and encrypted password instead of the session. False
        ' with a name here, against True with an empty name in GetGroups, separates the
        ' single-group read from the list read.
        Return DataLogControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
    End Function

    ' POST {domain}:{port}/OPCREST/v2/datalog/{name}/testconnection
    <Route("datalog/{name}/testconnection")> <HttpPost>
    Public Function TestConnection(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' Only the name and the node selectors reach the core; no body is read.
        Return DataLogControllerCore.TestConnection(session, name, networknode, ldc)
    End Function

    ' POST {domain}:{port}/OPCREST/v2/datalog/{name}/verifytable
    <Route("datalog/{name}/verifytable")> <HttpPost>
    Public Function VerifyTable(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        Return DataLogControllerCore.VerifyTable(session, name, networknode, ldc)
    End Function

    ' GET {domain}:{port}/OPCREST/v2/datalog/{name}/data
    <Route("datalog/{name}/data")> <HttpGet>
    Public Function GetGroupData(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing, <FromQuery> Optional startdate As Long = 0, <FromQuery> Optional enddate As Long = 0) As IActionResult
        name = RouteValue(name)

        'Check for invalid conditions
        If startdate >= enddate Then
            ' startdate and enddate are millisecond offsets. An empty or reversed range, for
            ' example 5000 to 5000, returns a null body before any fetch.
            Return New ObjectResult(Nothing)
        End If

        ' Both offsets count from OASTime.dt1970 and are turned into local time, which is the form
        ' both fetch calls receive.
        Dim sd As Date = OASTime.dt1970.AddMilliseconds(startdate).ToLocalTime
        Dim ed As Date = OASTime.dt1970.AddMilliseconds(enddate).ToLocalTime

        ' The range check is repeated on the converted dates, so the fetch is only reached with sd
        ' earlier than ed.
        If sd >= ed Then
            Return New ObjectResult(Nothing)
        End If

        'Fetch the data
        Dim results As Object()
        ' With neither networknode nor ldc given, the local OASTrends call is used. If either is
        ' set, the same operation is requested by name through GetLDCData, with its arguments
        ' packed in an object array whose leading 1 and empty string are passed as they stand.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            results = OASTrends.SecureGetDataLoggingData(session.Username, session.CryptPassword, name, sd, ed)
        Else
            results = GetLDCData("SecureGetDataLoggingData", {1, "", session.CryptPassword, name, sd, ed}, networknode, ldc)
        End If

        ' A null result, like a non-Success status below, yields the same null body as every other
        ' failure path in this method.
        If results Is Nothing Then
            Return New ObjectResult(Nothing)
        End If

        'Process the results
        If CStr(results(0)) = "Success" Then
            'Load the fetched information
            Dim metadata As Object() = CType(results(1), Object())
            ' metadata holds the counts and the flat cell values; data holds the timestamp flag at
            ' index 0 and the column names at index 1.
            Dim data As Object() = CType(results(2), Object())

            'Sanity checks
            If metadata.GetLength(0) < 4 Then
                Return New ObjectResult(Nothing)
            End If

            ' Index 3 gives the row count and index 4 the column count, which sets both the column
            ' loop bound and the row stride.
            Dim RowCnt As Integer = metadata(3)
            Dim ColCnt As Integer = metadata(4)
            ' Worked example: ColCnt 2 gives DataLoc 7 + 5 + 6 = 18, so the first row's cells
            ' begin at index 18.
            Dim DataLoc As Integer = 7 + 5 + (ColCnt * 3) 'Data starts after reserve information and trend block size
            Dim RowIDX As Integer, ColIDX As Integer

            'Check if the results include the timestamp column
            Dim IncTimeStamp As Boolean = CBool(data(0))

            Dim TempColCnt As Integer = ColCnt

            ' When the timestamp column is excluded, the loop runs one column fewer and every read
            ' shifts right by one, skipping the first slot of each row. When it is included,
            ' TempColCnt equals ColCnt and the offset stays 0.
            Dim ColIdxOffset As Integer = 0
            If IncTimeStamp = False Then
                'Remove the timestamp column from the count
                TempColCnt -= 1
                ColIdxOffset = 1
            End If

            'Load the column names
            Dim TagNames() As String = data(1)

            'Create the json array
            Dim JSONArray As JArray = JArray.Parse("[]")

            'Setup a row by row scan
            Dim RowData As JObject
            ' Rows sit back to back with a stride of ColCnt + 1 cells. For ColCnt 2 and DataLoc 18
            ' with the timestamp included, row 1 reads indexes 21, 22 and 23. With it excluded,
            ' row 1 reads 22 and 23.
            For RowIDX = 0 To RowCnt - 1

                'Generate a new JSON object for the rows
                RowData = JObject.Parse("{}")

                'Scan each of the columns
                For ColIDX = 0 To TempColCnt

                    ' A Nothing cell is written as a JSON null under its column name, so the
                    ' column still appears in that row object.
                    If metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset) Is Nothing Then
                        'Null values
                        RowData.Item(TagNames(ColIDX)) = Nothing
                    Else

                        ' Any exception while reading or converting a cell leaves that cell null
                        ' and continues, so one bad value does not drop the row or the response.
                        Try
                            ' The cell's runtime type code picks its JSON form. Numbers, booleans
                            ' and strings keep their own type, dates become millisecond strings,
                            ' and anything else becomes null.
                            Select Case Type.GetTypeCode(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset).GetType)
                                Case TypeCode.Double
                                    Dim TempGNE As Double = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), Double)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.Single
                                    Dim TempGNE As Single = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), Single)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.Boolean
                                    Dim TempGNE As Boolean = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), Boolean)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.SByte
                                    Dim TempGNE As SByte = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), SByte)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.Byte
                                    Dim TempGNE As Byte = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), Byte)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.Int16
                                    Dim TempGNE As Int16 = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), Int16)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.UInt16
                                    Dim TempGNE As UInt16 = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), UInt16)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.Int32
                                    Dim TempGNE As Int32 = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), Int32)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.UInt32
                                    Dim TempGNE As UInt32 = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), UInt32)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.Int64
                                    Dim TempGNE As Int64 = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), Int64)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.UInt64
                                    Dim TempGNE As UInt64 = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), UInt64)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.String
                                    Dim TempGNE As String = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), String)
                                    RowData.Item(TagNames(ColIDX)) = TempGNE
                                Case TypeCode.DateTime
                                    Dim TempGNE As Date = CType(metadata(DataLoc + (RowIDX * (ColCnt + 1)) + ColIDX + ColIdxOffset), Date)
                                    Dim tempGNE2 As TimeSpan
                                    ' Local and unspecified dates are converted to UTC before
                                    ' OASTime.dt1970 is subtracted; UTC dates are subtracted as
                                    ' they are.
                                    If TempGNE.Kind = DateTimeKind.Local Or TempGNE.Kind = DateTimeKind.Unspecified Then
                                        tempGNE2 = TempGNE.ToUniversalTime.Subtract(OASTime.dt1970)
                                    Else
                                        tempGNE2 = TempGNE.Subtract(OASTime.dt1970)
                                    End If
                                    ' The span is written as a string of whole milliseconds,
                                    ' rounded by the "0" format; for example, 1500.6 ms becomes
                                    ' "1501".
                                    RowData.Item(TagNames(ColIDX)) = tempGNE2.TotalMilliseconds.ToString("0")
                                ' Type codes not listed, such as Decimal or Char, produce null
                                ' instead of failing.
                                Case Else
                                    RowData.Item(TagNames(ColIDX)) = Nothing
                            End Select
                        Catch
                            RowData.Item(TagNames(ColIDX)) = Nothing
                        End Try


                    End If

                Next


                'Append to the array
                JSONArray.Add(RowData)
            Next
            ' Rows are added in fetch order, so the array index matches the row index in the flat
            ' data.
            Return New ObjectResult(JSONArray)
        Else
            'Failure, return the empty array
            Return New ObjectResult(Nothing)
        End If

    End Function

    ' GET {domain}:{port}/OPCREST/v2/datalog
    <Route("datalog")> <HttpGet>
    Public Function GetGroups(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The list read passes True and an empty name to the same core method the single read
        ' uses.
        Return DataLogControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
    End Function

End Class
End Namespace
