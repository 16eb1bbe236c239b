' Stands in for Microsoft.Azure.Data.SchemaRegistry.ApacheAvro, the Avro serializer over the Azure Schema Registry
' that the engine's Azure Event Hubs interface (ClassAzureIoT_45) builds in Avro mode. The engine builds it and
' writes its Avro records itself, so only its construction is kept here.
Imports Azure.Data.SchemaRegistry

Namespace Microsoft.Azure.Data.SchemaRegistry.ApacheAvro

    Public Class SchemaRegistryAvroSerializerOptions
        Public Property AutoRegisterSchemas As Boolean
    End Class

    Public Class SchemaRegistryAvroSerializer

        Public Sub New(client As SchemaRegistryClient, groupName As String, Optional options As SchemaRegistryAvroSerializerOptions = Nothing)
            If client Is Nothing Then Throw New ArgumentNullException(NameOf(client))
            Me.Client = client
            Me.GroupName = groupName
            Me.Options = If(options, New SchemaRegistryAvroSerializerOptions())
        End Sub

        Public ReadOnly Property Client As SchemaRegistryClient
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property Options As SchemaRegistryAvroSerializerOptions

    End Class

End Namespace
