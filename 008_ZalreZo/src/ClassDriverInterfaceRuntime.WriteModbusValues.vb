' Writes a batch of tag values either to a remote Modbus device or into the driver's own Modbus
' slave data store, then reports the outcome to whoever asked for the write. As a master, the
' values go out through NModbus serial or IP master calls: single or multiple coil writes, 16-bit
' register writes, or Enron 32-bit register writes. As a slave, they are placed in the local
' DataStore for remote masters to read. The path is chosen from the memory type argument plus
' class fields holding the master/slave role, the connection kind and the protocol variant. After
' the write, OPC UA write-completion callbacks, write-tag results and quality delegates are all
' told success or failure, and the shared communications error flag keeps the system log and alarm
' from repeating.
#Region "Imports"
Imports BrateRa
Imports System.Net.Sockets
Imports System.Text
Imports NormeTra.UaBase
Imports NormeTra.UaServer
Imports NModbus
Imports NModbus.Extensions.Enron
#End Region 'Imports

Partial Public Class ClassDriverInterfaceRuntime

    ''Modbus Settings

    Private Function WriteModbusValues(ByVal DeviceAddress As Integer, ByVal MemoryType As ClassParameterModbusTag.ModbusMemoryTypes, ByVal StartAddress As Integer, ByVal ValuesToWrite As List(Of Object), ByVal IsUInt32 As Boolean, ByVal UseGuidList As List(Of Object), ByVal OPCUAWriteDataList As List(Of Object), ByVal delList As List(Of Object), ByVal logModbus As Boolean) As String
        ' The return value is the log text. It is empty when logModbus is False and the write
        ' succeeds, a per-address listing of what was written when logModbus is True, or
        ' "Exception: " plus the message on failure. UseGuidList and OPCUAWriteDataList are read
        ' in step by index, so OPCUAWriteDataList needs at least as many entries as UseGuidList.
        Dim logString As String = ""
        Dim ProblemAddress = ""
        If m_UseFailOverSettings Then
            ProblemAddress = m_Failover_IPAddress
            Dim Port = m_Failover_TCPPortNumber
        Else
            ProblemAddress = m_IPAddress
            Dim Port = m_TCPPortNumber
        End If
        Try
            ' A negative device (unit) address is clamped to 0. A value above 255 makes the CByte
            ' conversion below throw, which lands in the Catch and is reported as a communications
            ' failure for the whole batch.
            If DeviceAddress < 0 Then DeviceAddress = 0
            ' A negative start address returns early with a message and a failed write quality.
            ' This return skips the OPC UA callbacks and quality delegates entirely. Start
            ' addresses above 65535 are not checked here; the CType to UShort in each branch
            ' throws and goes through the Catch instead.
            If StartAddress < 0 Then
                UpdateWriteQuality(False)
                Return "Start Address is invalid as a negative number.  Use Zero Based Addressing or set Modbus Address greater than 0"
            End If
            ' Unit addresses 0 to 255 are accepted; the byte is passed unchanged to every master
            ' call below and is not used by the slave data-store writes.
            Dim DeviceAddressByte = CByte(DeviceAddress)

            ' Ethernet connections take the protocol variant from m_ModbusEthernetType and any
            ' other connection takes it from m_SerialType. Both are SerialTypes values, so one
            ' Select per memory type covers serial and TCP.
            Dim SerialType As SerialTypes
            If m_Connection = ConnectionTypes.Ethernet Then
                SerialType = m_ModbusEthernetType
            Else
                SerialType = m_SerialType
            End If

            ' Each memory type converts the value list itself, because coils need Boolean, 16-bit
            ' registers need UShort and Enron registers need UInt32.
            Select Case MemoryType
                Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus
                    ' Each value is converted with CBool, so numeric 0 becomes False and any other
                    ' number True. A value that cannot convert throws before anything is sent.
                    Dim vtw = Array.ConvertAll(Of Object, Boolean)(ValuesToWrite.ToArray(), Function(x) CBool(x))
                    Select Case SerialType
                        Case SerialTypes.RTU, SerialTypes.ASCII, SerialTypes.ENRON_RTU, SerialTypes.ENRON_ASCII
                            If m_ModbusType = ModbusTypes.Master Then
                                ' The single-coil function is used only when single writes are
                                ' enabled and exactly one value is given. Otherwise, even a lone
                                ' value goes out as a multiple-coil write.
                                If m_EnableSingleWrite AndAlso vtw.GetLength(0) = 1 Then
                                    m_ModbusSerialMaster.WriteSingleCoil(DeviceAddressByte, CType(StartAddress, UShort), vtw(0))
                                    If logModbus Then
                                        logString = "WriteSingleCoil: Address: " & StartAddress.ToString & " Value: " & vtw(0).ToString
                                    End If
                                Else
                                    m_ModbusSerialMaster.WriteMultipleCoils(DeviceAddressByte, CType(StartAddress, UShort), vtw)
                                    If logModbus Then
                                        ' The log has one line per value, with the address
                                        ' counting up from StartAddress. For example, StartAddress
                                        ' 10 with values True, False gives lines "10 True" and "11
                                        ' False".
                                        Dim RegisterAddress As Integer = StartAddress
                                        Dim sb As New StringBuilder
                                        sb.AppendLine("WriteMultipleCoils:")
                                        sb.AppendLine("Address Value")
                                        For Each value In vtw
                                            sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                            RegisterAddress += 1
                                        Next
                                        logString = sb.ToString()
                                    End If
                                End If
                            Else
                                ' As a slave, nothing is sent. The values are stored in the serial
                                ' slave's coil store, and a remote master sees them on its next
                                ' read.
                                m_ModbusSerialSlave.DataStore.CoilDiscretes.WritePoints(CType(StartAddress, UShort), vtw)
                                If logModbus Then
                                    Dim RegisterAddress As Integer = StartAddress
                                    Dim sb As New StringBuilder
                                    sb.AppendLine("Slave WriteMultipleCoils:")
                                    sb.AppendLine("Address Value")
                                    For Each value In vtw
                                        sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                        RegisterAddress += 1
                                    Next
                                    logString = sb.ToString()
                                End If
                            End If
                        ' Plain TCP and Enron TCP share the same coil handling, because coils are
                        ' single bits in both variants.
                        Case SerialTypes.TCP, SerialTypes.ENRON_TCP
                            If m_ModbusType = ModbusTypes.Master Then
                                If m_EnableSingleWrite AndAlso vtw.GetLength(0) = 1 Then
                                    ' emptyTagConfig starts True only when no tags are configured,
                                    ' and it is cleared once the first write succeeds. With tags
                                    ' configured, any failure is rethrown to the outer Catch. With
                                    ' none, the catch reconnects if the TCP client has dropped,
                                    ' and the write below is repeated once.
                                    Dim emptyTagConfig = (m_TagConfigAll.Count = 0)
                                    Try
                                        m_ModbusIpMaster.WriteSingleCoil(DeviceAddressByte, CType(StartAddress, UShort), vtw(0))
                                        emptyTagConfig = False
                                    Catch ex As Exception
                                        If m_TagConfigAll.Count <> 0 Then Throw
                                        If m_TagConfigAll.Count = 0 Then
                                            If m_ModbusType = ModbusTypes.Master Then
                                                If SerialType = SerialTypes.TCP OrElse SerialType = SerialTypes.ENRON_TCP Then
                                                    If m_TCPClient.Connected = False Then
                                                        Connect(False)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End Try
                                    ' This retry runs only when the first attempt failed while no
                                    ' tags were configured, whether or not a reconnect happened.
                                    ' If the retry also throws, the outer Catch reports the
                                    ' failure.
                                    If emptyTagConfig Then
                                        m_ModbusIpMaster.WriteSingleCoil(DeviceAddressByte, CType(StartAddress, UShort), vtw(0))
                                    End If

                                    If logModbus Then
                                        logString = "WriteSingleCoil: Address: " & StartAddress.ToString & " Value: " & vtw(0).ToString
                                    End If
                                Else
                                    Dim registerAddress As Integer = StartAddress
                                    ' This is the same one-retry pattern as the single-coil write
                                    ' above, applied to the multiple-coil function.
                                    Dim emptyTagConfig = (m_TagConfigAll.Count = 0)
                                    Try
                                        m_ModbusIpMaster.WriteMultipleCoils(DeviceAddressByte, CType(StartAddress, UShort), vtw)
                                        emptyTagConfig = False
                                    Catch ex As Exception
                                        If m_TagConfigAll.Count <> 0 Then Throw
                                        If m_TagConfigAll.Count = 0 Then
                                            If m_ModbusType = ModbusTypes.Master Then
                                                If SerialType = SerialTypes.TCP OrElse SerialType = SerialTypes.ENRON_TCP Then
                                                    If m_TCPClient.Connected = False Then
                                                        Connect(False)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End Try
                                    If emptyTagConfig Then
                                        m_ModbusIpMaster.WriteMultipleCoils(DeviceAddressByte, CType(StartAddress, UShort), vtw)
                                    End If

                                    If logModbus Then
                                        Dim sb As New StringBuilder
                                        sb.AppendLine("WriteMultipleCoils:")
                                        sb.AppendLine("Address Value")
                                        For Each value In vtw
                                            sb.AppendLine(registerAddress.ToString + " " + value.ToString)
                                            registerAddress += 1
                                        Next
                                        logString = sb.ToString()
                                    End If
                                End If
                                ' m_ModbusDelayBetweenPackets is in seconds and is converted to
                                ' milliseconds; for example, 0.25 sleeps 250 ms. The sleep blocks
                                ' the calling thread after each TCP master coil write, single or
                                ' multiple.
                                If m_ModbusDelayBetweenPackets > 0 Then System.Threading.Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                            Else
                                ' This is the TCP slave's coil store, the counterpart of the
                                ' serial slave store used above.
                                m_ModbusTcpSlave.DataStore.CoilDiscretes.WritePoints(CType(StartAddress, UShort), vtw)
                                If logModbus Then
                                    Dim RegisterAddress As Integer = StartAddress
                                    Dim sb As New StringBuilder
                                    sb.AppendLine("Slave WriteMultipleCoils:")
                                    sb.AppendLine("Address Value")
                                    For Each value In vtw
                                        sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                        RegisterAddress += 1
                                    Next
                                    logString = sb.ToString()
                                End If
                            End If
                    End Select
                ' Input status bits are read-only to a Modbus master, so only slave mode writes
                ' them, into the local discrete-input store. In master mode this case writes
                ' nothing, and the success handling after the Select still runs.
                Case ClassParameterModbusTag.ModbusMemoryTypes.InputStatus
                    If m_ModbusType = ModbusTypes.Slave Then
                        Dim vtw = Array.ConvertAll(Of Object, Boolean)(ValuesToWrite.ToArray(), Function(x) CBool(x))
                        Select Case SerialType
                            Case SerialTypes.RTU, SerialTypes.ASCII, SerialTypes.ENRON_RTU, SerialTypes.ENRON_ASCII
                                ' The serial and TCP slaves keep separate data stores, so the
                                ' protocol variant picks which one receives the bits.
                                m_ModbusSerialSlave.DataStore.CoilInputs.WritePoints(CType(StartAddress, UShort), vtw)
                                If logModbus Then
                                    Dim RegisterAddress As Integer = StartAddress
                                    Dim sb As New StringBuilder
                                    sb.AppendLine("Slave WriteMultipleInputStatus:")
                                    sb.AppendLine("Address Value")
                                    For Each value In vtw
                                        sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                        RegisterAddress += 1
                                    Next
                                    logString = sb.ToString()
                                End If
                            Case SerialTypes.TCP, SerialTypes.ENRON_TCP
                                m_ModbusTcpSlave.DataStore.CoilInputs.WritePoints(CType(StartAddress, UShort), vtw)
                                If logModbus Then
                                    Dim RegisterAddress As Integer = StartAddress
                                    Dim sb As New StringBuilder
                                    sb.AppendLine("Slave WriteMultipleInputStatus:")
                                    sb.AppendLine("Address Value")
                                    For Each value In vtw
                                        sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                        RegisterAddress += 1
                                    Next
                                    logString = sb.ToString()
                                End If
                        End Select
                    End If
                ' Input registers are likewise filled only in slave mode. CUShort throws for
                ' values below 0 or above 65535, which sends the whole batch down the failure path
                ' before any register is stored.
                Case ClassParameterModbusTag.ModbusMemoryTypes.InputRegister
                    If m_ModbusType = ModbusTypes.Slave Then
                        Dim vtw = Array.ConvertAll(Of Object, UShort)(ValuesToWrite.ToArray(), Function(x) CUShort(x))
                        Select Case SerialType
                            Case SerialTypes.RTU, SerialTypes.ASCII, SerialTypes.ENRON_RTU, SerialTypes.ENRON_ASCII
                                m_ModbusSerialSlave.DataStore.InputRegisters.WritePoints(CType(StartAddress, UShort), vtw)
                                If logModbus Then
                                    Dim RegisterAddress As Integer = StartAddress
                                    Dim sb As New StringBuilder
                                    sb.AppendLine("Slave WriteMultipleInputRegisters:")
                                    sb.AppendLine("Address UInt16 Value")
                                    For Each value In vtw
                                        sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                        RegisterAddress += 1
                                    Next
                                    logString = sb.ToString()
                                End If
                            Case SerialTypes.TCP, SerialTypes.ENRON_TCP
                                m_ModbusTcpSlave.DataStore.InputRegisters.WritePoints(CType(StartAddress, UShort), vtw)
                                If logModbus Then
                                    Dim RegisterAddress As Integer = StartAddress
                                    Dim sb As New StringBuilder
                                    sb.AppendLine("Slave WriteMultipleInputRegisters:")
                                    sb.AppendLine("Address UInt16 Value")
                                    For Each value In vtw
                                        sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                        RegisterAddress += 1
                                    Next
                                    logString = sb.ToString()
                                End If
                        End Select
                    End If
                Case ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister
                    ' Master holding-register writes split by protocol. Plain RTU, ASCII and TCP
                    ' send 16-bit registers only when IsUInt32 is False, and the Enron variants
                    ' send 32-bit registers only when IsUInt32 is True. Any other combination
                    ' writes nothing and then falls through to the success handling.
                    If m_ModbusType = ModbusTypes.Master Then
                        Select Case SerialType
                            Case SerialTypes.RTU, SerialTypes.ASCII
                                If Not IsUInt32 Then
                                    Dim vtw = Array.ConvertAll(Of Object, UShort)(ValuesToWrite.ToArray(), Function(x) CUShort(x))
                                    ' The single-register function is chosen under the same rule
                                    ' as coils: enabled, and exactly one value.
                                    If m_EnableSingleWrite AndAlso vtw.GetLength(0) = 1 Then
                                        m_ModbusSerialMaster.WriteSingleRegister(DeviceAddressByte, CType(StartAddress, UShort), vtw(0))
                                        If logModbus Then
                                            logString = "WriteSingleRegister: Address: " & StartAddress.ToString & " UInt16 Value: " & vtw(0).ToString
                                        End If
                                    Else
                                        m_ModbusSerialMaster.WriteMultipleRegisters(DeviceAddressByte, CType(StartAddress, UShort), vtw)
                                        If logModbus Then
                                            Dim RegisterAddress As Integer = StartAddress
                                            Dim sb As New StringBuilder
                                            sb.AppendLine("WriteMultipleRegisters:")
                                            sb.AppendLine("Address UInt16 Value")
                                            For Each value In vtw
                                                sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                                RegisterAddress += 1
                                            Next
                                            logString = sb.ToString()
                                        End If
                                    End If
                                End If
                            Case SerialTypes.TCP
                                If Not IsUInt32 Then
                                    Dim vtw = Array.ConvertAll(Of Object, UShort)(ValuesToWrite.ToArray(), Function(x) CUShort(x))
                                    If m_EnableSingleWrite AndAlso vtw.GetLength(0) = 1 Then
                                        ' This is the same retry-once pattern as the TCP coil
                                        ' writes. It retries only when no tags are configured,
                                        ' after reconnecting a dropped client, and rethrows
                                        ' otherwise.
                                        Dim emptyTagConfig = (m_TagConfigAll.Count = 0)
                                        Try
                                            m_ModbusIpMaster.WriteSingleRegister(DeviceAddressByte, CType(StartAddress, UShort), vtw(0))
                                            emptyTagConfig = False
                                        Catch ex As Exception
                                            If m_TagConfigAll.Count <> 0 Then Throw
                                            If m_TagConfigAll.Count = 0 Then
                                                If m_ModbusType = ModbusTypes.Master Then
                                                    If SerialType = SerialTypes.TCP OrElse SerialType = SerialTypes.ENRON_TCP Then
                                                        If m_TCPClient.Connected = False Then
                                                            Connect(False)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End Try
                                        ' The repeated single-register write happens only after a
                                        ' failed first attempt with an empty tag configuration.
                                        If emptyTagConfig Then
                                            m_ModbusIpMaster.WriteSingleRegister(DeviceAddressByte, CType(StartAddress, UShort), vtw(0))
                                        End If

                                        If logModbus Then
                                            logString = "WriteSingleRegister: Address: " & StartAddress.ToString & " UInt16 Value: " & vtw(0).ToString
                                        End If
                                    Else
                                        ' The multiple-register write uses the same retry-once
                                        ' rule as the single write above.
                                        Dim emptyTagConfig = (m_TagConfigAll.Count = 0)
                                        Try
                                            m_ModbusIpMaster.WriteMultipleRegisters(DeviceAddressByte, CType(StartAddress, UShort), vtw)
                                            emptyTagConfig = False
                                        Catch ex As Exception
                                            If m_TagConfigAll.Count <> 0 Then Throw
                                            If m_TagConfigAll.Count = 0 Then
                                                If m_ModbusType = ModbusTypes.Master Then
                                                    If SerialType = SerialTypes.TCP OrElse SerialType = SerialTypes.ENRON_TCP Then
                                                        If m_TCPClient.Connected = False Then
                                                            Connect(False)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End Try
                                        If emptyTagConfig Then
                                            m_ModbusIpMaster.WriteMultipleRegisters(DeviceAddressByte, CType(StartAddress, UShort), vtw)
                                        End If
                                        If logModbus Then
                                            Dim RegisterAddress As Integer = StartAddress
                                            Dim sb As New StringBuilder
                                            sb.AppendLine("WriteMultipleRegisters:")
                                            sb.AppendLine("Address UInt16 Value")
                                            For Each value In vtw
                                                sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                                RegisterAddress += 1
                                            Next
                                            logString = sb.ToString()
                                        End If
                                    End If
                                    ' The packet delay applies after TCP 16-bit register writes.
                                    ' The Enron TCP branch below has neither a delay nor a retry.
                                    If m_ModbusDelayBetweenPackets > 0 Then System.Threading.Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                End If
                            Case SerialTypes.ENRON_RTU, SerialTypes.ENRON_ASCII
                                If IsUInt32 Then
                                    Dim vtw = Array.ConvertAll(Of Object, UInt32)(ValuesToWrite.ToArray(), Function(x) CUInt(x))
                                    If m_EnableSingleWrite AndAlso vtw.GetLength(0) = 1 Then
                                        ' The NModbus Enron extension methods take an
                                        ' IModbusMaster, so the serial master is cast to that
                                        ' interface. Each value is passed as one UInt32.
                                        EnronModbus.WriteSingleRegister32(CType(m_ModbusSerialMaster, IModbusMaster), DeviceAddressByte, CType(StartAddress, UShort), vtw(0))
                                        If logModbus Then
                                            logString = "WriteSingleRegister32: Address: " & StartAddress.ToString & " UInt32 Value: " & vtw(0).ToString
                                        End If
                                    Else
                                        EnronModbus.WriteMultipleRegisters32(CType(m_ModbusSerialMaster, IModbusMaster), DeviceAddressByte, CType(StartAddress, UShort), vtw)
                                        If logModbus Then
                                            Dim RegisterAddress As Integer = StartAddress
                                            Dim sb As New StringBuilder
                                            sb.AppendLine("WriteMultipleRegisters32:")
                                            sb.AppendLine("Address UInt32 Value")
                                            ' Each UInt32 value is logged at the next address
                                            ' after the previous one, starting at StartAddress.
                                            For Each value In vtw
                                                sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                                RegisterAddress += 1
                                            Next
                                            logString = sb.ToString()
                                        End If
                                    End If
                                End If
                            Case SerialTypes.ENRON_TCP
                                If IsUInt32 Then
                                    Dim vtw = Array.ConvertAll(Of Object, UInt32)(ValuesToWrite.ToArray(), Function(x) CUInt(x))
                                    If m_EnableSingleWrite AndAlso vtw.GetLength(0) = 1 Then
                                        ' The IP master is cast to IModbusMaster in the same way
                                        ' for Enron TCP. Any failure here goes straight to the
                                        ' outer Catch.
                                        EnronModbus.WriteSingleRegister32(CType(m_ModbusIpMaster, IModbusMaster), DeviceAddressByte, CType(StartAddress, UShort), vtw(0))
                                        If logModbus Then
                                            logString = "WriteSingleRegister32: Address: " & StartAddress.ToString & " UInt32 Value: " & vtw(0).ToString
                                        End If
                                    Else
                                        EnronModbus.WriteMultipleRegisters32(CType(m_ModbusIpMaster, IModbusMaster), DeviceAddressByte, CType(StartAddress, UShort), vtw)
                                        If logModbus Then
                                            Dim RegisterAddress As Integer = StartAddress
                                            Dim sb As New StringBuilder
                                            sb.AppendLine("WriteMultipleRegisters32:")
                                            sb.AppendLine("Address UInt32 Value")
                                            For Each value In vtw
                                                sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                                RegisterAddress += 1
                                            Next
                                            logString = sb.ToString()
                                        End If
                                    End If
                                End If
                        End Select
                    Else
                        ' In slave mode, every value is stored as a 16-bit register whatever
                        ' IsUInt32 says. CUShort throws for values outside 0 to 65535.
                        Dim vtw = Array.ConvertAll(Of Object, UShort)(ValuesToWrite.ToArray(), Function(x) CUShort(x))
                        Select Case SerialType
                            Case SerialTypes.RTU, SerialTypes.ASCII, SerialTypes.ENRON_RTU, SerialTypes.ENRON_ASCII
                                ' Serial and Enron serial variants share the serial slave's
                                ' holding-register store.
                                m_ModbusSerialSlave.DataStore.HoldingRegisters.WritePoints(CType(StartAddress, UShort), vtw)
                                If logModbus Then
                                    Dim RegisterAddress As Integer = StartAddress
                                    Dim sb As New StringBuilder
                                    sb.AppendLine("Slave WriteMultipleRegisters:")
                                    sb.AppendLine("Address UInt16 Value")
                                    For Each value In vtw
                                        sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                        RegisterAddress += 1
                                    Next
                                    logString = sb.ToString()
                                End If
                            Case SerialTypes.TCP, SerialTypes.ENRON_TCP
                                ' Plain and Enron TCP share the TCP slave's holding-register
                                ' store.
                                m_ModbusTcpSlave.DataStore.HoldingRegisters.WritePoints(CType(StartAddress, UShort), vtw)
                                If logModbus Then
                                    Dim RegisterAddress As Integer = StartAddress
                                    Dim sb As New StringBuilder
                                    sb.AppendLine("Slave WriteMultipleRegisters:")
                                    sb.AppendLine("Address UInt16 Value")
                                    For Each value In vtw
                                        sb.AppendLine(RegisterAddress.ToString + " " + value.ToString)
                                        RegisterAddress += 1
                                    Next
                                    logString = sb.ToString()
                                End If
                        End Select
                    End If
            End Select
            ' The success path matches the two lists by index. When an entry's flag is True and
            ' its okToUse is True, the transaction's callback receives StatusCodes.Good with its
            ' own callback data. A throwing callback is ignored, so the remaining entries are
            ' still signalled.
            For i = 0 To UseGuidList.Count - 1
                Dim useGuid As Boolean = CBool(UseGuidList(i))
                Dim cmd As ClassOPCUAWriteData = CType(OPCUAWriteDataList(i), ClassOPCUAWriteData)
                If useGuid Then
                    Try
                        If cmd.okToUse Then
                            CType(CType(cmd.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(cmd.operationHandle, CType(cmd.transaction, TransactionHandle).CallbackData, StatusCodes.Good, False)
                        End If
                    Catch
                    End Try
                End If
                ' Write-tag results get code 0 on success; the failure path below uses 10 for the
                ' same fields.
                If cmd.UseWriteTagsResult Then
                    ModuleCommon_Utils.SetWriteTagsResult(cmd.UseWriteTagsResult, cmd.writeTagsGuid, cmd.writeTagsIndex, 0)
                End If
            Next
            ' Each quality delegate is passed True. Exceptions are caught per delegate, so one
            ' failing handler does not stop the others.
            For i = 0 To delList.Count - 1
                Try
                    CType(delList(i), ModuleCommon.DelegateQualityUpdate)(True)
                Catch
                End Try
            Next
            ' The driver-wide write quality is marked good only after every requester has been
            ' notified.
            UpdateWriteQuality(True)
            ' m_SystemErrorModbusComm02 is set by the first failed write and cleared here by the
            ' first successful one. The log entry and alarm therefore fire once per change of
            ' state, not on every write.
            If m_SystemErrorModbusComm02 Then
                m_SystemErrorModbusComm02 = False 'Stops Spaming the log
                FENREVELLogs.LogSystemError(0, False, "Modbus", m_Name, "Communications - 002", 2, "ClassDriverInterfaceRuntime: WriteModbusValues Main OK", False, False, "")
                ' This posts under the same alarm key used on failure, with the flag argument
                ' False instead of True.
                FENREVELAlarms.PostAlarm("Modbus-" + m_Name + "-002", "OPC", "Communications", 0, m_Name + " WriteModbusValues OK", False, 0)
            End If
        Catch exw As Exception
            ' Any failure above, including conversion and address overflows and rethrown write
            ' errors, replaces the log text with the exception message. The caller receives that
            ' as the return value.
            logString = "Exception: " + exw.Message
            UpdateWriteQuality(False)

            ' The same OPC UA callbacks are signalled with StatusCodes.BadNoCommunication, and
            ' callback exceptions are again swallowed per entry.
            For i = 0 To UseGuidList.Count - 1
                Dim useGuid As Boolean = CBool(UseGuidList(i))
                Dim del As ClassOPCUAWriteData = CType(OPCUAWriteDataList(i), ClassOPCUAWriteData)
                If useGuid Then
                    Try
                        If del.okToUse Then
                            CType(CType(del.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(del.operationHandle, CType(del.transaction, TransactionHandle).CallbackData, StatusCodes.BadNoCommunication, False)
                        End If
                    Catch
                    End Try
                End If
                If del.UseWriteTagsResult Then
                    ' Failure reports code 10 where success reports 0.
                    ModuleCommon_Utils.SetWriteTagsResult(del.UseWriteTagsResult, del.writeTagsGuid, del.writeTagsIndex, 10)
                End If
            Next
            For i = 0 To delList.Count - 1
                Try
                    ' Quality delegates are passed False, each inside its own Try so all of them
                    ' are called.
                    CType(delList(i), ModuleCommon.DelegateQualityUpdate)(False)
                Catch
                End Try
            Next
            ' The stack-frame log entry and the alarm are produced only on the first failure after
            ' a success, or on the first failure while the flag is still False.
            If Not m_SystemErrorModbusComm02 Then
                m_SystemErrorModbusComm02 = True 'Stops Spaming the log
                FENREVELLogs.LogSystemErrorWithStack(0, True, "Modbus", m_Name, "Communications - 002", 2, "ClassDriverInterfaceRuntime: WriteModbusValues Main Exception: " + exw.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                FENREVELAlarms.PostAlarm("Modbus-" + m_Name + "-002", "OPC", "Communications", 0, m_Name + " WriteModbusValues Main Exception: " + exw.Message, True, 0)
            End If

            ' For a master, either a framing desync detected by ModbusFramingDesync or an
            ' exception whose message contains "disposed" (any case) closes the TCP client. All
            ' three connected flags are then cleared, so the connection state no longer reports a
            ' live link.
            If m_ModbusType = ModbusTypes.Master Then
                If exw IsNot Nothing AndAlso exw.Message IsNot Nothing Then
                    If ModbusFramingDesync(exw) OrElse exw.Message.IndexOf("disposed", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Try
                            ' Errors from Close are ignored so the flag resets below are always
                            ' reached.
                            If m_TCPClient IsNot Nothing Then m_TCPClient.Close()
                        Catch
                        End Try
                        m_TCPClientConnected = False
                        m_ModbusIpMasterConnected = False
                        m_ModbusSerialMasterConnected = False
                    End If
                End If
            End If
        End Try
        ' Both the success path and the Catch end here; only the negative start-address check
        ' returns earlier.
        Return logString
    End Function

    ''' <summary>
    ''' This holds the fields for one tag's publish topic. TagId, Problem and Hint start as empty
    ''' strings, while Topic starts as Nothing.
    ''' </summary>
    Private NotInheritable Class PublishTopicResult
        Public TagId As String = ""
        Public Topic As String
        Public Problem As String = ""
        Public Hint As String = ""
    End Class

    ''' <summary>
    ''' This groups state for publishing, holding the source text, pattern, output format, schema,
    ''' build time, format context and per-key property maps.
    ''' </summary>
    Private NotInheritable Class PublishTopicState
        Public Text As String = ""
        Public Pattern As PublishTopicPattern
        Public OutputFormat As ClassFENREVELProperties.KafkaOutputFormats
        Public Schema As String
        Public Built As Date
        Public Context As SchemaFormatContext
        Public Properties As Dictionary(Of String, Dictionary(Of String, Object))

        ''' <summary>
        ''' Topics is created once per instance, and its reference cannot be replaced, though
        ''' entries can be added or removed. Keys compare ordinally, so names differing only in case
        ''' are separate entries.
        ''' </summary>
        Public ReadOnly Topics As New Dictionary(Of String, PublishTopicResult)(StringComparer.Ordinal)

    End Class

End Class
