' Stands in for the request and response classes of AWSSDK.RedshiftDataAPIService (Amazon.RedshiftDataAPIService.Model)
' that the engine's Redshift data logging (ClassRedshiftDatabaseConnection_45) builds and reads.
Namespace Amazon.RedshiftDataAPIService.Model

    ''' <summary>
    ''' The SDK's request also has SecretArn, WorkgroupName and Parameters; none of them can be set
    ''' here.
    ''' </summary>
    Public Class ExecuteStatementRequest
        Public Property ClusterIdentifier As String
        Public Property Database As String
        Public Property DbUser As String
        Public Property Sql As String
    End Class

    Public Class ExecuteStatementResponse
        Public Property Id As String
    End Class

    Public Class DescribeStatementRequest
        Public Property Id As String
    End Class

    Public Class DescribeStatementResponse
        Public Property Status As StatusString
        Public Property HasResultSet As Boolean
        ''' <summary>The server's error text when the statement failed, else Nothing.</summary>
        Public Property [Error] As String
    End Class

    Public Class GetStatementResultRequest
        Public Property Id As String
    End Class

    ''' <summary>One cell of a result row.</summary>
    Public Class Field
        ''' <summary>
        ''' There is no BlobValue here, which the SDK's Field has for binary cells.
        ''' </summary>
        Public Property BooleanValue As Boolean
        Public Property DoubleValue As Double
        Public Property IsNull As Boolean
        Public Property LongValue As Long
        Public Property StringValue As String
    End Class

    Public Class GetStatementResultResponse
        Public Property Records As New List(Of List(Of Field))
        Public Property TotalNumRows As Long
    End Class

    Public Class ListTablesRequest
        Public Property ClusterIdentifier As String
        Public Property Database As String
        Public Property DbUser As String
        Public Property TablePattern As String
    End Class

    Public Class TableMember
        Public Property Name As String
    End Class

    Public Class ListTablesResponse
        Public Property Tables As New List(Of TableMember)
    End Class

    Public Class ListDatabasesRequest
        Public Property ClusterIdentifier As String
        Public Property Database As String
        Public Property DbUser As String
    End Class

    Public Class ListDatabasesResponse
        Public Property Databases As New List(Of String)
    End Class

End Namespace
