' Stands in for FirebaseDatabase.net (Firebase.Database), the Firebase Realtime Database client of the engine's
' Firebase data and alarm logging (ClassFirebaseDatabaseConnection_45). The cloud service can't be reached here:
' the client is built as usual, and every read, write and delete fails with NotSupportedException, which the
' engine logs as a failed database operation.
Imports Firebase.Database.Query

Namespace Firebase.Database

    Public Class FirebaseOptions
        ''' <summary>Gives the auth token sent with each request.</summary>
        Public Property AuthTokenAsyncFactory As Func(Of Task(Of String))
    End Class

    ''' <summary>One record of a query's answer: its key and its value.</summary>
    Public Class FirebaseObject(Of T)
        Public Sub New(key As String, obj As T)
            Me.Key = key
            Me.Object = obj
        End Sub
        Public ReadOnly Property Key As String
        Public ReadOnly Property [Object] As T
    End Class

    Public Class FirebaseClient
        Implements IDisposable

        Public Sub New(baseUrl As String, Optional options As FirebaseOptions = Nothing)
            Me.BaseUrl = If(baseUrl, "")
            Me.Options = If(options, New FirebaseOptions())
        End Sub

        Public ReadOnly Property BaseUrl As String
        Public ReadOnly Property Options As FirebaseOptions

        ''' <summary>The node named resourceName under the database root.</summary>
        Public Function Child(resourceName As String) As ChildQuery
            Return New ChildQuery(Me, resourceName)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
