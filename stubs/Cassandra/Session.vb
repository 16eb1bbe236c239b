' Stands in for the session, statement and result classes of the DataStax C# driver for Apache Cassandra (namespace
' Cassandra) that the engine's Cassandra logging (ClassCassandraDatabaseConnection_45) uses. Cluster.Connect fails
' here, so no session is made; the classes are kept for the calls the engine compiles against.
Namespace Cassandra

    Public Interface IStatement
    End Interface

    Public Class SimpleStatement
        Implements IStatement
        Public Sub New(query As String)
            Me.QueryString = query
        End Sub
        Public ReadOnly Property QueryString As String
    End Class

    Public Class BoundStatement
        Implements IStatement
        Friend Sub New(prepared As PreparedStatement, values As Object())
            Me.PreparedStatement = prepared
            Me.Values = values
        End Sub
        Public ReadOnly Property PreparedStatement As PreparedStatement
        Public ReadOnly Property Values As Object()
    End Class

    Public Class PreparedStatement
        Friend Sub New(query As String)
            Me.QueryString = query
        End Sub
        Public ReadOnly Property QueryString As String
        Public Function Bind(ParamArray values As Object()) As BoundStatement
            Return New BoundStatement(Me, values)
        End Function
    End Class

    ''' <summary>One result row: its values by column name or position.</summary>
    Public Class Row
        Private ReadOnly m_Names As String()
        Private ReadOnly m_Values As Object()

        Public Sub New(names As String(), values As Object())
            m_Names = names
            m_Values = values
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return m_Values(Array.IndexOf(m_Names, name))
            End Get
        End Property

        Public Function GetValue(Of T)(index As Integer) As T
            Return CType(m_Values(index), T)
        End Function
    End Class

    Public Class RowSet
        Implements IEnumerable(Of Row)

        Private ReadOnly m_Rows As List(Of Row)

        Public Sub New(rows As IEnumerable(Of Row))
            m_Rows = New List(Of Row)(rows)
        End Sub

        ''' <summary>The rows already received from the server.</summary>
        Public Function GetAvailableWithoutFetching() As Integer
            ' Gives the full row count however many rows were already read, where the driver's
            ' RowSet takes rows out of its queue as they are enumerated, so its count falls.
            Return m_Rows.Count
        End Function

        Public Function GetRows() As IEnumerable(Of Row)
            Return m_Rows
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Row) Implements IEnumerable(Of Row).GetEnumerator
            Return m_Rows.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Session
        Private Function NotAvailable() As Exception
            Return New NotSupportedException("Cassandra is not available here")
        End Function

        Public Sub ChangeKeyspace(keyspace As String)
            Throw NotAvailable()
        End Sub

        Public Function Execute(cqlQuery As String) As RowSet
            Throw NotAvailable()
        End Function

        Public Function Execute(statement As IStatement) As RowSet
            Throw NotAvailable()
        End Function

        Public Function ExecuteAsync(statement As IStatement) As Task(Of RowSet)
            Return Task.FromException(Of RowSet)(NotAvailable())
        End Function

        Public Function Prepare(cqlQuery As String) As PreparedStatement
            Throw NotAvailable()
        End Function
    End Class

End Namespace
