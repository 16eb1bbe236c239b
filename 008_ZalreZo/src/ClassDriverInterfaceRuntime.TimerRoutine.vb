' Runs one pass of a driver interface's periodic work. It first guards against re-entry and
' shutdown. It then builds a fresh per-pass state and hands it through a fixed sequence of step
' routines: connection setup, channel update, optional publish, data setup, device read, optional
' writes, post-read, data processing and epilogue. The fields m_InTimerRoutine and m_AllowedToRun
' gate each pass, and each exit after the first guard reports completion through
' FENREVELDrivers.DriverInterfaceDone. An exception from any step is caught once, and it is logged
' and alarmed only until m_SystemError04 is set.
Option Strict On
Option Explicit On

Imports System.IO.Ports
Imports System.Security.Cryptography.X509Certificates

Imports Azure.Data.SchemaRegistry
Imports Azure.Messaging.EventHubs.Producer
Imports M2Mqtt.Session
Imports Microsoft.Azure.Devices.Client
Imports MQTTnet.Protocol
Imports MTConnect

Imports NModbus

Partial Public Class ClassDriverInterfaceRuntime


    Private Sub TimerRoutine()
        ' Leaves without reporting done when neither this interface nor all interfaces are
        ' permitted to run.
        If (Not m_AllowedToRun) And (Not ModuleCommon.AllDriverInterfacesAllowedToRun) Then Exit Sub
        ' A pass already in progress means this call re-entered, so it clears permission and
        ' reports done but leaves m_InTimerRoutine set for the running pass to clear.
        If m_InTimerRoutine Then
            m_AllowedToRun = False
            FENREVELDrivers.DriverInterfaceDone(m_Name)
            Exit Sub
        End If
        m_InTimerRoutine = True
        If IsShutdown Then
            ' On shutdown both flags are cleared before reporting done, so no further pass does
            ' work.
            m_InTimerRoutine = False
            m_AllowedToRun = False
            FENREVELDrivers.DriverInterfaceDone(m_Name)
            Exit Sub
        End If
        ' A new state object per pass lets the steps share flags such as ProcessData, LocSpBReady
        ' and LogModbus without carrying them between passes.
        Dim Tstate As New DriverRuntimeState
        Tstate.CurrentTime = DateTime.UtcNow
        Try
            TimerStep_ConnectionSetup(Tstate)

            TimerStep_ChannelUpdate(Tstate)

            'Create Edge of Network Connection to SpBHost
            If m_Driver = DriverTypes.SparkplugB Then
                If m_MQTTChannel Is Nothing Then m_MQTTChannel = New ClassMQTTChannel_45(m_Name, Me)
                If m_MQTTChannel IsNot Nothing Then
                    'Don't read or publish SpB protocol message until the SpBHost is online
                    If m_MQTTChannel.SpBHostOnline Then
                        ' Set only when the SpB host is online and the mode is Edge_x_Node;
                        ' otherwise it keeps its default.
                        Tstate.LocSpBReady = If(m_SpBMode = ClassFENREVELProperties.SpBModes.Edge_x_Node, True, False)
                    End If
                End If
            End If
            'Publish Selected Tags Data if Enabled
            If ((m_Publish_Selected_Tags) Or (Tstate.LocSpBReady) Or (m_Driver = DriverTypes.Snowflake)) AndAlso (m_EnableToUse) Then
                'MUST ONLY SET m_SpBReadyForDataWrite TRUE AFTER Tstate.LocSpBReady IS STABLE!!
                m_SpBReadyForDataWrite = True
                TimerStep_Publish(Tstate)
            End If

            TimerStep_ProcessDataSetup(Tstate)

            TimerStep_DeviceRead(Tstate)

            If m_WriteValuesAvailable Then
                TimerStep_WriteValues(Tstate)
            End If

            TimerStep_PostDeviceRead(Tstate)

            ' A disabled Modbus interface with m_GoodQualityWhenDisabled still processes data.
            If Tstate.ProcessData And ((m_EnableToUse) Or (m_GoodQualityWhenDisabled And (m_Driver = DriverTypes.Modbus))) Then
                TimerStep_ProcessData(Tstate)
            ElseIf Not m_EnableToUse And m_GoodQualityWhenDisabled Then
                'hold last values with their last quality codes, don't do anything here (RT7646)
            Else
                ' Every other case marks all values bad for the epilogue to act on.
                Tstate.LocalAllValuesAreBad = True
            End If

            TimerStep_Epilogue(Tstate)

        Catch ex As Exception
            If ((m_Driver = DriverTypes.ABLogix) Or (m_Driver = DriverTypes.ABSmart) Or (m_Driver = DriverTypes.ABClassic) Or (m_Driver = DriverTypes.Siemens)) Then
                If FENREVELLogs.m_LogTransactionsABandSiemens Then FENREVELLogs.LogCustomString("Driver-" & m_Name, "*** Driver Runtime TimerRoutine: Main Exception: " & ex.Message)
            End If
            ' The flag limits this log and alarm to the first exception.
            If Not m_SystemError04 Then
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "System - 004", 4, "ClassDriverInterfaceRuntime: TimerRoutine: state.StepNumber: " & Tstate.StepNumber.ToString & " Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                FENREVELAlarms.PostAlarm("Modbus" & "-" & m_Name & "-Config-004", "OPC", "Communications", 0, m_Name & " Modbus TimerRoutine: Main Exception: " & ex.Message, True, 0.0)
                m_SystemError04 = True
            End If
        End Try
        ' Modbus text gathered by the steps is written after the Try, so it is logged even when a
        ' step threw.
        If Tstate.LogModbus Then
            If Tstate.LogModbusString.Length > 0 Then FENREVELLogs.LogCustom("Modbus-" & m_Name, Tstate.LogModbusString.ToString)
        End If

        m_InTimerRoutine = False
        m_AllowedToRun = False
        FENREVELDrivers.DriverInterfaceDone(m_Name)

    End Sub

End Class
