' Stands in for the SharpSerializer library (Polenter.Serialization.SharpSerializer), not served here:
' its binary mode is handed on to BinaryFormatter (package System.Runtime.Serialization.Formatters).
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Polenter.Serialization
    Public Class SharpSerializer
        Public Sub New(binarySerialization As Boolean)
            If Not binarySerialization Then Throw New NotSupportedException("Only binary serialization is available here.")
        End Sub

        Public Sub Serialize(data As Object, stream As Stream)
            Dim bf As New BinaryFormatter()
            bf.Serialize(stream, data)
        End Sub

        Public Function Deserialize(stream As Stream) As Object
            Dim bf As New BinaryFormatter()
            Return bf.Deserialize(stream)
        End Function
    End Class
End Namespace
