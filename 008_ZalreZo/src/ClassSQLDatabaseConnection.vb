' Holds one SqlConnection with a coarse connection state and a dictionary of per-name boolean
' states. SetState records which name is pending, and SetDBConnNameState inserts or updates a
' name's flag. A latch flag pairs each logged failure with a single recovery entry.
Option Strict Off
Option Explicit On

Imports System.Security.Cryptography
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Microsoft.Data.SqlClient
Imports System.Data.Common
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq

Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports ToolboxVB


Public Class ClassSQLDatabaseConnection
    ''' <summary>
    ''' Set after a failure so the next successful update logs a recovery once.
    ''' </summary>
    Dim m_SystemErrorServiceDatabaseConnection1 As Boolean
    Friend SQLCn As New SqlConnection
    Friend State As ConnectionStates = ConnectionStates.NotIntialized

    Friend DBConnNames As New Dictionary(Of String, Object)
    Friend DBConnPendingName As String

    ''' <summary>
    ''' The pending name is kept only while the state is PendingConnection. Any other state clears
    ''' it to an empty string.
    ''' </summary>
    Friend Sub SetState(ByVal DesiredState As ConnectionStates, ByVal DBConnName As String)
        State = DesiredState
        If State = ConnectionStates.PendingConnection Then
            DBConnPendingName = DBConnName
        Else
            DBConnPendingName = ""
        End If
    End Sub

    Friend Sub SetDBConnNameState(DBConnName As String, Value As Boolean)
        Try


            ' Acts as an upsert, so repeating a name overwrites its value instead of throwing on a
            ' duplicate key.
            If DBConnNames.ContainsKey(DBConnName) = True Then
                DBConnNames.Item(DBConnName) = Value
            Else
                DBConnNames.Add(DBConnName, Value)
            End If

            ' Logs the OK entry only on the first success after a failure, then clears the latch.
            If m_SystemErrorServiceDatabaseConnection1 Then
                m_SystemErrorServiceDatabaseConnection1 = False
                LogSystemError(0, False, "DBConnection", DBConnName, "Connection - 001", 1, "ClassSQLDatabaseConnection: SetDBConnNameState: Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' Logs with the current stack frame and arms the latch for the next success.
            LogSystemErrorWithStack(0, True, "DBConnection", DBConnName, "Connection - 001", 1, "ClassSQLDatabaseConnection: SetDBConnNameState: " & DBConnName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDatabaseConnection1 = True
        End Try
    End Sub
End Class
