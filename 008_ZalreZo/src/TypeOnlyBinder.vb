Imports System.Runtime.Serialization

''' <summary>
''' Binder of the engine's BinaryFormatter streams: binds each type by its full name alone, so a
''' stream reads back whatever assembly (or version of it) wrote the type.
''' </summary>
Public NotInheritable Class TypeOnlyBinder
    Inherits SerializationBinder

    Public Shared ReadOnly [Default] As New TypeOnlyBinder()

    Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        Dim found As Type = Type.GetType(typeName)
        If found IsNot Nothing Then Return found
        For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            found = asm.GetType(typeName)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
End Class
