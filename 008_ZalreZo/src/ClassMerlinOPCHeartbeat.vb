''' <summary>
''' Tracks OPC server and data-logging health and produces an alternating heartbeat value. A caller
''' polls TimeForUpdate and, when it returns True, sends the result of ValueToUpdate. ValueToUpdate
''' switches between a status code and zero, so each send differs from the one before. The
''' constructor normalises the server name that callers read from OPCServerName.
''' </summary>
Public Class ClassMerlinOPCHeartbeat
    Friend OPCServerGood As Boolean = False
    Friend DataLoggingGood As Boolean = False
    ''' <summary>
    ''' Starts 100 days in the past so the first TimeForUpdate call is already due.
    ''' </summary>
    Friend LastSentTime As DateTime = DateTime.UtcNow.AddDays(-100)
    Friend FastestUpdateRate As Integer = 60
    Friend LastSentWasZero As Boolean = True
    Friend OPCServerName As String = ""
    Friend FullTagName As String = ""
    Friend NeedsCheckForFastestOPCGroup As Boolean = True
    Public Sub New(newFullTagName As String, newOPCServerName As String)
        Try
            FullTagName = newFullTagName
            ' A name like \\Host\Server becomes Host.Server, since every remaining backslash turns
            ' into a dot. A name without the leading backslashes becomes .Server.
            If newOPCServerName.StartsWith("\\") Then
                'Remote OPC Server
                newOPCServerName = newOPCServerName.Remove(0, 2)
                newOPCServerName = newOPCServerName.Replace("\", ".")
                OPCServerName = newOPCServerName
            Else
                'Local OPC Server
                OPCServerName = "." & newOPCServerName
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ClassMerlinOPCHeartbeat: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
    Friend Function TimeForUpdate() As Boolean
        Dim TimeUTC As DateTime = DateTime.UtcNow
        ' A LastSentTime later than now, as when the clock moves back, forces an update instead of
        ' waiting.
        If LastSentTime > TimeUTC Then Return True
        ' With FastestUpdateRate 60 and a send at time t, this returns True only after t+60
        ' seconds.
        If LastSentTime.AddSeconds(FastestUpdateRate) < TimeUTC Then
            Return True
        End If
        Return False
    End Function
    Friend Function ValueToUpdate() As Integer

        LastSentTime = DateTime.UtcNow
        ' A zero is always followed by a status code and a status code by zero. The codes are 2
        ' when both are good, 1 when only the server is good, -1 when only logging is good, and -2
        ' when both are bad.
        If LastSentWasZero = True Then
            LastSentWasZero = False
            If OPCServerGood = True Then
                If DataLoggingGood = True Then
                    Return 2
                Else
                    Return 1
                End If
            Else
                If DataLoggingGood = True Then
                    Return -1
                Else
                    Return -2
                End If
            End If
        Else
            LastSentWasZero = True
            Return 0
        End If
    End Function
End Class
