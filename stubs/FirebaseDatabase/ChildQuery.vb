' Stands in for the query builder of FirebaseDatabase.net (Firebase.Database.Query): the path and ordering/filter
' parameters are kept, and each request fails with NotSupportedException, as the Firebase Realtime Database can't
' be reached here.
Imports Firebase.Database

Namespace Firebase.Database.Query

    Public Class ChildQuery

        Private ReadOnly m_Client As FirebaseClient
        Private ReadOnly m_Path As String
        Private ReadOnly m_Parameters As String

        Friend Sub New(client As FirebaseClient, path As String, Optional parameters As String = "")
            m_Client = client
            m_Path = path
            m_Parameters = parameters
        End Sub

        Public Function Child(resourceName As String) As ChildQuery
            Return New ChildQuery(m_Client, m_Path & "/" & resourceName, m_Parameters)
        End Function

        Public Function OrderByKey() As ChildQuery
            Return WithParameter("orderBy=""$key""")
        End Function

        Public Function LimitToFirst(count As Integer) As ChildQuery
            Return WithParameter("limitToFirst=" & count)
        End Function

        Public Function EndAt(value As String) As ChildQuery
            Return WithParameter("endAt=""" & value & """")
        End Function

        Public Function OnceAsync(Of T)(Optional timeout As TimeSpan? = Nothing) As Task(Of IReadOnlyCollection(Of FirebaseObject(Of T)))
            ' The timeout is ignored and the task comes back already faulted, where the library
            ' sends a GET for this URL and turns each child of the answer into a FirebaseObject.
            Return Task.FromException(Of IReadOnlyCollection(Of FirebaseObject(Of T)))(NotAvailable("read"))
        End Function

        Public Function PutAsync(data As String, Optional timeout As TimeSpan? = Nothing) As Task
            Return Task.FromException(NotAvailable("write"))
        End Function

        Public Function DeleteAsync(Optional timeout As TimeSpan? = Nothing) As Task
            Return Task.FromException(NotAvailable("delete"))
        End Function

        Public Overrides Function ToString() As String
            Return m_Client.BaseUrl.TrimEnd("/"c) & "/" & m_Path & ".json" & If(m_Parameters = "", "", "?" & m_Parameters)
        End Function

        Private Function WithParameter(parameter As String) As ChildQuery
            Return New ChildQuery(m_Client, m_Path, If(m_Parameters = "", parameter, m_Parameters & "&" & parameter))
        End Function

        Private Function NotAvailable(operation As String) As Exception
            Return New NotSupportedException("Firebase Realtime Database is not available here: cannot " & operation & " " & ToString())
        End Function

    End Class

End Namespace
