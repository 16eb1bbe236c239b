' Records which instances, named by GUID strings, are using a tag, so the tag can be released when
' the last one lets go. An empty GUID sets a lock-out flag instead, and nothing clears it, so
' RemoveGUID then never reports the tag as free. RemoveGUID returns True only when no GUIDs remain
' and the lock-out is off.
Imports System.Collections.Generic

Public Class ClassTagInUse

#Disable Warning IDE1006 ' Naming Styles
    Friend Sub New(ByVal localTagName As String, ByVal localInstanceGUID As String)
#Enable Warning IDE1006 ' Naming Styles
        Try

            TagName = localTagName
            If localInstanceGUID = "" Then
                m_LockOutFromRemoving = True
                Exit Sub
            End If

            SyncLock m_colInstanceGUIDs
                ' The field initializer below runs before this body, so the dictionary exists and
                ' is empty here, and Add cannot meet a duplicate key.
                m_colInstanceGUIDs.Add(localInstanceGUID, localInstanceGUID)
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTagInUse: New: Main Exception: " & ex.Message)

        End Try

    End Sub

    Private m_colInstanceGUIDs As New Dictionary(Of String, Object)
    Friend Sub AddGUID(ByVal localInstanceGUID As String)
        Try

            If localInstanceGUID = "" Then
                m_LockOutFromRemoving = True
                Exit Sub
            End If
            SyncLock m_colInstanceGUIDs
                ' A GUID that is already present is ignored, so adding one instance twice still
                ' needs only one RemoveGUID.
                If m_colInstanceGUIDs.ContainsKey(localInstanceGUID) Then Exit Sub
                m_colInstanceGUIDs.Add(localInstanceGUID, localInstanceGUID)
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTagInUse: AddGUID: Main Exception: " & ex.Message)

        End Try
    End Sub

    Friend TagName As String
    Private m_LockOutFromRemoving As Boolean

    Friend Function RemoveGUID(ByVal localInstanceGUID As String) As Boolean
        Try
            ' An empty GUID returns False without touching the set.
            If localInstanceGUID = "" Then Return False
            SyncLock m_colInstanceGUIDs
                If m_colInstanceGUIDs.ContainsKey(localInstanceGUID) Then
                    m_colInstanceGUIDs.Remove(localInstanceGUID)
                End If
                If m_LockOutFromRemoving = True Then Return False
                If m_colInstanceGUIDs.Count < 1 Then
                    Return True
                End If
                Return False
            End SyncLock
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTagInUse: RemoveGUID: Main Exception: " & ex.Message)
            Return False

        End Try
    End Function

End Class
