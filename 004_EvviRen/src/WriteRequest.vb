''' <summary>
''' Represents a queued write operation
''' </summary>
Public Class WriteRequest
    Public Property TagName As String
    Public Property Value As Object
    Public Property DataType As PlcDataType
    ''' <summary>
    ''' Stays at 2000 with the three-argument constructor; the four-argument constructor replaces it
    ''' with timeoutMs.
    ''' </summary>
    Public Property WriteTimeout As Integer = 2000 ' Default write timeout per operation

    Public Sub New(tagName As String, value As Object, dataType As PlcDataType)
        Me.TagName = tagName
        Me.Value = value
        Me.DataType = dataType
    End Sub

    Public Sub New(tagName As String, value As Object, dataType As PlcDataType, timeoutMs As Integer)
        Me.TagName = tagName
        Me.Value = value
        Me.DataType = dataType
        ' Runs after the 2000 initializer, so the caller's value wins; zero or negative values are
        ' stored unchecked.
        Me.WriteTimeout = timeoutMs
    End Sub
End Class
