' Holds a list of tag names through the tags property; the list starts empty, and the setter swaps
' the reference, so it accepts Nothing.
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace CalraRen
Public Class TagList
    Public Sub New()
        m_Tags = New List(Of String)
    End Sub

    Private m_Tags As List(Of String) = New List(Of String)
    
    ' "tags" : ["tag1", "tag2"]
    
    Property tags As List(Of String)
        Get
            Return m_Tags
        End Get
        Set(value As List(Of String))
            m_Tags = value
        End Set
    End Property

End Class
End Namespace
