' Builds single-row read queries for one database table from fields registered by tags, and passes
' each value that is read to the tags' update delegates. ClassDatabaseRecord holds normalized
' WHERE and ORDER BY clauses, a comma-separated select list and one
' ClassDriverInterfaceDatabaseUpdate per distinct field. ReadCmdString supplies the SELECT part
' and EndOfString supplies the trailing clauses and a provider-specific row limit. Each update
' object keeps one delegate per tag path and calls them all with a shared seven-slot array.
' ClassDBTagRecordKeys holds per-tag keys, and the DriverInterfaceManager singleton holds shared
' dictionaries, queues and change flags.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Automated_Solutions_ASCommStd
Imports ZalreZo.ModuleCommon
Imports MongoDB.Bson
Imports System.Reflection.Metadata
Imports System.Web
Imports System.Linq
Imports MongoDB.Driver
Imports System.Data.Common

Public Class ClassDatabaseRecord
    Friend TableName As String = ""
    Private m_WhereClause As String = ""
    Private m_OrderByClause As String = ""
    ''' <summary>
    ''' Keyed by field name, so a field read by several tags appears only once in the select list
    ''' and gets one update object.
    ''' </summary>
    Friend ListOfDBTagUpdates As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Kept in the same order as m_SelectFields; AddReadField checks it so that no field is
    ''' selected twice.
    ''' </summary>
    Friend FieldsList As New List(Of Object)
    ''' <summary>
    ''' Comma-separated field list whose quoting depends on the provider, so it must be rebuilt
    ''' through ResetFields if the provider changes.
    ''' </summary>
    Private m_SelectFields As String = ""

    ' New v4.1.00
    Friend columns As New List(Of TableColumn)
    Friend columnsHastable As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Prepends a leading space so the clauses can be appended straight after the table name. For
    ''' example, "Status = 1" becomes " WHERE Status = 1", while "where x &gt; 0" is kept as " where
    ''' x &gt; 0". Empty inputs leave the clauses as "".
    ''' </summary>
    Sub New(NewTableName As String, NewWhereString As String, NewOrderByString As String)
        TableName = NewTableName
        If NewWhereString <> "" Then
            If NewWhereString.Trim.ToUpper.StartsWith("WHERE") = True Then
                m_WhereClause = " " & NewWhereString.Trim
            Else
                m_WhereClause = " WHERE " & NewWhereString.Trim
            End If
        End If
        If NewOrderByString <> "" Then
            If NewOrderByString.Trim.ToUpper.StartsWith("ORDER BY") = True Then
                m_OrderByClause = " " & NewOrderByString.Trim
            Else
                m_OrderByClause = " ORDER BY " & NewOrderByString.Trim
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the first call for a field creates the update object and adds the field to the select
    ''' list, so NewdbProvider and the other field settings only count on that first call. A later
    ''' call with the same FullTagPath replaces that tag's delegate instead of adding a second one.
    ''' </summary>
    Friend Sub AddDBTagUpdate(FullTagPath As String, NewDriverInterfaceName As String, NewTableName As String, NewFieldName As String, NewFieldDataType As ClassOASProperties.DBFieldTypes, NewWhereString As String, NewOrderByString As String, NewFullTagPath As String, ByRef locDel As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues, NewdbProvider As ClassOASProperties.DriverDBProviderTypes)
        Dim locDBUpdate As ClassDriverInterfaceDatabaseUpdate
            If ListOfDBTagUpdates.ContainsKey(NewFieldName) = True Then
                locDBUpdate = ListOfDBTagUpdates(NewFieldName)
            Else
                locDBUpdate = New ClassDriverInterfaceDatabaseUpdate(NewDriverInterfaceName, NewTableName, NewFieldName, NewFieldDataType, NewWhereString, NewOrderByString, NewFullTagPath)
                AddField(NewFieldName, NewdbProvider)
                ListOfDBTagUpdates.Add(NewFieldName, locDBUpdate)
            End If
            If locDBUpdate.ListOfUpdateDelegate.ContainsKey(FullTagPath) = True Then
                locDBUpdate.ListOfUpdateDelegate(FullTagPath) = locDel
            Else
                locDBUpdate.ListOfUpdateDelegate.Add(FullTagPath, locDel)
            End If
    End Sub

    ''' <summary>
    ''' Rebuilds the select list and columns from the registered updates only, so fields added
    ''' through AddReadField alone are dropped. Field order follows the dictionary's enumeration
    ''' order.
    ''' </summary>
    Friend Sub ResetFields(NewdbProvider As ClassOASProperties.DriverDBProviderTypes)
        m_SelectFields = ""
        FieldsList.Clear()
        ' New v4.1.00
        columns.Clear()

        For Each locDBUpdate As ClassDriverInterfaceDatabaseUpdate In ListOfDBTagUpdates.Values
            AddField(locDBUpdate.FieldName, NewdbProvider)
        Next
    End Sub

    ''' <summary>
    ''' Adds a field that is read but has no update delegates; calling it again for an existing
    ''' field does nothing.
    ''' </summary>
    Friend Sub AddReadField(FieldName As String, NewdbProvider As ClassOASProperties.DriverDBProviderTypes)
        If FieldsList.Contains(FieldName) = False Then
            AddField(FieldName, NewdbProvider)
        End If
    End Sub

    Friend ReadOnly Property WhereClause As String
        Get
            Return m_WhereClause
        End Get
    End Property

    Friend ReadOnly Property OrderByClause As String
        Get
            Return m_OrderByClause
        End Get
    End Property
    ''' <summary>
    ''' Appends ", " before every field except the first. InfluxDB names are double-quoted, and the
    ''' other providers use CleanDBFieldName. Every column is registered as string data.
    ''' </summary>
    Private Sub AddField(FieldName As String, NewdbProvider As ClassOASProperties.DriverDBProviderTypes)
        If m_SelectFields <> "" Then
            m_SelectFields &= ", "
        End If
        If NewdbProvider = ClassOASProperties.DriverDBProviderTypes.InfluxDB Then
            m_SelectFields &= ClassDatabaseRecord.InfluxQLIdentifier(FieldName)
        Else
            m_SelectFields &= OASDataLog.CleanDBFieldName(FieldName, True, ClassDatabaseRecord.ToDBProviderType(NewdbProvider), False, False, ModuleCommon.CleanDBFieldTypes.Complete)
        End If

        ' New v4.1.00
        columns.Add(StaticTableColumn.AddColumn(FieldName, FieldName, ClassOASProperties.DataTypeDBTypes.StringData, Nothing))
        FieldsList.Add(FieldName)
    End Sub

    ''' <summary>
    ''' Maps the driver's provider enum one-to-one onto the logging enum. Any value not listed
    ''' throws instead of falling back to a default.
    ''' </summary>
    Friend Shared Function ToDBProviderType(driverProvider As ClassOASProperties.DriverDBProviderTypes) As DBProviderTypes
        Select Case driverProvider
            Case ClassOASProperties.DriverDBProviderTypes.SQL_x_Server
                Return DBProviderTypes.SQLServer
            Case ClassOASProperties.DriverDBProviderTypes.Oracle
                Return DBProviderTypes.Oracle
            Case ClassOASProperties.DriverDBProviderTypes.mySQL
                Return DBProviderTypes.mySQL
            Case ClassOASProperties.DriverDBProviderTypes.Cassandra
                Return DBProviderTypes.Cassandra
            Case ClassOASProperties.DriverDBProviderTypes.PostgreSQL
                Return DBProviderTypes.PostgreSQL
            Case ClassOASProperties.DriverDBProviderTypes.MariaDB
                Return DBProviderTypes.MariaDB
            Case ClassOASProperties.DriverDBProviderTypes.SQLite
                Return DBProviderTypes.SQLite
            Case ClassOASProperties.DriverDBProviderTypes.MongoDB
                Return DBProviderTypes.MongoDB
            Case ClassOASProperties.DriverDBProviderTypes.InfluxDB
                Return DBProviderTypes.InfluxDB
            Case ClassOASProperties.DriverDBProviderTypes.Firebase
                Return DBProviderTypes.Firebase
            Case ClassOASProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE
                Return DBProviderTypes.SQLServerDesktop_MDSE
            Case ClassOASProperties.DriverDBProviderTypes.MS_x_Access
                Return DBProviderTypes.MSAccess
            Case ClassOASProperties.DriverDBProviderTypes.ODBC
                Return DBProviderTypes.ODBC
            Case ClassOASProperties.DriverDBProviderTypes.Redshift
                Return DBProviderTypes.Redshift
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(driverProvider), driverProvider, "Database driver provider not mapped in ClassDatabaseRecord.ToDBProviderType")
        End Select
    End Function

    ''' <summary>
    ''' Backslashes are escaped before quotes so that the backslashes added for quotes are not
    ''' doubled again. For example, my"f\x becomes "my\"f\\x".
    ''' </summary>
    Friend Shared Function InfluxQLIdentifier(Name As String) As String
        Return """" & Name.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    Friend Function ReadCmdString(NewdbProvider As ClassOASProperties.DriverDBProviderTypes) As String
        Dim cmdString As String
        Select Case NewdbProvider
            Case ClassOASProperties.DriverDBProviderTypes.SQL_x_Server, ClassOASProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE, ClassOASProperties.DriverDBProviderTypes.MS_x_Access
                ' SQL Server and Access limit the result to one row here with TOP 1, so
                ' EndOfString adds no limit for them.
                cmdString = "SELECT TOP 1 " & m_SelectFields
            ' MongoDB and Firebase are not listed, so they reach Case Else and throw.
            Case ClassOASProperties.DriverDBProviderTypes.Oracle, ClassOASProperties.DriverDBProviderTypes.mySQL, ClassOASProperties.DriverDBProviderTypes.Cassandra, ClassOASProperties.DriverDBProviderTypes.PostgreSQL, ClassOASProperties.DriverDBProviderTypes.MariaDB, ClassOASProperties.DriverDBProviderTypes.SQLite, ClassOASProperties.DriverDBProviderTypes.InfluxDB, ClassOASProperties.DriverDBProviderTypes.ODBC, ClassOASProperties.DriverDBProviderTypes.Redshift
                cmdString = "SELECT " & m_SelectFields
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(NewdbProvider), NewdbProvider, "Database driver provider not handled in ClassDatabaseRecord.ReadCmdString")
        End Select
        Return cmdString
    End Function

    ''' <summary>
    ''' Returns the WHERE and ORDER BY clauses plus a one-row limit in the syntax of each provider,
    ''' to be appended after the table name.
    ''' </summary>
    Friend Function EndOfString(NewdbProvider As ClassOASProperties.DriverDBProviderTypes) As String
        Dim endOfCmd As String

        Select Case NewdbProvider
            Case ClassOASProperties.DriverDBProviderTypes.SQL_x_Server, ClassOASProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE, ClassOASProperties.DriverDBProviderTypes.MS_x_Access
                endOfCmd = m_WhereClause & m_OrderByClause
            Case ClassOASProperties.DriverDBProviderTypes.ODBC
                ' Neither this method nor ReadCmdString adds a row limit for ODBC.
                endOfCmd = m_WhereClause & m_OrderByClause
            Case ClassOASProperties.DriverDBProviderTypes.Oracle
                If m_OrderByClause <> "" Then
                    ' Oracle: after ORDER BY, use FETCH for row limiting
                    If m_OrderByClause.ToUpper.Contains(" FETCH ") Then
                        endOfCmd = m_WhereClause & m_OrderByClause
                    Else
                        ' FETCH FIRST is placed after ORDER BY so that the first row is taken
                        ' after sorting.
                        endOfCmd = m_WhereClause & m_OrderByClause & " FETCH FIRST 1 ROWS ONLY"
                    End If
                ElseIf m_WhereClause.ToUpper.Contains("ROWNUM") Then
                    ' Oracle: ROWNUM condition is already in the WHERE clause
                    endOfCmd = m_WhereClause
                Else
                    If m_WhereClause = "" Then
                        endOfCmd = " WHERE ROWNUM = 1"
                    Else
                        ' Substring(5) drops the keyword WHERE (five letters) that the constructor
                        ' always puts first. For example, " WHERE a = 1 OR b = 2" becomes " WHERE
                        ' ( a = 1 OR b = 2) AND ROWNUM = 1". The parentheses keep an OR from
                        ' escaping the ROWNUM condition.
                        endOfCmd = " WHERE (" & m_WhereClause.Trim.Substring(5) & ") AND ROWNUM = 1"
                    End If
                End If
            Case ClassOASProperties.DriverDBProviderTypes.mySQL, ClassOASProperties.DriverDBProviderTypes.Cassandra, ClassOASProperties.DriverDBProviderTypes.PostgreSQL, ClassOASProperties.DriverDBProviderTypes.MariaDB, ClassOASProperties.DriverDBProviderTypes.SQLite, ClassOASProperties.DriverDBProviderTypes.Redshift
                endOfCmd = m_WhereClause & m_OrderByClause
                ' This check skips the default when the caller already gave a limit, so " ORDER BY
                ' id DESC LIMIT 5" is kept without a second LIMIT.
                If endOfCmd.ToUpper.Contains(" LIMIT ") = False Then
                    endOfCmd &= " LIMIT 1"
                End If
            Case ClassOASProperties.DriverDBProviderTypes.InfluxDB   ' InfluxDB uses a LIMIT clause and orders by time when no order is given
                endOfCmd = m_WhereClause
                If m_OrderByClause <> "" Then
                    endOfCmd &= m_OrderByClause
                Else
                    ' With no order given, sorting by time descending makes LIMIT 1 return the
                    ' newest point.
                    endOfCmd &= " ORDER BY time DESC"
                End If
                If endOfCmd.ToUpper.Contains(" LIMIT ") = False Then
                    endOfCmd &= " LIMIT 1"
                End If
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(NewdbProvider), NewdbProvider, "Database driver provider not handled in ClassDatabaseRecord.EndOfString")
        End Select

        Return endOfCmd
    End Function
End Class

''' <summary>
''' Plain holder pairing a polling rate with a record key and a tag name; the constructor only
''' copies the arguments.
''' </summary>
Public Class ClassDBTagRecordKeys
    Friend PollingRate As Double
    Friend RecordKey As String
    Friend TagName As String
    Sub New(NewPollingRate As Double, NewRecordKey As String, NewTagName As String)
        RecordKey = NewRecordKey
        TagName = NewTagName
        PollingRate = NewPollingRate
    End Sub
End Class

Public Class ClassDriverInterfaceDatabaseUpdate
    ''' <summary>
    ''' Keyed by full tag path; the values are DelegateDriverInterfaceUpdateValues stored as Object
    ''' and cast when invoked in UpdateValue.
    ''' </summary>
    Friend ListOfUpdateDelegate As New Dictionary(Of String, Object)
    Dim m_DriverInterfaceName As String
    Dim m_TableName As String
    Friend FieldName As String
    Dim m_FieldDataType As ClassOASProperties.DBFieldTypes
    ' The following are part of the polling rate grouping and read as a block of values from a DB record.
    Dim m_WhereString As String = ""
    Dim m_OrderByString As String = ""

    ''' <summary>
    ''' Slots 0 to 6 hold the interface name, table, field, value, field type, where string and
    ''' order-by string. Only slot 3 changes on each update, and the same array instance is passed
    ''' to every delegate.
    ''' </summary>
    Dim m_ValueUpdateArray(6) As Object
    ''' <summary>
    ''' Latched to True by the first exception and never reset here, so later updates for this field
    ''' are ignored.
    ''' </summary>
    Dim m_FailedUpdate As Boolean = False

    Sub New(NewDriverInterfaceName As String, NewTableName As String, NewFieldName As String, NewFieldDataType As ClassOASProperties.DBFieldTypes, NewWhereString As String, NewOrderByString As String, NewFullTagPath As String)
        m_DriverInterfaceName = NewDriverInterfaceName
        m_TableName = NewTableName
        FieldName = NewFieldName
        m_FieldDataType = NewFieldDataType
        m_WhereString = NewWhereString
        m_OrderByString = NewOrderByString
        m_ValueUpdateArray(0) = m_DriverInterfaceName
        m_ValueUpdateArray(1) = m_TableName
        m_ValueUpdateArray(2) = FieldName
        m_ValueUpdateArray(4) = m_FieldDataType
        m_ValueUpdateArray(5) = m_WhereString
        m_ValueUpdateArray(6) = m_OrderByString
    End Sub

    ''' <summary>
    ''' If one delegate throws, the delegates after it in that pass are skipped, and no later update
    ''' reaches any of them. The last argument passed to every delegate is always False.
    ''' </summary>
    Friend Sub UpdateValue(Value As Object, TimeStamp As DateTime, Quality As Boolean)
        If m_FailedUpdate = False Then
            Try
                m_ValueUpdateArray(3) = Value
                For Each locDel As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues In ListOfUpdateDelegate.Values
                    locDel.Invoke(m_ValueUpdateArray, TimeStamp, Quality, False)
                Next
            Catch ex As Exception
                m_FailedUpdate = True
            End Try
        End If
    End Sub
End Class

''' <summary>
''' Singleton: the constructor is private and the only instance is Instance. The queues are
''' concurrent collections, while the dictionaries and flags are plain fields with no locking here.
''' </summary>
Friend Class DriverInterfaceManager
    Friend m_DriverInterfaces As New Dictionary(Of String, IDriverInterface)
    Friend DriverInterfaceConfigsForRuntime As New Dictionary(Of String, IDriverInterface)
    Friend DriverInterfaceWriteQueue As New Concurrent.ConcurrentQueue(Of Object())
    Friend m_DriverInterfaceConfigQueue As New Concurrent.ConcurrentQueue(Of ClassNameAndObject)
    Friend DriverInterfaceTagsToAddToRuntimeAll_Hashtable As New Dictionary(Of String, Object)
    Friend DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable As New Dictionary(Of String, Object)
    Friend ADriverInterfaceRuntimesChanged As Boolean = False
    Friend ADriverInterfaceTagChanged As Boolean = False

    Friend Shared ReadOnly Instance As New DriverInterfaceManager()
    Private Sub New()
    End Sub
End Class
