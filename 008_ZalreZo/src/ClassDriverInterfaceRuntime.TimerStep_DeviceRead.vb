Partial Public Class ClassDriverInterfaceRuntime

    ''' <summary>
    ''' Hands the device reads that UpdateDeviceReadItems gathered since the last cycle to the
    ''' channel of this interface's driver, which reads them from the device and posts the values
    ''' through each item's delegate. The flag is cleared before the list is taken, so items that
    ''' arrive meanwhile are handed over on the next cycle. Drivers without a device-read channel
    ''' (Modbus, CANBus, MTConnect, MQTT, Sparkplug B and the publishers) drop the items.
    ''' </summary>
    Private Sub TimerStep_DeviceRead(ByVal state As DriverRuntimeState)
        If Not m_DeviceReadItemsAvailable Then Exit Sub

        state.StepNumber = 31
        m_DeviceReadItemsAvailable = False

        Dim Items() As ClassDriverInterfaceTagAndDelegate
        SyncLock m_DeviceReadItems
            If m_DeviceReadItems.Count = 0 Then Exit Sub
            Items = Array.ConvertAll(m_DeviceReadItems.ToArray(), Function(x) CType(x, ClassDriverInterfaceTagAndDelegate))
            m_DeviceReadItems.Clear()
        End SyncLock

        Select Case m_Driver
            Case DriverTypes.ABLogix, DriverTypes.ABClassic, DriverTypes.Siemens
                If m_AutomatedSolutionsChannel IsNot Nothing Then m_AutomatedSolutionsChannel.UpdateDeviceReadItems(Items)
            Case DriverTypes.ABSmart
                If m_ABSmartChannel IsNot Nothing Then m_ABSmartChannel.UpdateDeviceReadItems(Items)
            Case DriverTypes.SNMP
                If m_SNMPChannel IsNot Nothing Then m_SNMPChannel.UpdateDeviceReadItems(Items)
            Case DriverTypes.Database
                If m_DatabaseDriver IsNot Nothing Then m_DatabaseDriver.UpdateDeviceReadItems(Items)
            Case DriverTypes.BACnet
                If m_BACnetDriver IsNot Nothing Then m_BACnetDriver.UpdateDeviceReadItems(Items)
            Case DriverTypes.OPCUA
                OPCUAMaster.UpdateDeviceReads(m_Name, Items)
            Case DriverTypes.oBIX
                DeviceRead_oBIX(Items)
        End Select
    End Sub

End Class
