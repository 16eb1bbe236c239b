' Gates reads of data logging parameters behind a user check, and sends one-click database updates
' either straight to processing or through a shared configuration queue. The two Secure functions
' check the caller with OASUsers.ValidUserID and then hand off to the local getters. On failure or
' exception they return a two-element array that starts with "Error". localOneClickDatabase checks
' its inputs and runs the work inline when asked to. Otherwise it enqueues a request tagged with a
' new GUID and polls the shared response table for the matching reply.
Imports System.Collections.Concurrent
Imports System.Threading

Partial Friend Class OASDataLog

#Region "Declarations"

#End Region

#Region "Private Database Functions, Called Through Queue Handling Functions"

    Friend Shared Function SecureGetDB_Parameter_Value(SecUserName As String, SecPasswordEncrypted As String, ParameterType As String, DBName As String, _
                                                       CallDirectly As Boolean) As Object()

        ' Result(0) flags "Error" and Result(1) carries the message returned to the caller.
        Dim Result(1) As String

        Try
            Dim ErrMsg As String = ""
            ' Whatever ValidUserID leaves in ErrMsg is appended to the message, so the caller sees
            ' why access was refused.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingParameter", ErrMsg, False) Then
                Result(0) = "Error"
                Result(1) = "Invalid Security Access for Obtaining Data Logging Parameters" & vbCrLf & vbCrLf & ErrMsg
                Return Result
            End If

            ' On success, the array from the local getter is returned unchanged.
            Return localGetDB_Parameter_Value(ParameterType, DBName, CallDirectly)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetDB_Parameter_Value: Main Exception: " & Ex.Message)
            Result(0) = "Error"
            Result(1) = "Error Obtaining Data Logging Parameters"
            Return Result
        End Try

    End Function

    Friend Shared Function SecureGetDB_Parameter_Values(SecUserName As String, SecPasswordEncrypted As String, DBName As String, Version As Integer, _
                                                        CallDirectly As Boolean, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object

        Dim Result(1) As String

        Try
            Dim ErrMsg As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingParameter", ErrMsg, False) Then
                Result(0) = "Error"
                Result(1) = "Invalid Security Access for Getting Data Logging Parameters" & vbCrLf & vbCrLf & ErrMsg
                Return Result
            End If

            ' The return type is Object, so callers must check whether an "Error" array or
            ' parameter data came back.
            Return localGetDB_Parameter_Values(DBName, Version, CallDirectly, ConvertPropertiesVersion, UseProtobuf)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetDB_Parameter_Values: Main Exception: " & Ex.Message)
            Result(0) = "Error"
            Result(1) = "Error Getting Data Logging Parameters"
            Return Result
        End Try

    End Function

    Private Shared Function localOneClickDatabase(SecUserName As String, SecPasswordEncrypted As String, ParamterTypes() As String, ParameterValues As Object(), _
                                                  Version As Integer, CallDirectly As Boolean) As String()

        Dim Result(1) As String

        Try

            ' A Nothing array makes GetLength throw, and that case ends in the generic error from
            ' the Catch below.
            If ParamterTypes.GetLength(0) < 1 Then
                Result(0) = "Error"
                Result(1) = "Cannot Update Logging Groups, Logging Group Paramter Types are not specified"
                Return Result
            End If

            If ParameterValues.GetLength(0) < 1 Then
                Result(0) = "Error"
                Result(1) = "Cannot Update Logging Groups, Logging Group Paramter Values are not specified"
                Return Result
            End If

            ' This runs inline, skipping both the queue and the wait, when the caller asks for it
            ' or when OASRuntime.m_Stopped is set.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localOneClickDatabaseProcess(SecUserName, SecPasswordEncrypted, ParamterTypes, ParameterValues, Version)
            End If

            ' The GUID is the only link between this request and its entry in m_DBConfigResponses.
            Dim TransactionID As String = Guid.NewGuid().ToString()

            ' Add create/update Data Logging groups task to queue
            Dim Param(4) As Object
            ' The queue consumer reads these by position (user, password, types, values, version).
            ' CallDirectly is not passed.
            Param(0) = SecUserName
            Param(1) = SecPasswordEncrypted
            Param(2) = ParamterTypes
            Param(3) = ParameterValues
            Param(4) = Version
            ' The lock serializes this enqueue with other code that locks the same queue object.
            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localOneClickDatabase", Param, TransactionID))
            End SyncLock

            ' Wait for transaction ID response to come back
            Do
                ' The loop polls every 50 ms with no timeout, so it ends only when a response
                ' stored under this TransactionID appears.
                Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(TransactionID)

            ' The entry is removed after reading so the shared response table does not grow. A
            ' Value that is not a String() makes CType throw into the Catch.
            Dim TempItem As ClassNameAndObject = CType(m_DBConfigResponses(TransactionID), ClassNameAndObject)
            m_DBConfigResponses.Remove(TransactionID)

            Return CType(TempItem.Value, String())

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localOneClickDatabase: Main Exception: " & Ex.Message)
            Result = New String(1) {}
            Result(0) = "Error"
            Result(1) = "Error updating data logging groups"
            Return Result
        End Try

    End Function

#End Region

End Class
