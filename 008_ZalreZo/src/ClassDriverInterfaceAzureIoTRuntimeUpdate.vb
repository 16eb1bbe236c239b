' Queues value updates for one tag of a driver interface. Each update becomes an array of tag
' path, {interface name, value}, timestamp and quality. It is added to a ConcurrentQueue for that
' interface, kept in the shared AzureIoTValuesHashtable and created on first use.
Imports System.Collections.Concurrent

Public Class ClassDriverInterfaceAzureIoTRuntimeUpdate

    Private m_FullTagPath As String
    Private m_DriverInterfaceName As String

    Friend m_ReadOnly As Boolean = False
    Friend m_WriteOnly As Boolean = False

    Private m_ValueUpdateArray(1) As Object

    Public Sub New(NewFullTagPath As String, NewDriverInterfaceName As String, NewReadOnly As Boolean, NewWriteOnly As Boolean)

        m_FullTagPath = NewFullTagPath
        m_DriverInterfaceName = NewDriverInterfaceName

        m_ReadOnly = NewReadOnly
        m_WriteOnly = NewWriteOnly

        m_ValueUpdateArray(0) = m_DriverInterfaceName

    End Sub

    Friend Sub UpdateValue(Value As Object, TimeStamp As Date, Quality As Boolean)

        m_ValueUpdateArray(1) = Value

        ' A fresh inner array is built for each update, so entries already queued don't share the
        ' reused field array.
        Dim m_ValueUpdate() As Object = {m_FullTagPath, New Object() {m_ValueUpdateArray(0), Value}, TimeStamp, Quality}

        ' Locking makes the check and add atomic, so two callers can't both create a queue for one
        ' interface.
        SyncLock AzureIoTValuesHashtable

            Dim m_ValueUpdateQueue As ConcurrentQueue(Of Object)

            If AzureIoTValuesHashtable.ContainsKey(m_DriverInterfaceName) Then
                m_ValueUpdateQueue = CType(AzureIoTValuesHashtable(m_DriverInterfaceName), ConcurrentQueue(Of Object))
            Else
                m_ValueUpdateQueue = New ConcurrentQueue(Of Object)
                AzureIoTValuesHashtable.Add(m_DriverInterfaceName, m_ValueUpdateQueue)
            End If

            m_ValueUpdateQueue.Enqueue(m_ValueUpdate)

        End SyncLock

    End Sub

End Class
