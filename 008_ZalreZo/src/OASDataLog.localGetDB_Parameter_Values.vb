' Gets data logging parameter values for a database, either by calling the processing function
' directly or by queuing the request under a unique key and polling for its response.
Imports System.IO.File
Imports System.Threading
Imports System.Collections.Concurrent

Partial Class OASDataLog

    'New Config Functions

#Region "Framework"


    Private Shared Function localGetDB_Parameter_Values(DBName As String, Version As Integer, CallDirectly As Boolean, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
        Dim ReturnValue(1) As Object

        Try

            ' A direct call or a stopped runtime skips the queue entirely.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localGetDB_Parameter_ValuesProcess(DBName, Version, ConvertPropertiesVersion, UseProtobuf)
            End If

            ' This key matches the request to its entry in m_DBConfigResponses.
            Dim Key As String = Guid.NewGuid.ToString
            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localGetDB_Parameter_Values", New Object() {DBName, Version, ConvertPropertiesVersion, UseProtobuf}, Key))
            End SyncLock

            ' Polls every 50 ms with no timeout.
            Do
                Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(Key)

            Dim CaNO As ClassNameAndObject = CType(m_DBConfigResponses(Key), ClassNameAndObject)
            m_DBConfigResponses.Remove(Key)
            Return CaNO.Value

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then OASLogs.LogError("ModuleCommon: localGetDB_Parameter_Values: Main Exception: " & ex.Message)
            ' On any exception, returns a two-element error array.
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error obtaining Data Logging parameter values"
            Return ReturnValue
        End Try

    End Function

#End Region

End Class
