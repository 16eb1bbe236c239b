''' <summary>
''' Keeps one shared holder per driver type and machine name in a two-level dictionary, and sends
''' driver commands to it by a property-name string. SetUDIHolderValue and GetUDIHolderValue both
''' lock the outer dictionary, find or create the holder, then act on the name, so callers on any
''' thread reach the same holder for a given pair. Recorded system errors are kept in a separate
''' per-interface dictionary, which ClearUDISystemErrors logs with a Shutdown status.
''' </summary>
Friend Class OASUDI
    'UDI stands for "Universal Driver Interface"

    Friend Shared m_UDIDriverSDK As ClassDriverInterfaceSDK

    ''' <summary>
    ''' Keyed by driver interface name; each value is a dictionary of error keys to error codes,
    ''' read by ClearUDISystemErrors.
    ''' </summary>
    Friend Shared m_PrevUDISystemErrors As New Dictionary(Of String, Object)
    Friend Shared m_UDIHolders As New Dictionary(Of String, Object) 'this is a collection of keys linking to collections (so the "key" is "FENREVEL Driver Name") the value is another collection containing key pair values the key is the "group name" then the value is whatever FENREVEL needs

    ''' <summary>
    ''' When SkipIfDoesNotExist is True, a missing driver type or machine ends the call without
    ''' creating anything; otherwise each missing level is created first. A PropertyName not listed
    ''' below does nothing beyond that creation.
    ''' </summary>
    Friend Shared Sub SetUDIHolderValue(DriverType As String, MachineName As String, PropertyName As String, NewValue As Object, SkipIfDoesNotExist As Boolean)
        SyncLock m_UDIHolders
            Dim SourceMachineCollection As Dictionary(Of String, Object)
            If m_UDIHolders.ContainsKey(DriverType) Then
                SourceMachineCollection = m_UDIHolders(DriverType)
            Else
                ' Return inside SyncLock still releases the lock.
                If SkipIfDoesNotExist Then Return
                SourceMachineCollection = New Dictionary(Of String, Object)
                m_UDIHolders.Add(DriverType, SourceMachineCollection)
            End If
            Dim HolderObj As ClassUDIHolder
            If SourceMachineCollection.ContainsKey(MachineName) Then
                HolderObj = SourceMachineCollection(MachineName)
            Else
                If SkipIfDoesNotExist Then Return
                HolderObj = New ClassUDIHolder(DriverType, MachineName)
                SourceMachineCollection.Add(MachineName, HolderObj)
            End If
            Select Case PropertyName
                Case "Connect"
                    HolderObj.SetConnectState(True)
                Case "Disconnect"
                    HolderObj.SetConnectState(False)
                Case "DriverConfig"
                    HolderObj.SetUDIDriverProperties(NewValue)
                Case "WriteValues"
                    HolderObj.WriteValues(NewValue)
                Case "AddTags" 'NewValue is the .GetTagDefs.array and Tag value
                    HolderObj.AddTags(NewValue)
                Case "RemoveTags" 'NewValue is the string .GetTagDefs array; tags listed in it are removed
                    HolderObj.RemoveTags(NewValue)
                Case "SyncRead" 'NewValue is the .GetTagDefs.array and Tag value
                    HolderObj.SyncRead(NewValue)
                Case "SetUpdateDelegate" 'NewValue is the DelegateUDIDriverRawValuesUpdate to call back with the data
                    ' CType throws if NewValue is not a DelegateUDIDriverRawValuesUpdate.
                    HolderObj.SetUpdateDelegate(CType(NewValue, ModuleCommon_Utils.DelegateUDIDriverRawValuesUpdate))
            End Select
        End SyncLock
    End Sub
    ''' <summary>
    ''' Unlike SetUDIHolderValue, this always creates missing levels, so any read registers a holder
    ''' for the pair. Only CommCount yields a value; every other name returns Nothing, after
    ''' resetting the holder's queues when DriverCommNotActive is True.
    ''' </summary>
    Friend Shared Function GetUDIHolderValue(DriverType As String, MachineName As String, PropertyName As String, DriverCommNotActive As Boolean) As Object
        SyncLock m_UDIHolders
            Dim SourceMachineCollection As Dictionary(Of String, Object)
            If m_UDIHolders.ContainsKey(DriverType) Then
                SourceMachineCollection = m_UDIHolders(DriverType)
            Else
                SourceMachineCollection = New Dictionary(Of String, Object)
                m_UDIHolders.Add(DriverType, SourceMachineCollection)
            End If
            Dim HolderObj As ClassUDIHolder
            If SourceMachineCollection.ContainsKey(MachineName) Then
                HolderObj = SourceMachineCollection(MachineName)
            Else
                HolderObj = New ClassUDIHolder(DriverType, MachineName)
                SourceMachineCollection.Add(MachineName, HolderObj)
            End If
            Select Case PropertyName
                Case "CommCount"
                    Return HolderObj.CommCount
                Case Else
                    If DriverCommNotActive Then
                        'reset the queues
                        HolderObj.ResetQueues()
                    End If
            End Select
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Logs one entry for each error recorded under the interface, using the first segment of its
    ''' key as the object name and the stored value as the error code. The entries stay in the
    ''' dictionary, and nothing happens when the interface has none.
    ''' </summary>
    Friend Shared Sub ClearUDISystemErrors(driverInterfaceName As String)
        SyncLock m_PrevUDISystemErrors
            If m_PrevUDISystemErrors.ContainsKey(driverInterfaceName) Then
                Dim errs As Dictionary(Of String, Object) = m_PrevUDISystemErrors(driverInterfaceName)
                For Each kvp In errs
                    Dim key = kvp.Key
                    ' CInt throws if a stored value is not numeric, which stops the loop.
                    Dim ErrorCode = CInt(kvp.Value)
                    Dim keys = key.Split("__")
                    Dim objname = keys(0)

                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", driverInterfaceName, objname, ErrorCode, "Shutdown", False, False, "")
                Next
            End If
        End SyncLock
    End Sub
End Class
