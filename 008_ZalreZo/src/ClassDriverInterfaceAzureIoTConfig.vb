''' <summary>
''' Stores a name with parallel property name and value arrays, each copied into a new array so
''' later changes to the caller's arrays don't reach this object.
''' </summary>
Public Class ClassDriverInterfaceAzureIoTConfig

    Friend Name As String
    Friend PropertyNames() As String
    Friend PropertyValues() As Object

    Public Sub New(NewName As String, NewPropertyNames() As String, NewPropertyValues() As Object)

        Name = NewName

        ReDim PropertyNames(NewPropertyNames.GetLength(0) - 1)
        NewPropertyNames.CopyTo(PropertyNames, 0)

        ReDim PropertyValues(NewPropertyValues.GetLength(0) - 1)
        NewPropertyValues.CopyTo(PropertyValues, 0)

    End Sub

End Class
