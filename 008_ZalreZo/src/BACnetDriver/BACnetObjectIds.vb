' Reads the Type and Instance properties of a BacnetObjectId through delegates bound once to their
' public getters, passing the id ByRef as the getter's instance argument.
Imports System
Imports System.IO.BACnet
Imports System.Linq.Expressions
Imports System.Reflection

Namespace BACnetDriver
Public NotInheritable Class BACnetObjectIds

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Both delegates are bound during type initialization, so if either property or getter cannot
    ''' be found, the first call to either method fails with a type initialization error.
    ''' </summary>
    Private Shared ReadOnly s_Type As TypeGetter = CType(System.Delegate.CreateDelegate(GetType(TypeGetter), GetType(BacnetObjectId).GetProperty("Type", BindingFlags.Instance Or BindingFlags.Public).GetGetMethod()), TypeGetter)
    Private Shared ReadOnly s_Instance As InstanceGetter = CType(System.Delegate.CreateDelegate(GetType(InstanceGetter), GetType(BacnetObjectId).GetProperty("Instance", BindingFlags.Instance Or BindingFlags.Public).GetGetMethod()), InstanceGetter)

    Public Shared Function ObjectType(id As BacnetObjectId) As BacnetObjectTypes
        Return s_Type(id)
    End Function

    Public Shared Function Instance(id As BacnetObjectId) As UInteger
        Return s_Instance(id)
    End Function

    Private Delegate Function TypeGetter(ByRef id As BacnetObjectId) As BacnetObjectTypes
    Private Delegate Function InstanceGetter(ByRef id As BacnetObjectId) As UInteger
End Class
End Namespace
