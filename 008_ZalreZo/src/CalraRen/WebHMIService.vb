' Holds process-wide shared state for web HMI clients and the TagSession type, which tracks one
' session's tag list. A TagSession gets an id, which is generated when none is given, keeps its
' tags without duplicates, and reports itself stale once its last access is older than
' WebHMISessionTimeout minutes.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Http.Headers
Imports System.Security.Claims
Imports System.Security.Cryptography
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Authentication.JwtBearer
Imports Microsoft.AspNetCore.Authentication
Imports Microsoft.AspNetCore.HttpOverrides
Imports Microsoft.Extensions.FileProviders
Imports System.Text.Json
Imports System.Collections.Generic
Imports System.Timers
Imports ToolboxVB
Imports Microsoft.AspNetCore.Http

Namespace CalraRen

    Public Class WebHMIService

        Friend Shared ListOfWebClientTokens As New Dictionary(Of String, Object)
        Friend Shared ListOfWEbClientUsers As New Dictionary(Of String, Object)
        Private Shared syncTagSessions As Dictionary(Of String, Object)
        Private Shared sessionTimer As Timers.Timer

    End Class

    Friend Class TagSession
        Friend lastAccess As DateTime
        Friend id As String
        Friend tagList As List(Of String)
        ''' <summary>
        ''' A blank or whitespace id is replaced by a new GUID string, and lastAccess starts at
        ''' construction time in UTC.
        ''' </summary>
        Public Sub New(Optional ByVal nid As String = Nothing, Optional ByVal list As List(Of String) = Nothing)
            lastAccess = DateTime.UtcNow
            If String.IsNullOrWhiteSpace(nid) Then
                id = Guid.NewGuid.ToString
            Else
                id = nid
            End If
            tagList = New List(Of String)
            If Not list Is Nothing Then
                SetTagList(list)
            End If
        End Sub

        ''' <summary>
        ''' Replaces rather than appends: the list is cleared first, and duplicates are dropped
        ''' while keeping first occurrences, so {"a","b","a"} becomes {"a","b"}. Passing Nothing
        ''' leaves the list empty.
        ''' </summary>
        Friend Sub SetTagList(Optional ByVal list As List(Of String) = Nothing)
            If tagList Is Nothing Then
                tagList = New List(Of String)
            End If
            tagList.Clear()
            If Not list Is Nothing Then
                For Each tag As String In list
                    If Not tagList.Contains(tag) Then
                        tagList.Add(tag)
                    End If
                Next
            End If
        End Sub

        Friend ReadOnly Property Stale As Boolean
            Get
                ' A timeout of zero or less turns expiry off. With a timeout of 20, an access 25
                ' minutes ago is stale but one exactly 20 minutes ago is not, because the test is
                ' strictly greater.
                If WebHMISessionTimeout <= 0.0 Then Return False
                Return ((DateTime.UtcNow - lastAccess).TotalMinutes > WebHMISessionTimeout)
            End Get
        End Property
    End Class

End Namespace
