Imports System.Net.Http
Imports Newtonsoft.Json.Linq

''' <summary>
''' Table checks and creation on the account host, over the channel's SnowflakeRestClient: the
''' table is read through the REST API's table resource, and created by running the DDL from
''' SnowflakeDdlGenerator through the SQL API.
''' </summary>
Friend Class SnowflakeObjectClient

    Private ReadOnly m_Client As SnowflakeRestClient

    Friend Sub New(ByVal Client As SnowflakeRestClient)
        m_Client = Client
    End Sub

    ''' <summary>
    ''' 2xx is Exists and 404 is Missing; a denial, another error or a transport failure leaves
    ''' the state Unknown.
    ''' </summary>
    Friend Async Function TableExistsAsync(ByVal Database As String, ByVal SchemaName As String, ByVal Table As String) As Task(Of SnowflakeTableCheck)
        Dim Check As New SnowflakeTableCheck
        Check.QualifiedTable = Database & "." & SchemaName & "." & Table
        Dim PathAndQuery As String = "/api/v2/databases/" & Uri.EscapeDataString(If(Database, "")) &
                                     "/schemas/" & Uri.EscapeDataString(If(SchemaName, "")) &
                                     "/tables/" & Uri.EscapeDataString(If(Table, ""))
        Check.Response = Await m_Client.SendAccountApiAsync(HttpMethod.Get, PathAndQuery, Nothing).ConfigureAwait(False)
        If Check.Response.Success Then
            Check.State = SnowflakeTableState.Exists
        ElseIf Check.Response.NotFound Then
            Check.State = SnowflakeTableState.Missing
        Else
            Check.State = SnowflakeTableState.Unknown
        End If
        Return Check
    End Function

    ''' <summary>Runs the CREATE TABLE for the mapped columns as one SQL API statement.</summary>
    Friend Async Function CreateTableAsync(ByVal Database As String, ByVal SchemaName As String, ByVal Table As String, ByVal Columns As JArray) As Task(Of SnowflakeResponse)
        Dim Ddl As String = SnowflakeDdlGenerator.GenerateCreateTableDDL(Columns, Database, SchemaName, Table)
        If Ddl.StartsWith("--") Then
            ' Nothing to create from: reported like an error of the request itself.
            Dim Refused As New SnowflakeResponse
            Refused.StatusCode = 400
            Refused.ErrorMessage = Ddl.Substring(2).Trim()
            Return Refused
        End If
        Dim Payload As New JObject
        Payload("statement") = Ddl
        Payload("timeout") = 60
        Return Await m_Client.SendAccountApiAsync(HttpMethod.Post, "/api/v2/statements", Payload.ToString(Newtonsoft.Json.Formatting.None)).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' The column names in a table resource's body ("columns": [{"name": ...}]); empty when the
    ''' body holds none or is not JSON.
    ''' </summary>
    Friend Shared Function ColumnNamesFrom(ByVal TableResponse As SnowflakeResponse) As List(Of String)
        Dim Names As New List(Of String)
        If TableResponse Is Nothing Then Return Names
        Dim Payload As JObject = TableResponse.Json()
        If Payload Is Nothing Then Return Names
        Dim Columns As JArray = TryCast(Payload("columns"), JArray)
        If Columns Is Nothing Then Return Names
        For Each Tok As JToken In Columns
            Dim Obj As JObject = TryCast(Tok, JObject)
            If Obj Is Nothing Then Continue For
            Dim Name As String = Obj.Value(Of String)("name")
            If Not String.IsNullOrWhiteSpace(Name) Then Names.Add(Name.Trim())
        Next
        Return Names
    End Function

End Class
