' Converts an object array to MessagePack bytes and back; null input or any serialization error
' gives Nothing instead of an exception, so callers must check for Nothing.
Imports MessagePack
Public Class ClassMessagePack
	Public Shared Function ToBinary(ValuesArray() As Object) As Byte()
		If ValuesArray Is Nothing Then
			Return Nothing
		Else
			Try
				Dim bytesDAta() As Byte = MessagePackSerializer.Serialize(ValuesArray)
				Return bytesDAta
			Catch ex As Exception
				Return Nothing
			End Try
		End If
	End Function

	Public Shared Function FromBinary(data() As Byte) As Object()
		If data Is Nothing Then
			Return Nothing
		Else
			Try
				Dim ValuesArray As Object() = MessagePackSerializer.Deserialize(Of Object())(data)
				Return ValuesArray
			Catch ex As Exception
				Return Nothing
			End Try
		End If
	End Function

End Class
