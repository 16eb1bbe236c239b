' Stands in for AWSSDK.RedshiftDataAPIService, the Amazon Redshift Data API client of the engine's Redshift data
' logging (ClassRedshiftDatabaseConnection_45); regions and credentials are AWSSDK.Core's own. The cloud service can't
' be reached here: the client is built as usual, and each call fails with NotSupportedException, which the engine
' logs as a failed database operation.
Imports System.Threading
Imports Amazon
Imports Amazon.RedshiftDataAPIService.Model
Imports Amazon.Runtime

Namespace Amazon.RedshiftDataAPIService

    ''' <summary>The state of a statement, as DescribeStatement reports it.</summary>
    Public Class StatusString
        Inherits ConstantClass

        Public Shared ReadOnly PICKED As New StatusString("PICKED")
        Public Shared ReadOnly STARTED As New StatusString("STARTED")
        Public Shared ReadOnly SUBMITTED As New StatusString("SUBMITTED")

        Public Sub New(value As String)
            MyBase.New(value)
        End Sub
    End Class

    Public Class AmazonRedshiftDataAPIServiceClient
        Implements IDisposable

        Public Sub New(credentials As AWSCredentials, region As RegionEndpoint)
            If credentials Is Nothing Then Throw New ArgumentNullException(NameOf(credentials))
            If region Is Nothing Then Throw New ArgumentNullException(NameOf(region))
            Me.Region = region
        End Sub

        Public ReadOnly Property Region As RegionEndpoint

        Public Function ExecuteStatementAsync(request As ExecuteStatementRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of ExecuteStatementResponse)
            Return NotAvailable(Of ExecuteStatementResponse)("ExecuteStatement")
        End Function

        Public Function DescribeStatementAsync(request As DescribeStatementRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of DescribeStatementResponse)
            Return NotAvailable(Of DescribeStatementResponse)("DescribeStatement")
        End Function

        Public Function GetStatementResultAsync(request As GetStatementResultRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of GetStatementResultResponse)
            Return NotAvailable(Of GetStatementResultResponse)("GetStatementResult")
        End Function

        Public Function ListTablesAsync(request As ListTablesRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of ListTablesResponse)
            Return NotAvailable(Of ListTablesResponse)("ListTables")
        End Function

        Public Function ListDatabasesAsync(request As ListDatabasesRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of ListDatabasesResponse)
            Return NotAvailable(Of ListDatabasesResponse)("ListDatabases")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function NotAvailable(Of T)(operation As String) As Task(Of T)
            Return Task.FromException(Of T)(New NotSupportedException("Amazon Redshift Data API is not available here: " & operation & " in " & Region.SystemName))
        End Function

    End Class

End Namespace
