' Produces a CSV export of every registered driver interface as a string array whose first element
' is a status, "Success" or "Error". The secured entry validates the caller and then either builds
' the list inline or queues a request tagged with a GUID and waits for the matching response. The
' builder snapshots names and interfaces under one lock, then emits each interface's CSV line in
' sorted key order.
Imports CallaTec.DriverInterfaces


Partial Class OASDrivers

    Friend Shared Function SecureGetCSVDriverInterfaces(SecUserName As String, SecPasswordEncrypted As String, CallDirectly As Boolean) As String()
        Try
            ' On a failed check the caller gets the same two-element error shape as on an
            ' exception, and no export is built.
            If Not ValidateUser(SecUserName, SecPasswordEncrypted, "GetDriverParameter") Then
                Dim ErrorRV(1) As String
                ErrorRV(0) = "Error"
                ErrorRV(1) = "Invalid Security Access for Getting Driver Parameters"
                Return ErrorRV
            End If

            Return localGetCSVDriverInterfaces(CallDirectly)

        Catch ex As Exception
            ' Logging depends on m_LogErrors, but the error array is returned either way.
            If m_LogErrors Then LogError("ModuleCommon: SecureGetCSVDriverInterfaces: Main Exception: " & ex.Message)
            Dim ErrorRV(1) As String
            ErrorRV(0) = "Error"
            ErrorRV(1) = "Error performing CSV Export for Driver Interfaces"
            Return ErrorRV
        End Try

    End Function
    Private Shared Function localGetCSVDriverInterfaces(CallDirectly As Boolean) As String()
        ' A direct call, or a stopped state, skips the queue and builds the result on the calling
        ' thread.
        If CallDirectly Or m_Stopped Then
            Return localGetCSVDriverInterfacesProcess()
        Else
            Dim RequestId As String = Guid.NewGuid.ToString
            DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.Enqueue(New ClassNameAndObject("localGetCSVDriverInterfaces", Nothing, RequestId))
            Dim ResponseObject As ClassNameAndObject = WaitForDriverInterfaceConfigResponse(RequestId, DriverInterfaceConfigResponseTimeoutMs)
            ' If the wait yields Nothing, the list is built inline so the caller still gets a
            ' result.
            If ResponseObject Is Nothing Then
                Return localGetCSVDriverInterfacesProcess()
            Else
                Return CType(ResponseObject.Value, String())
            End If
        End If
    End Function
    Private Shared Function localGetCSVDriverInterfacesProcess() As String()
        Dim ReturnValues As New List(Of String)
        Dim DriverNames() As String
        ReDim DriverNames(-1)
        ReturnValues.Add("Success")
        Dim DId As IDriverInterface
        Dim driverInterfaceList() As IDriverInterface
        ReDim driverInterfaceList(-1)
        ReDim DriverNames(-1)
        ' Keys and values are copied under the same lock so both arrays have the same count;
        ' sorting and CSV work then run outside it.
        SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
            ReDim driverInterfaceList(DriverInterfaceManager.Instance.m_DriverInterfaces.Count - 1)
            DriverInterfaceManager.Instance.m_DriverInterfaces.Values.CopyTo(driverInterfaceList, 0)
            ReDim DriverNames(DriverInterfaceManager.Instance.m_DriverInterfaces.Count - 1)
            DriverInterfaceManager.Instance.m_DriverInterfaces.Keys.CopyTo(DriverNames, 0)
        End SyncLock
        If driverInterfaceList.GetLength(0) > 0 Then
            Dim SortHash As New Dictionary(Of String, Object)
            For Each DId In driverInterfaceList
                ' A repeated Name makes Add throw.
                SortHash.Add(DId.Name, DId)
            Next
            Dim SortList As New List(Of Object)
            SortList.AddRange(DriverNames)
            SortList.Sort()
            Dim SortKey As String
            ' Keys with no interface of the same Name are skipped; keys {"B","A"} give "Success",
            ' A's CSV, B's CSV.
            For Each SortKey In SortList
                If SortHash.ContainsKey(SortKey) Then
                    DId = SortHash.Item(SortKey)
                    ReturnValues.Add(DId.GetCSVString)
                End If
            Next
        End If
        ' With no registered interfaces the result is just {"Success"}.
        Return ReturnValues.ToArray
    End Function

End Class
