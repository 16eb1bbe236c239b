' Stands in for the DataStax C# driver for Apache Cassandra (CassandraCSharpDriver, namespace Cassandra), used by the
' engine's Cassandra data and alarm logging (ClassCassandraDatabaseConnection_45). No Cassandra server can be had
' here: the cluster is configured as usual, and connecting fails with NotSupportedException, which the engine logs
' as a failed database connection before it tries again.
Namespace Cassandra

    Public Interface ITimestampGenerator
    End Interface

    ''' <summary>Client-side timestamps that never go backwards; the thresholds are kept as given.</summary>
    Public Class AtomicMonotonicTimestampGenerator
        Implements ITimestampGenerator
        Public Sub New(warningThreshold As Integer, warningIntervalMs As Integer)
            Me.WarningThreshold = warningThreshold
            Me.WarningIntervalMs = warningIntervalMs
        End Sub
        Public ReadOnly Property WarningThreshold As Integer
        Public ReadOnly Property WarningIntervalMs As Integer
    End Class

    Public Class Builder
        Friend ReadOnly ContactPoints As New List(Of String)
        Friend Port As Integer = 9042
        Friend UserName As String
        Friend Password As String
        Friend TimestampGenerator As ITimestampGenerator

        Public Function AddContactPoint(address As String) As Builder
            ContactPoints.Add(address)
            Return Me
        End Function

        Public Function WithPort(port As Integer) As Builder
            Me.Port = port
            Return Me
        End Function

        Public Function WithCredentials(userName As String, password As String) As Builder
            Me.UserName = userName
            Me.Password = password
            Return Me
        End Function

        Public Function WithTimestampGenerator(generator As ITimestampGenerator) As Builder
            TimestampGenerator = generator
            Return Me
        End Function

        Public Function Build() As Cluster
            If ContactPoints.Count = 0 Then Throw New ArgumentException("Cannot build a cluster without contact points")
            Return New Cluster(Me)
        End Function
    End Class

    Public Class Metadata
        Private ReadOnly m_Cluster As Cluster
        Friend Sub New(cluster As Cluster)
            m_Cluster = cluster
        End Sub
        ''' <summary>The table names of a keyspace.</summary>
        Public Function GetTables(keyspace As String) As ICollection(Of String)
            Throw m_Cluster.NotAvailable()
        End Function
    End Class

    Public Class Cluster
        Private ReadOnly m_Configuration As Builder

        Friend Sub New(configuration As Builder)
            m_Configuration = configuration
            Metadata = New Metadata(Me)
        End Sub

        Public Shared Function Builder() As Builder
            Return New Builder()
        End Function

        Public ReadOnly Property Metadata As Metadata

        Public Function Connect() As Session
            Throw NotAvailable()
        End Function

        Public Function Connect(keyspace As String) As Session
            Throw NotAvailable()
        End Function

        Public Sub Shutdown()
        End Sub

        Friend Function NotAvailable() As Exception
            Return New NotSupportedException("Cassandra is not available here: no host " & String.Join(", ", m_Configuration.ContactPoints) & ":" & m_Configuration.Port)
        End Function
    End Class

End Namespace
