' Holds one batch of client tag data and runs its sending in the background: ClassClientTagsData
' keeps the tag array with its node and hosting names, read-only after construction.
' ClassClientTagSendThread sends clientTagData on a thread-pool task, so clientTagData must be set
' before Execute.
Imports TagList = System.Collections.Generic.Dictionary(Of String, String)
Imports System.Collections.Concurrent

Friend Class ClassClientTagsData
    Private m_tagClientsData As Object()
    Private m_NetworkNode As String
    Private m_RemoteSCADAHostingName As String

    Public Sub New(tagClientsData As Object(), NetworkNode As String, RemoteSCADAHostingName As String)
        m_tagClientsData = tagClientsData
        m_NetworkNode = NetworkNode
        m_RemoteSCADAHostingName = RemoteSCADAHostingName
    End Sub

    Public ReadOnly Property tagClientsData As Object()
        Get
            Return m_tagClientsData
        End Get
    End Property

    Public ReadOnly Property NetworkNode As String
        Get
            Return m_NetworkNode
        End Get
    End Property
    Public ReadOnly Property RemoteSCADAHostingName As String
        Get
            Return m_RemoteSCADAHostingName
        End Get
    End Property

End Class

Public Class ClassClientTagSendThread
    Friend clientTagData As Object()
    Friend Done As Boolean = False
    Friend Failed As Boolean = False
    Friend SyncConnection As Boolean = False
    Friend queueSyncMessages As New ConcurrentQueue(Of Object)

    Public Sub New()
        ' Done starts true so that a caller polling it sees an idle sender before any Execute
        ' call.
        Done = True 'starts off in a finished state
    End Sub

    Friend Sub Execute()
        ' Task.Run returns at once and the task is not kept, so callers learn of completion only
        ' through Done.
        Task.Run(Sub() SendData())
    End Sub

    Public Sub SendData()
        ' With no elements in the first dimension there is nothing to send, so Done is set and the
        ' method returns early.
        If clientTagData.GetLength(0) < 1 Then
            Done = True
            Return
        End If


        Done = True
    End Sub

End Class
