' Stands in for the row types of Vibrant.InfluxDB.Client that the engine's InfluxDB 1.x data logger
' (ClassInfluxDBDatabaseConnection_45) reads and writes: a point with a timestamp, tags and fields.
Namespace Vibrant.InfluxDB.Client.Rows

    ''' <summary>A row that InfluxClient.ReadAsync can fill from a query result.</summary>
    Public Interface IInfluxRow
        Property Timestamp As DateTime?
        Sub SetTag(name As String, value As String)
        Sub SetField(name As String, value As Object)
        Function GetAllFields() As IEnumerable(Of KeyValuePair(Of String, Object))
    End Interface

    Public Class DynamicInfluxRow
        Implements IInfluxRow

        Public Property Timestamp As DateTime? Implements IInfluxRow.Timestamp
        Public ReadOnly Property Tags As New Dictionary(Of String, String)
        Public ReadOnly Property Fields As New Dictionary(Of String, Object)

        Public Sub SetTag(name As String, value As String) Implements IInfluxRow.SetTag
            Tags(name) = value
        End Sub

        Public Sub SetField(name As String, value As Object) Implements IInfluxRow.SetField
            Fields(name) = value
        End Sub

        Public Function GetAllFields() As IEnumerable(Of KeyValuePair(Of String, Object)) Implements IInfluxRow.GetAllFields
            Return Fields
        End Function

        ''' <summary>The field's value, or Nothing where the row has no such field.</summary>
        Public Function GetField(name As String) As Object
            Dim value As Object = Nothing
            Fields.TryGetValue(name, value)
            Return value
        End Function

        ''' <summary>The tag's value, or Nothing where the row has no such tag.</summary>
        Public Function GetTag(name As String) As String
            Dim value As String = Nothing
            Tags.TryGetValue(name, value)
            Return value
        End Function
    End Class

End Namespace
