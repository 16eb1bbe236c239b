' Stands in for Azure.Data.SchemaRegistry, the Azure Schema Registry client from which the engine's Azure Event Hubs
' interface (ClassAzureIoT_45, Avro mode) fetches its record schema. The cloud service can't be reached here: the
' client is built as usual, and fetching a schema fails with NotSupportedException, which the engine logs as a
' failed setup before it tries again.
Imports Azure.Core

Namespace Azure.Data.SchemaRegistry

    ''' <summary>A schema of the registry: its definition text.</summary>
    Public Class SchemaRegistrySchema
        Public Sub New(definition As String)
            Me.Definition = definition
        End Sub
        Public ReadOnly Property Definition As String
    End Class

    Public Class SchemaRegistryClient

        Public Sub New(fullyQualifiedNamespace As String, credential As TokenCredential)
            If String.IsNullOrWhiteSpace(fullyQualifiedNamespace) Then Throw New ArgumentNullException(NameOf(fullyQualifiedNamespace))
            If credential Is Nothing Then Throw New ArgumentNullException(NameOf(credential))
            Me.FullyQualifiedNamespace = fullyQualifiedNamespace
        End Sub

        Public ReadOnly Property FullyQualifiedNamespace As String

        Public Function GetSchemaAsync(schemaId As String) As Task(Of SchemaRegistrySchema)
            Return Task.FromException(Of SchemaRegistrySchema)(New NotSupportedException("Azure Schema Registry is not available here: cannot get schema " & schemaId & " from " & FullyQualifiedNamespace))
        End Function

    End Class

End Namespace
