Imports System.IO
Imports Xunit
Imports ZalreZo

''' <summary>
''' A trend history read of a CSV logging group, laid out as ClassDBs.HistoryChartData queues it
''' and as ClassOPCSystemsDatabase.SetReadDBs starts it, on the engine started in this process.
''' </summary>
<Collection("Engine")>
Public Class ReadDBTests
    Implements IClassFixture(Of EngineFixture)

    ' A group logged every 10 s (rows at 2, 12 and 22 s), read over 0 to 40 s in 10 s intervals:
    ' each row lands in its own interval, and the last value is held while it is within the
    ' group's 10 s rate of an interval start.
    <Fact>
    Public Sub CsvHistoryIntervalsHoldEachRowInItsOwnInterval()
        Dim folder = Path.Combine(Path.GetTempPath(), "ReadDB" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            File.WriteAllLines(Path.Combine(folder, "Line.csv"), {"DateAndTime,Speed",
                "2026-01-01 00:00:02.000,1", "2026-01-01 00:00:12.000,2", "2026-01-01 00:00:22.000,3"})
            Dim p(67) As Object
            p(0) = 12 : p(1) = 1 : p(2) = "chartLine" : p(3) = "chart" : p(4) = "DateAndTime"
            p(5) = False : p(6) = "" : p(7) = False : p(8) = "" : p(9) = False : p(10) = ""
            p(11) = New String() {"Speed"}
            p(12) = New Integer() {CInt(ClassOASProperties.DataTypeDBTypes.DoubleFloatData)}
            p(13) = New String() {"Line.Speed"}
            p(14) = New Integer() {CInt(TypeOfStatProcessTypes.LastSample)}
            p(15) = True : p(16) = folder & Path.DirectorySeparatorChar : p(17) = "Line"
            For i = 18 To 23 : p(i) = False : Next
            p(24) = "," : p(25) = False : p(26) = 0 : p(27) = "" : p(28) = "" : p(29) = "" : p(30) = False
            p(31) = "" : p(32) = "" : p(33) = 1
            p(34) = "2026-01-01 00:00:00" : p(35) = "2026-01-01 00:00:40" : p(36) = 40.0
            p(37) = False : p(38) = 10.0 : p(39) = 4 : p(40) = 10.0 : p(41) = 4 : p(42) = False
            p(43) = False : p(44) = "" : p(45) = ".csv"
            For i = 46 To 65 : p(i) = 0 : Next
            p(66) = "yyyy-MM-dd" : p(67) = "HH:mm:ss.fff"

            Dim read As New ClassReadDB(p)

            Assert.True(read.DataReady)
            Dim r = read.ResultData
            ' 12 header slots and 3 per field come before one value per interval.
            Assert.Equal(5, CInt(r(3)))
            Assert.Equal({1.0, 2.0, 3.0, 3.0, 3.0}, Enumerable.Range(0, 5).Select(Function(n) CDbl(r(15 + n))).ToArray())
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ' A field name cleaned for SQL Server when the group does not log to a database (CSV) is
    ' returned bare, as no wrap characters apply.
    <Fact>
    Public Sub FieldNameForSqlServerNotLoggedToDBStaysBare()
        Assert.Equal("Tank 1", OASDataLog.CleanDBFieldName("Tank 1", False, DBProviderTypes.SQLServer, False, False, ModuleCommon.CleanDBFieldTypes.Complete))
    End Sub

    ' A SQLite logging connection's delete of the rows before a date (Field ends with its
    ' comparison) removes the older row and keeps the newer one: both are stored as
    ' yyyy-MM-dd text, so the date in the statement must be too, whatever the culture.
    <Fact>
    Public Sub SqliteDeleteManyRecordsRemovesRowsBeforeTheDate()
        Dim file = Path.Combine(Path.GetTempPath(), "DelMany" & Guid.NewGuid().ToString("N") & ".db")
        Dim conn As New ClassSQLiteDatabaseConnection_45()
        Dim deleted As Integer
        Try
            conn.Connect(New ClassDBConnectionProperties() With {.Database = file, .CreateDB = True})
            conn.DBTableComplete = "Readings"
            Assert.True(conn.ExecuteStmt("CREATE TABLE Readings (DateAndTime TEXT, Speed REAL)"))
            Assert.True(conn.ExecuteStmt("INSERT INTO Readings VALUES ('2026-01-15 10:00:00.000000', 1), ('2026-03-15 10:00:00.000000', 2)"))
            deleted = conn.DeleteManyRecords("DateAndTime < ", New Date(2026, 2, 1))
        Finally
            conn.CloseConnection()
            System.Data.SQLite.SQLiteConnection.ClearAllPools()
            IO.File.Delete(file)
        End Try
        Assert.Equal(1, deleted)
    End Sub

    ' A date text with an afternoon time and the p.m. marker (as the en-CA culture writes it)
    ' is read as that afternoon time.
    <Fact>
    Public Sub DateTextWithPmMarkerReadsAsAfternoon()
        Assert.Equal(New Date(2026, 12, 17, 15, 15, 0), New ClassPostgresDatabaseConnection_45().ConvertStringToObject(ClassOASProperties.DataTypeDBTypes.DateTimeData, "2026-12-17 3:15:00 p.m."))
    End Sub
End Class
