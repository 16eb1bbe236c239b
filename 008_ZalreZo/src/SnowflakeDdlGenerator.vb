Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Builds the CREATE TABLE statement for the landing table a column map writes into: one column
''' per mapped fieldName, typed by SnowflakeColumnContracts.SnowflakeTypeFor.
''' </summary>
Friend NotInheritable Class SnowflakeDdlGenerator

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The target parts (Database, Schema, Table) left blank, in that order.
    ''' </summary>
    Friend Shared Function MissingTargetParts(ByVal Database As String, ByVal SchemaName As String, ByVal Table As String) As List(Of String)
        Dim Missing As New List(Of String)
        If String.IsNullOrWhiteSpace(Database) Then Missing.Add("Database")
        If String.IsNullOrWhiteSpace(SchemaName) Then Missing.Add("Schema")
        If String.IsNullOrWhiteSpace(Table) Then Missing.Add("Table")
        Return Missing
    End Function

    ''' <summary>
    ''' A name Snowflake folds to upper case is written bare, so the column matches the mapped
    ''' fieldName in any case; any other name is double-quoted with its quotes doubled.
    ''' </summary>
    Friend Shared Function QuoteIdentifier(ByVal Name As String) As String
        Dim Trimmed As String = (If(Name, "")).Trim()
        If System.Text.RegularExpressions.Regex.IsMatch(Trimmed, "^[A-Za-z_][A-Za-z0-9_$]*$") Then Return Trimmed
        Return """" & Trimmed.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' The table name qualified by the database and schema that are given; blank parts are
    ''' left out.
    ''' </summary>
    Friend Shared Function QualifiedName(ByVal Database As String, ByVal SchemaName As String, ByVal Table As String) As String
        Dim Parts As New List(Of String)
        For Each Part As String In New String() {Database, SchemaName, Table}
            If Not String.IsNullOrWhiteSpace(Part) Then Parts.Add(QuoteIdentifier(Part))
        Next
        Return String.Join(".", Parts)
    End Function

    ''' <summary>
    ''' CREATE TABLE IF NOT EXISTS for the mapped columns. A column map that cannot be read, has
    ''' no named columns or no table name gives a SQL comment saying so instead of a statement.
    ''' A fieldName mapped twice gives one column.
    ''' </summary>
    Friend Shared Function GenerateCreateTableDDL(ByVal Columns As JArray, ByVal Database As String, ByVal SchemaName As String, ByVal Table As String) As String
        If Columns Is Nothing Then Return "-- The column map is empty or is not a JSON array."
        If String.IsNullOrWhiteSpace(Table) Then Return "-- No table name."

        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Lines As New List(Of String)
        For Each Tok As JToken In Columns
            Dim Obj As JObject = TryCast(Tok, JObject)
            If Obj Is Nothing Then Continue For
            Dim FieldName As String = (If(Obj.Value(Of String)("fieldName"), "")).Trim()
            If FieldName.Length = 0 OrElse Not Seen.Add(FieldName) Then Continue For
            Lines.Add("    " & QuoteIdentifier(FieldName) & " " & SnowflakeColumnContracts.SnowflakeTypeFor(Obj))
        Next
        If Lines.Count = 0 Then Return "-- The column map names no columns."

        Dim Sql As New StringBuilder
        Sql.Append("CREATE TABLE IF NOT EXISTS ").Append(QualifiedName(Database, SchemaName, Table)).Append(" (").Append(vbLf)
        Sql.Append(String.Join("," & vbLf, Lines)).Append(vbLf)
        Sql.Append(");")
        Return Sql.ToString()
    End Function

End Class
