Imports CallaTec

Partial Public Class ClassDriverInterfaceRuntime

	'Modbus Errors

#Region "UI Status"

	''' <summary>Driver name key, for the general tag monitor filter.</summary>
	Friend ReadOnly Property Name As String
		Get
			Return m_Name
		End Get
	End Property

	''' <summary>Driver type, for the general tag monitor filter.</summary>
	Friend ReadOnly Property Driver As DriverTypes
		Get
			Return m_Driver
		End Get
	End Property


	Friend ReadOnly Property BACnetDriver As ZalreZo.BACnetDriver.DriverInterface
		Get
			Return m_BACnetDriver
		End Get
	End Property

	''' <summary>
	''' Resolves this driver's UI status into one of seven keywords the Add Driver panel's status indicator understands: 
	''' "connected", "connecting", "ok", "error", "disabled", "simulating", "na". Each driver type exposes its status 
	''' differently, so this abstracts that into a single label the UI just paints.
	''' </summary>
	Friend Function GetUIStatus() As String

		Try

			' Order matters: disabled wins over simulating, and both win over any driver
			' health signal.
			If Not m_EnableToUse Then
				Return "disabled"

			ElseIf m_Simulate OrElse m_Connection = ConnectionTypes.Simulation Then
				Return "simulating"

			Else
				Select Case m_Driver

					Case DriverTypes.Modbus
						'Error states map to "error". There is no connection signal while 
						'connecting, so a clean channel is green ("ok").
						If m_SystemErrorModbusComm01 OrElse m_SystemErrorModbusComm02 OrElse m_SystemErrorModbusComm03 OrElse m_SystemErrorModbusComm04 OrElse m_SystemErrorModbusComm05 OrElse m_SystemErrorModbusComm06 OrElse m_SystemErrorModbusComm07 Then
							Return "error"
						End If
						Return "ok"

					Case DriverTypes.ABLogix, DriverTypes.ABClassic, DriverTypes.Siemens
						If m_AutomatedSolutionsChannel Is Nothing Then Return "connecting"
						' A missing channel means it has not been created yet, so it shows
						' "connecting". For channels that also report IsConnected, the comm
						' error is checked first, so a failed disconnected channel shows
						' "error".
						If m_AutomatedSolutionsChannel.HasCommError Then Return "error"
						Return "ok"

					Case DriverTypes.ABSmart
						If m_ABSmartChannel Is Nothing Then Return "connecting"
						If m_ABSmartChannel.HasCommError Then Return "error"
						If Not m_ABSmartChannel.IsConnected Then Return "connecting"
						Return "ok"

					Case DriverTypes.SNMP
						If m_SNMPChannel Is Nothing Then Return "connecting"
						If m_SNMPChannel.HasCommError Then Return "error"
						If Not m_SNMPChannel.IsConnected Then Return "connecting"
						Return "ok"

					Case DriverTypes.MQTT, DriverTypes.SparkplugB
						'MQTT channels connect asynchronously, so the status carries connecting/connected too.
						If m_MQTTChannel Is Nothing Then Return "connecting"
						If m_MQTTChannel.HasCommError Then Return "error"
						' MQTT reports "connected" rather than "ok" once its client is up.
						If m_MQTTChannel.m_ClientConnected Then Return "connected"
						Return "connecting"

					Case DriverTypes.OPCUA
						Return ModuleCommon.OPCUAMaster.GetUIStatus(m_Name)

					Case DriverTypes.Kafka
						Return ModuleCommon.Kafka_45.GetUIStatus(m_Name)

					Case DriverTypes.Snowflake
						Return ModuleCommon.SnowflakeMaster.GetUIStatus(m_Name)

					Case DriverTypes.AWSIoTGateway
						Return ModuleOPCSystems_45.AWSIoTGateway_45.GetUIStatus(m_Name)

					Case DriverTypes.MTConnect
						If m_MTConnectDriver Is Nothing Then Return "connecting"
						Return m_MTConnectDriver.GetUIStatus()

					Case DriverTypes.BACnet
						If m_BACnetDriver Is Nothing Then Return "connecting"
						Return m_BACnetDriver.GetUIStatus()

					Case DriverTypes.Database
						If m_DatabaseDriver Is Nothing Then Return "connecting"
						Return m_DatabaseDriver.GetUIStatus()

					Case DriverTypes.oBIX
						'An oBIX client is online once it can read its configured paths; FirstTryDone tells
						'"connecting" from "error" before the first connect attempt has run.
						Dim oBIXClient = m_oBIX_Client
						If oBIXClient Is Nothing OrElse Not oBIXClient.FirstTryDone Then Return "connecting"
						Return If(oBIXClient.Online, "ok", "error")

					Case Else
						'Drivers with no health signal exposed.
						Return "na"

				End Select
			End If

		Catch
		End Try

		' Any exception while reading a driver's status ends here as "na" instead of reaching
		' the UI.
		Return "na"

	End Function

#End Region

	''' <summary>
	''' Clears the Modbus comm errors.
	''' </summary>
	Private Sub ClearModbusCommErrors()

		' Each flag is reset before logging. Only raised flags produce a log entry and an "OK"
		' alarm post, so repeated calls while healthy post nothing.
		If m_SystemErrorModbusComm01 Then
			m_SystemErrorModbusComm01 = False
			FENREVELLogs.LogSystemError(0, False, "Modbus", m_Name, "Communications - 001", 1, "Modbus Comm OK", False, False, "")
			' The alarm key includes the driver name, so each driver's communication alarm is
			' tracked separately.
			FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-001", "OPC", "Communications", 0, m_Name & " Modbus Comm OK", False, 0.0)
		End If

		If m_SystemErrorModbusComm04 Then
			m_SystemErrorModbusComm04 = False
			FENREVELLogs.LogSystemError(0, False, "Modbus", m_Name, "Communications - 004", 4, "Modbus Comm OK", False, False, "")
			FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-004", "OPC", "Communications", 0, m_Name & " Modbus Comm OK", False, 0.0)
		End If

		If m_SystemErrorModbusComm05 Then
			m_SystemErrorModbusComm05 = False
			FENREVELLogs.LogSystemError(0, False, "Modbus", m_Name, "Communications - 005", 5, "Modbus Comm OK", False, False, "")
			FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-005", "OPC", "Communications", 0, m_Name & " Modbus Comm OK", False, 0.0)
		End If

		If m_SystemErrorModbusComm06 Then
			m_SystemErrorModbusComm06 = False
			FENREVELLogs.LogSystemError(0, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm OK", False, False, "")
			FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-006", "OPC", "Communications", 0, m_Name & " Modbus Comm OK", False, 0.0)
		End If

	End Sub

	''' <summary>
	''' Shared validation used by the device editors: accepts a hostname, an IPv4 (four 0-255
	''' octets), or an IPv6 address. A string that contains a letter is treated as a hostname and accepted without deep verification.
	''' </summary>
	Friend Shared Function IsValidDeviceAddress(raw As String) As Boolean

		' Nothing and whitespace-only input are both rejected.
		Dim value = If(raw, "").Trim()
		If value.Length = 0 Then Return False

		'Letters are only valid for a hostname.
		For Each c In value
			' Any ASCII letter returns True at once, before the colon check. So IPv6 text with
			' hex letters such as "fe80::1" is accepted here, and only digit-and-colon forms
			' such as "::1" reach TryParse.
			If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) Then Return True
		Next
		If value.Contains(":"c) Then
			'IPv6 — let the runtime parser decide.
			Dim ignored As System.Net.IPAddress = Nothing
			Return System.Net.IPAddress.TryParse(value, ignored)
		End If

		'Otherwise insist on a valid IPv4: four dotted 0-255 octets.
		Dim parts = value.Split("."c)
		' "1.2.3" gives three parts, and a trailing dot as in "1.2.3.4." gives five, so both
		' fail.
		If parts.Length <> 4 Then Return False
		For Each p In parts
			' The length limit and the digit loop run before TryParse, because TryParse alone
			' would accept "+1" or " 1". For example, "010" passes, while "0010" and "-0"
			' fail.
			If p.Length = 0 OrElse p.Length > 3 Then Return False
			Dim oct As Integer
			For Each c In p
				If c < "0"c OrElse c > "9"c Then Return False
			Next
			If Not Integer.TryParse(p, oct) OrElse oct < 0 OrElse oct > 255 Then Return False
		Next

		Return True

	End Function

	''' <summary>
	''' Validation of an ABClassic (PCCC) device address. A direct connection takes a plain IPv4 (or hostname) device IP; a 
	''' ControlLogix Gateway (CLG DH) connection takes a comma-separated 5-part routing path with the gateway IP first:
	''' GatewayIP,Backplane,DHRIOSlot,Channel,Node — e.g. 192.168.1.125,1,2,A,7. Fills [out] with [severity, message, kind] triples
	''' (severity "error" blocks Save; "warning" is a suggestion). An IP that looks like a routing path on a direct
	''' connection (or the reverse) gets a warning offering to switch the Classic Type.
	''' </summary>
	Private Shared Sub ValidateABClassicDeviceAddress(abClassicType As String, ip As String, [out] As List(Of String()))

		' The type is compared exactly and case-sensitively, so any value other than "CLG_DH"
		' is treated as a direct connection. The ip argument must not be Nothing, because
		' Contains is called on it.
		If abClassicType = "CLG_DH" Then
			'ControlLogix Gateway DH connection.
			If Not ip.Contains(",") Then
				If IsValidDeviceAddress(ip) Then
					[out].Add(New String() {"warning", "Classic Type is CLG DH (ControlLogix Gateway), but the address is just an IP — a gateway connection needs the full 5-part routing path. Example: 192.168.1.125,1,2,A,7 (GatewayIP,Backplane,DHRIO slot,channel,node). If this is a direct connection, change the Classic Type instead.", "IPAddress"})
				Else
					[out].Add(New String() {"error", "The gateway address """ & ip & """ is not a valid IP address or routing path. Example: 192.168.1.125,1,2,A,7 (GatewayIP,Backplane,DHRIO slot,channel,node).", "IPAddress"})
				End If
				Exit Sub
			End If

			Dim parts As String() = ip.Split(","c)
			If parts.Length <> 5 Then
				[out].Add(New String() {"error", "A ControlLogix Gateway (CLG DH) address needs 5 comma-separated parts — got " & parts.Length.ToString & " in """ & ip & """. Example: 192.168.1.125,1,2,A,7 (GatewayIP,Backplane,DHRIO slot,channel,node).", "IPAddress"})
				Exit Sub
			End If

			' Parts two to five are checked one after another without leaving, so a single
			' save reports every bad part at once.
			If Not IsValidDeviceAddress(parts(0).Trim()) Then
				[out].Add(New String() {"error", "The gateway IP """ & parts(0).Trim() & """ (1st part) is not a valid IP address. Example: 192.168.1.125,1,2,A,7 (GatewayIP,Backplane,DHRIO slot,channel,node).", "IPAddress"})
			End If

			Dim backplane As Integer
			' The value is trimmed and parsed, so "01" counts as 1 and is accepted.
			If Not Integer.TryParse(parts(1).Trim(), backplane) OrElse backplane <> 1 Then
				[out].Add(New String() {"error", "The backplane number (2nd part) is always 1 — got """ & parts(1).Trim() & """. Example: 192.168.1.125,1,2,A,7 (GatewayIP,Backplane,DHRIO slot,channel,node).", "IPAddress"})
			End If

			Dim dhSlot As Integer
			If Not Integer.TryParse(parts(2).Trim(), dhSlot) OrElse dhSlot < 0 Then
				[out].Add(New String() {"error", "The DHRIO slot (3rd part) must be the module's decimal slot number — got """ & parts(2).Trim() & """. Example: 192.168.1.125,1,2,A,7 (GatewayIP,Backplane,DHRIO slot,channel,node).", "IPAddress"})
			End If

			' The channel is case-insensitive, so "a" is accepted.
			Dim dhChannel = parts(3).Trim().ToUpper()
			If dhChannel <> "A" AndAlso dhChannel <> "B" Then
				[out].Add(New String() {"error", "The DHRIO channel (4th part) must be A or B — got """ & parts(3).Trim() & """. Example: 192.168.1.125,1,2,A,7 (GatewayIP,Backplane,DHRIO slot,channel,node).", "IPAddress"})
			End If

			Dim node = parts(4).Trim()
			' An empty node fails. Digits are octal with no length limit, so "17" passes but
			' "8" or "9" does not.
			Dim nodeOk As Boolean = node.Length > 0
			For Each c In node
				If c < "0"c OrElse c > "7"c Then nodeOk = False
			Next
			If Not nodeOk Then
				[out].Add(New String() {"error", "The remote device's node address (5th part) is octal for DH — digits 0-7 only, got """ & node & """. Example: 192.168.1.125,1,2,A,7 (GatewayIP,Backplane,DHRIO slot,channel,node).", "IPAddress"})
				Exit Sub
			End If
		Else
			'Direct connection.
			If ip.Contains(",") Then
				[out].Add(New String() {"warning", "The address """ & ip & """ looks like a ControlLogix Gateway routing path, but the Classic Type is a direct connection — a direct connection takes just the device IP. If this device is reached through a ControlLogix Gateway, set the Classic Type to CLG DH.", "IPAddress"})
				Exit Sub
			End If

			If Not IsValidDeviceAddress(ip) Then
				[out].Add(New String() {"error", "The device address """ & ip & """ is not a valid IP address — check for a typo (an octet over 255, or a missing/extra part).", "IPAddress"})
			End If
		End If

	End Sub

#Region "BACnet Driver"

	'Epoch for converting Windows ticks to unix ms.
	Private Shared ReadOnly m_UnixEpoch As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

#End Region

End Class
