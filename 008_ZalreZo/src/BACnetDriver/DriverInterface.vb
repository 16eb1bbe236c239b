Option Strict On
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO.BACnet
Imports System.Net
Imports System.Threading

Namespace BACnetDriver
''' <summary>
''' The BACnet/IP driver interface. It hosts a BACnet client and the components it composes - address resolver,
''' value dispatcher, poll scheduler, COV manager and writer - as one immutable generation, which is replaced as a
''' whole when the endpoint settings change. The interface instance is long-lived; the TagConfigChange, ReadTags,
''' TimerRoutine and write paths all reference the single private m_Gen field.
''' </summary>
Public Class DriverInterface

	' The BACnet length bounds: ten bits of object type, twenty two bits of object instance (with 4194303 the
	' wildcard "any instance", which is not accepted), and twenty two bits of property identifier.
	Private Const MaxObjectType As Long = 1023
	''' <summary>
	''' Unlike an object instance, a property identifier may take the full 22-bit maximum.
	''' </summary>
	Private Const MaxPropertyId As Long = 4194303

	' A floor on the return-to-online time (in seconds), so a garbled return to online setting can not make the
	' driver interface reopen the endpoint in a tight loop against a failing network.
	Private Const MinReopenSeconds As Double = 5.0

	' The polling rate of a device read item: a tag with a negative rate is neither polled nor subscribed for COV,
	' but read on request.
	Public Const DeviceReadPollingRate As Double = -1

	' The name of the driver interface in the Driver Engine.
	Private ReadOnly m_Name As String

	' The object for locking the private Driver Interface data (m_Gen, the settings, the last pushed tags, the
	' fallback set). The configuration lock ConfigLock serializes the reopen and reconfiguration paths, and is always
	' taken before m_Lock.
	Private ReadOnly m_Lock As New Object
	''' <summary>
	''' Taking m_ConfigLock while holding m_Lock would invert the lock order, so the timer paths
	''' take it only with TryEnter.
	''' </summary>
	Private ReadOnly m_ConfigLock As New Object

	' The object for locking the system error flags.
	Private ReadOnly m_ErrorLock As New Object

	' The COV subscriber process identifier; a unique positive integer per driver interface instance.
	Private ReadOnly m_ProcessId As UInteger
	Private Shared s_NextProcessId As Integer = 1000   ' Next value of m_ProcessId to assign

	' The BACnet driver settings of the configured endpoint; Nothing when none is configured.
	Private m_Settings As BACnetDriverSettings

	' The active generation of the BACnet client components; Nothing when no endpoint is open or the driver
	' interface is unlicensed. It is only ever replaced under the configuration lock.
	Private m_Gen As Generation

	' The status report of the endpoint.
	Private m_Status As New BACnetStatus

	' The 30 millisecond timer, and whether its routine is currently executing. The busy flag ensures only one
	' instance of the routine runs at any moment, so a routine that takes longer than the period does not build up
	' a backlog of invocations.
	Private m_Timer As Threading.Timer
	''' <summary>
	''' An Integer, so Interlocked.Exchange can set and test it.
	''' </summary>
	Private m_InTimer As Integer

	' Set by the shutdown routine; a routine that the timer may invoke during or after a shutdown must do
	' nothing.
	Private m_HasBeenShutdown As Boolean

	' The time of the last attempt to open the endpoint, so a failing open is retried at most every return to
	' online period. Date.MinValue means that the endpoint is opened as soon as the timer routine runs and the
	' license is valid.
	Private m_LastOpenAttempt As Date = Date.MinValue

	' The last pushed tags and their value update delegates. They are remembered so the tags can be pushed
	' again to an endpoint that is opened after the tags were configured.
	Private m_LastKeys() As String = New String() {}
	Private m_LastValues() As ClassDriverInterfaceTagAndDelegate = New ClassDriverInterfaceTagAndDelegate() {}

	' The COV tags that fell back to polling in the open generation, the tag paths registered in its dispatcher,
	' and the tags whose polling instead of COV has been logged (logged once, so the log is not flooded). The
	' fallback set is cleared when an endpoint is opened, so COV is tried again for every tag.
	Private ReadOnly m_FallbackToPoll As New HashSet(Of String)(StringComparer.Ordinal)
	Private ReadOnly m_RegisteredPaths As New HashSet(Of String)(StringComparer.Ordinal)
	Private ReadOnly m_CovPolledLogged As New HashSet(Of String)(StringComparer.Ordinal)

	' The constructor for the BACnet/IP driver interface class. The constructor initializes private data objects
	' for the driver interface and starts the timer.
	' Inputs:
	'		name		The name of the driver interface in the Driver Engine.
	Public Sub New(ByVal name As String)

		m_Name = If(name, "")
		' The shared counter starts at 1000, so the first instance gets process identifier 1001
		' and each later one the next value.
		m_ProcessId = CUInt(Interlocked.Increment(s_NextProcessId))

		' Create the timer, running every 30 milliseconds.
		m_Timer = New Threading.Timer(New TimerCallback(AddressOf TimerRoutine), Nothing, 30, 30)

	End Sub

	''' <summary>
	''' The client that performs the reads, writes and COV actions of the interface; Nothing when no endpoint is
	''' open (or while the driver interface is unlicensed).
	''' </summary>
	Friend ReadOnly Property Client As IBACnetClient
		Get
			SyncLock m_Lock
				If m_Gen Is Nothing Then
					Return Nothing
				End If
				Return m_Gen.Host
			End SyncLock
		End Get
	End Property

	''' <summary>
	''' The settings of the configured endpoint; Nothing when none is configured.
	''' </summary>
	Friend ReadOnly Property Settings As BACnetDriverSettings
		Get
			SyncLock m_Lock
				Return m_Settings
			End SyncLock
		End Get
	End Property

	''' <summary>
	''' The driver interface information routine, which is called after communication with the FENREVEL server has
	''' been established, and on all subsequent configuration changes. The information is accepted, or rejected,
	''' as a whole.
	''' If an endpoint is open and the new settings are the same as its settings, nothing changes. Otherwise the
	''' old generation is retired (all queued writes completed as failed, write priorities released, COV
	''' subscriptions cancelled, the tag registrations cleared, the socket released), and the endpoint is opened
	''' with the new settings, a new client and new components, to which the last pushed tags are applied.
	''' </summary>
	''' <param name="info">The driver interface information</param>
	Friend Sub UpdateDriverInterfaceInfo(ByVal info() As Object)

		Dim s As BACnetDriverSettings
		Try
			s = ParseSettings(info)
		Catch ex As Exception
			' A parse failure leaves the open generation and its settings unchanged.
			SetSystemError(m_Config02_Endpoint, True, "Configuration - 002", 2, "UpdateDriverInterfaceInfo: " + ex.Message)
			Return
		End Try

		SyncLock m_ConfigLock

			Dim oldGen As Generation = Nothing
			Dim status As BACnetStatus = Nothing
			Dim unchanged As Boolean = False
			SyncLock m_Lock
				' A reconfiguration revives an interface that was shut down, and recreates the
				' timer if a final shutdown disposed it.
				m_HasBeenShutdown = False
				If m_Timer Is Nothing Then
					m_Timer = New Threading.Timer(New TimerCallback(AddressOf TimerRoutine), Nothing, 30, 30)
				End If

				' An unopened endpoint (m_Gen is Nothing) is reopened even when the settings are
				' unchanged, so a configuration push also retries a failed open at once.
				If Not (m_Gen Is Nothing) AndAlso s.SameAs(m_Settings) Then
					' Nothing that the open endpoint depends on has changed; the settings of the open endpoint
					' remain those in use.
					unchanged = True
				Else
					oldGen = m_Gen
					m_Gen = Nothing
					m_Settings = s
					' A fresh status report is used because the retired generation's components
					' still hold the old one.
					m_Status = New BACnetStatus()
					status = m_Status
				End If
			End SyncLock

			If unchanged Then
				SetSystemError(m_Config02_Endpoint, False, "Configuration - 002", 2, "UpdateDriverInterfaceInfo: OK")
				Return
			End If

			' The old generation is retired before the new endpoint is opened, so its socket is
			' released before the new one is acquired. This runs outside m_Lock, so the timer and
			' tag paths are not held up while it is torn down.
			Retire(oldGen, "the BACnet driver interface " + m_Name + " was reconfigured")
			OpenEndpoint(s, status)

		End SyncLock

	End Sub

	' The BACnet/IP client is licensed to run only if the license has been read, and the license permits it;
	' otherwise the driver interface sends nothing, every value is delivered with bad quality and the writes are
	' refused.
	Private Shared Function LicensedToRun() As Boolean
		Return (FENREVELLicense.LicenseScanned AndAlso FENREVELLicense.BACnet_License)
	End Function

	''' <summary>
	''' Assembles the BACnet driver settings from the driver interface information, which must have at least
	''' 16 entries.
	''' </summary>
	Private Shared Function ParseSettings(ByVal info() As Object) As BACnetDriverSettings

		' Entries 3 to 15 are read, so at least 16 are needed; entries 0 to 2 are not used here.
		If (info Is Nothing) OrElse (info.Length < 16) Then
			Throw New ArgumentException("the driver interface information has " & If(info Is Nothing, 0, info.Length).ToString(CultureInfo.InvariantCulture) & " entries; 16 are needed")
		End If

		Dim s As New BACnetDriverSettings()

		' The endpoint settings.
		s.Endpoint.LocalAddress = If(CStr(info(3)), "").Trim
		s.Endpoint.LocalPort = CInt(info(4))
		s.Endpoint.UseBbmd = CBool(info(5))
		s.Endpoint.BbmdAddress = If(CStr(info(6)), "").Trim
		s.Endpoint.BbmdTimeToLive = CInt(info(7))

		s.DiscoveryCacheLifetime = CInt(info(8))
		s.EnableCov = CBool(info(9))
		s.CovLifetime = CInt(info(10))
		s.MaxObjectsPerRead = CInt(info(11))
		s.TimeoutMs = CInt(info(12))
		s.Retries = CInt(info(13))
		s.BadMessagesToOffline = CInt(info(14))
		s.ReturnToOnlineSeconds = CDbl(info(15))

		Return s

	End Function

	''' <summary>
	''' Opens the network endpoint for the requested settings, and builds a generation of client and components on
	''' it. A failure to open the endpoint leaves the driver interface in the configuration error state, with the
	''' exception message and a hint as the error text; the timer retries the open at the return to online period.
	''' </summary>
	''' <param name="s">The requested settings</param>
	''' <param name="status">The status report the settings are applied to</param>
	Private Sub OpenEndpoint(ByVal s As BACnetDriverSettings, ByVal status As BACnetStatus)

		If Not LicensedToRun() Then
			' The endpoint is opened when the timer routine runs and the license is valid.
			HoldClosed(status)
			Return
		End If

		' A failing open is not retried more often than the return to online period.
		SyncLock m_Lock
			' The attempt time is stamped before the open, so a success and a failure both start
			' the return to online period.
			m_LastOpenAttempt = Date.UtcNow
		End SyncLock

		' The key is taken before the open, so the error text names the endpoint even when Acquire
		' throws.
		Dim endpoint = s.Endpoint.EndpointKey()

		Dim host As BACnetClientHost
		Dim gen As Generation
		Try
			host = BACnetClientHost.Acquire(s.Endpoint, AddressOf LogTransaction)
			gen = BuildGeneration(host, s, status)
		Catch ex As Exception
			status.ReportConfigurationError(ex.Message)
			Dim hint As String = ""
			' A missing local address is not given the hint about the local address and port.
			If TypeOf ex IsNot BACnetLocalAddressRequiredException Then
				hint = ". Check Local IP Address (an IPv4 address of this computer, or empty for all interfaces) and that Local UDP Port is free."
			End If
			SetSystemError(m_Config02_Endpoint, True, "Configuration - 002", 2, "Cannot open BACnet/IP endpoint " & endpoint & ": " & ex.Message & hint)
			LogTransaction("cannot open BACnet/IP endpoint " & endpoint & ": " & ex.Message)
			Return
		End Try

		Dim superseded As Boolean = False
		SyncLock m_Lock
			' Publish the generation unless the driver interface has been shut down or re-configured since the
			' settings were read.
			superseded = m_HasBeenShutdown OrElse Not (m_Gen Is Nothing) OrElse Not ReferenceEquals(m_Settings, s)
			If Not superseded Then
				m_Gen = gen

				' The status report now describes the open endpoint.
				status.ClearConfigurationError()

				' A tag moved to polling by a rejected COV subscription stays there only for the lifetime of that
				' generation; a fresh endpoint tries COV again for every configured tag.
				m_FallbackToPoll.Clear()
				m_CovPolledLogged.Clear()

				ApplyTags(gen, True)
			End If
		End SyncLock
		If superseded Then
			Retire(gen, "the BACnet driver interface " & m_Name & " was reconfigured")
			Return
		End If

		SetSystemError(m_Config02_Endpoint, False, "Configuration - 002", 2, "BACnet endpoint " & endpoint & " opened")

	End Sub

	''' <summary>
	''' Holds the endpoint closed while BACnet is not licensed. Until the license has been read, the status only
	''' reports the wait; afterwards the interface is marked unlicensed, the tags are set to bad quality and the
	''' license error channel 001 is set.
	''' </summary>
	''' <param name="status">The status report that carries the message.</param>
	Private Sub HoldClosed(ByVal status As BACnetStatus)

		' Before the license is read, the tags are not marked bad and the interface is not marked
		' unlicensed, so start-up does not produce a burst of bad quality.
		If Not FENREVELLicense.LicenseScanned Then
			status.ReportConfigurationError("waiting for the license to load")
			Return
		End If

		Dim values() As ClassDriverInterfaceTagAndDelegate
		SyncLock m_Lock
			If m_HasBeenShutdown Then
				Return
			End If

			' With this flag set, TagConfigChange and the timer know the tags must stay at bad
			' quality until the license is valid again.
			m_Unlicensed = True
			values = m_LastValues
		End SyncLock

		status.ReportConfigurationError(NotLicensedText)
		MarkAllBad(values)
		SetSystemError(m_License01, True, "License - 001", 1, NotLicensedText)

	End Sub

	''' <summary>
	''' The text of the license error channel, and of the unlicensed status of the interface.
	''' </summary>
	Private Const NotLicensedText As String = "BACnet is not licensed; the driver sends nothing, values are set to bad quality and writes are refused"

	' Set while the driver interface is held closed because BACnet is not licensed; the status text and the
	' license error channel 001 have then been set by HoldClosed.
	Private m_Unlicensed As Boolean

	' Sets every BACnet tag among the delegate values to bad quality.
	Private Sub MarkAllBad(ByVal values() As ClassDriverInterfaceTagAndDelegate)

		If values Is Nothing OrElse values.Length = 0 Then
			Return
		End If

		Dim ts As Date = If(ModuleCommon.TimeStampIsUTC, Date.UtcNow, Date.Now)
		For Each t In values
			If t Is Nothing OrElse t.DataSource <> ClassParameter.ParameterSourceType.BACnet Then
				Continue For
			End If

			Dim del = t.DelegateForValueUpdate
			If del Is Nothing Then
				Continue For
			End If

			Dim address As BACnetTagAddress = Nothing
			Dim rate As Double = 0, target As BACnetTargetType = Nothing, reason As String = Nothing
			If Not TryReadTag(t, address, rate, target, reason) Then
				Continue For
			End If

			Try
				' The value array carries the interface name, the address key and no value,
				' delivered with quality False.
				del.Invoke(New Object() {m_Name, address.Key, Nothing, -1}, ts, False, False)
			Catch ex As Exception
				LogTransaction("setting " + t.FullTagPath + " to bad quality failed: " + ex.Message)
			End Try
		Next

	End Sub

	''' <summary>
	''' Stops the interface when BACnet is no longer licensed: the open generation is retired and the endpoint is
	''' held closed. The configuration lock is taken with TryEnter, so the stop is retried at the next timer tick
	''' instead of blocking, and the locking order configuration lock before instance lock is observed.
	''' </summary>
	Private Sub StopUnlicensed()

		SyncLock m_Lock
			' Once the interface is unlicensed and closed there is nothing more to stop. Without
			' this return, every 30 ms tick would retire nothing and set the tags to bad quality
			' again.
			If m_HasBeenShutdown OrElse (m_Unlicensed AndAlso m_Gen Is Nothing) Then
				Return
			End If
		End SyncLock

		' m_Unlicensed is still False when the lock is busy, so the next tick tries again.
		If Not Monitor.TryEnter(m_ConfigLock) Then
			Return
		End If

		Dim gen As Generation
		Dim status As BACnetStatus
		Try
			SyncLock m_Lock
				If m_HasBeenShutdown Then
					Return
				End If

				gen = m_Gen
				m_Gen = Nothing
				' The status report is replaced only when a generation was open; an interface
				' already closed keeps its current message.
				If gen IsNot Nothing Then
					m_Status = New BACnetStatus()
				End If
				status = m_Status
			End SyncLock

			Retire(gen, "BACnet is not licensed")

			HoldClosed(status)
		Finally
			Monitor.Exit(m_ConfigLock)
		End Try

	End Sub

	' Builds the generation of components for a newly-opened endpoint: the dispatcher, the address resolver, the
	' poll scheduler, the COV manager and the writer. A failure retires the part that was built and rethrows.
	Private Function BuildGeneration(ByVal host As BACnetClientHost, ByVal s As BACnetDriverSettings, ByVal status As BACnetStatus) As Generation

		Dim gen As New Generation() With {.Host = host, .Endpoint = s.Endpoint.Clone()}
		Try
			' A lifetime of zero or less becomes 1 second; for example, 0 gives 1.
			Dim lifetime As UInt32 = CUInt(Math.Max(1, s.CovLifetime))

			Dim clock As Func(Of Date) = Function() Date.UtcNow
			Dim log As Action(Of String) = AddressOf LogTransaction

			gen.Dispatcher = New BACnetValueDispatcher(m_Name, log)
			gen.Resolver = New BACnetAddressResolver(host, s.DiscoveryCacheLifetime, s.BadMessagesToOffline, s.ReturnToOnlineSeconds, clock, log)
			gen.Scheduler = New BACnetPollScheduler(host, gen.Resolver, gen.Dispatcher, status, clock, log) With {.MaxObjectsPerRead = s.MaxObjectsPerRead, .TimeoutMs = s.TimeoutMs, .Retries = s.Retries}
			gen.Cov = New BACnetCovManager(host, gen.Resolver, gen.Dispatcher, status, clock, log) With {.LifetimeSeconds = lifetime, .TimeoutMs = s.TimeoutMs, .Retries = s.Retries, .SubscriberProcessId = m_ProcessId}
			' The handler captures this generation, so OnCovRejected can ignore rejections from a
			' generation that has since been replaced. The delegate is stored so Retire can remove
			' the same instance; a new lambda would not match it.
			gen.CovRejected = Sub(a As BACnetTagAddress) OnCovRejected(gen, a)

			' A tag whose COV subscription is rejected falls back to polling.
			AddHandler gen.Cov.SubscriptionRejected, gen.CovRejected

			gen.CovInitialRead = Sub(a As IList(Of BACnetTagAddress)) gen.Scheduler.ReadNow(a)

			' The initial read that the COV manager asks for is done by the scheduler.
			AddHandler gen.Cov.InitialReadNeeded, gen.CovInitialRead

			gen.Writer = New BACnetWriter(host, gen.Resolver, gen.Dispatcher, status, log) With {.TimeoutMs = s.TimeoutMs, .Retries = s.Retries}

		Catch
			' Host is set when the generation is created, so a component constructor that throws
			' still has the acquired socket released here.
			Retire(gen, "the BACnet driver interface " & m_Name & " could not be started")
			Throw
		End Try

		Return gen

	End Function

	' Retires a whole generation: queued writes are completed as failed and the held write priorities are
	' released; the COV subscriptions are cancelled and the manager detached; the address resolver is detached and
	' the dispatcher cleared; the socket is released. The routine is also called to roll back a failed open, when
	' only part of the generation exists. Each step is guarded, so a failing step does not stop the others.
	Private Sub Retire(ByVal gen As Generation, ByVal reason As String)

		If gen Is Nothing Then
			Return
		End If

		' Complete every queued write as failed, and release the held write priorities now, since a retired
		' writer runs no timer.
		Try
			If gen.Writer IsNot Nothing Then
				gen.Writer.FailQueued(reason)
			End If
		Catch ex As Exception
			LogTransaction("failing the queued writes failed: " + ex.Message)
		End Try
		Try
			If gen.Writer IsNot Nothing Then
				gen.Writer.ReleaseHeldNow()
			End If
		Catch ex As Exception
			LogTransaction("releasing the held write priorities failed: " + ex.Message)
		End Try

		' Cancel the COV subscriptions, and detach the COV manager.
		Try
			If gen.Cov IsNot Nothing Then
				gen.Cov.CancelAllNow()
			End If
		Catch ex As Exception
			LogTransaction("cancelling the COV subscriptions failed: " + ex.Message)
		End Try
		Try
			If gen.Cov IsNot Nothing Then
				If gen.CovRejected IsNot Nothing Then
					RemoveHandler gen.Cov.SubscriptionRejected, gen.CovRejected
				End If
				If gen.CovInitialRead IsNot Nothing Then
					RemoveHandler gen.Cov.InitialReadNeeded, gen.CovInitialRead
				End If
				gen.Cov.Detach()
			End If
		Catch ex As Exception
			LogTransaction("detaching the COV manager failed: " + ex.Message)
		End Try

		' Detach the address resolver, then clear the tag registrations, then release the socket.
		Try
			If gen.Resolver IsNot Nothing Then
				gen.Resolver.Detach()
			End If
		Catch ex As Exception
			LogTransaction("detaching the address resolver failed: " + ex.Message)
		End Try
		Try
			If gen.Dispatcher IsNot Nothing Then
				gen.Dispatcher.Clear()
			End If
		Catch ex As Exception
			LogTransaction("clearing the tag registrations failed: " + ex.Message)
		End Try

		Try
			If gen.Host IsNot Nothing Then
				gen.Host.Release(gen.Endpoint)
			End If
		Catch ex As Exception
			LogTransaction("releasing the BACnet endpoint failed: " + ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Stores the configured tags and their value update delegates, and applies them to the open generation.
	''' While no endpoint is open because BACnet is not licensed, the tags are set to bad quality.
	''' The last configured tags are stored regardless of whether the driver interface is licensed.
	''' </summary>
	''' <param name="keys">The system tag identifiers.</param>
	''' <param name="values">The delegate values.</param>
	Friend Sub TagConfigChange(ByVal keys() As String, ByVal values() As ClassDriverInterfaceTagAndDelegate)

		Dim markOffline() As ClassDriverInterfaceTagAndDelegate = Nothing

		SyncLock m_Lock

			' Nothing becomes an empty array, so later loops over the stored tags need no null
			' check.
			m_LastKeys = If(keys, New String() {})
			m_LastValues = If(values, New ClassDriverInterfaceTagAndDelegate() {})

			If m_Gen Is Nothing Then
				' No endpoint is open; only an unlicensed driver interface sets the tags to bad quality here.
				If Not m_Unlicensed OrElse m_HasBeenShutdown Then
					Return
				End If

				markOffline = m_LastValues
			Else
				ApplyTags(m_Gen, True)
				Return
			End If
		End SyncLock

		If markOffline IsNot Nothing Then
			MarkAllBad(markOffline)
		End If

	End Sub

	' The system error flags of the driver interface.
	Private m_Config01_TagConfig As Boolean
	Private m_Config02_Endpoint As Boolean
	Private m_Config03_BadTagAddress As Boolean
	Private m_License01 As Boolean

	' Applies the configured tags to a generation: registers the tags (when register is True), and splits them
	' into polled and COV tags for the scheduler and the COV manager. It is called from TagConfigChange,
	' OpenEndpoint and OnCovRejected.
	' Invariants: must be externally locked.
	Private Sub ApplyTags(ByVal gen As Generation, ByVal register As Boolean)

		Try

			If register Then
				' A full apply rebuilds every registration from scratch. m_RegisteredPaths mirrors
				' the dispatcher, so UpdateDeviceReadItems can tell which paths are already
				' registered.
				gen.Dispatcher.Clear()
				m_RegisteredPaths.Clear()
			End If

			Dim polled As New List(Of BACnetPolledTag)()
			Dim covTags As New List(Of BACnetTagAddress)()
			Dim bad As New List(Of String)()
			Dim covEnabledForSettings As Boolean = (m_Settings IsNot Nothing) AndAlso m_Settings.EnableCov

			For Each t In m_LastValues

				If (t Is Nothing) OrElse (t.DataSource <> ClassParameter.ParameterSourceType.BACnet) Then
					Continue For
				End If
				Dim address As BACnetTagAddress = Nothing
				Dim rate As Double = 0
				Dim target As BACnetTargetType = Nothing
				Dim reason As String = Nothing
				If Not TryReadTag(t, address, rate, target, reason) Then
					bad.Add(t.FullTagPath + " (" + reason + ")")
					Continue For
				End If

				If register Then

					' Register the tag for value delivery, if it has a value update delegate.
					Dim del = t.DelegateForValueUpdate
					If del IsNot Nothing Then
						gen.Dispatcher.Register(address, t.FullTagPath, target, Sub(raw, ts, q) Deliver(del, raw, ts, q))
						m_RegisteredPaths.Add(If(t.FullTagPath, ""))
					End If
				End If

				' A tag with a negative rate (a device read item) is neither polled nor subscribed for COV; it is
				' read on request.
				If rate < 0 Then
					Continue For
				End If

				' The COV path is taken only when COV is enabled in the settings, the tag asks for
				' COV and it has not fallen back to polling in this generation. All other tags are
				' polled.
				If covEnabledForSettings AndAlso address.UseCov AndAlso Not m_FallbackToPoll.Contains(address.Key) Then

					' A tag whose property can not be carried by COV notifications is polled at its rate instead,
					' and this is logged once.
					If BACnetCovManager.CanUseCov(address) Then
						covTags.Add(address)
						Continue For
					End If

					If m_CovPolledLogged.Add(address.Key) Then
						LogTransaction("tag " & t.FullTagPath & " (" & address.Key & ") uses COV, but COV notifications carry only the whole Present Value and Status Flags; it is polled every " & rate.ToString(CultureInfo.InvariantCulture) & " s instead")
					End If
				End If

				polled.Add(New BACnetPolledTag() With {.Address = address, .PollingRateSeconds = rate, .TargetType = target})
			Next

			' Both lists are always passed, even when empty, so tags removed from the
			' configuration stop being polled or subscribed.
			gen.Scheduler.SetTags(polled)
			gen.Cov.SetTags(covTags)

			If bad.Count > 0 Then

				' A re-apply after a COV rejection (register False) does not log the bad tags
				' again, but the error channel is still set.
				If register Then
					For Each s In bad
						LogTransaction("tag " & s & " is not read")
					Next
				End If
				' Only the first five bad tags are named. With 7 bad tags the text lists five of
				' them followed by "; ...".
				SetSystemError(m_Config03_BadTagAddress, True, "Configuration - 003", 3, bad.Count.ToString(CultureInfo.InvariantCulture) & " tag(s) have an invalid BACnet address and are not read: " & String.Join("; ", bad.Take(5)) & If(bad.Count > 5, "; ...", ""))
			Else
				SetSystemError(m_Config03_BadTagAddress, False, "Configuration - 003", 3, "Tag addresses OK")
			End If

			SetSystemError(m_Config01_TagConfig, False, "Configuration - 001", 1, "TagConfigChange: OK")

		Catch ex As Exception
			SetSystemError(m_Config01_TagConfig, True, "Configuration - 001", 1, "TagConfigChange: " + ex.Message)
		End Try

	End Sub

	' Reads a tag delegate value's BACnet address, polling rate and target type from its driver interface
	' information - entries 1 to 9: device instance, object type, object instance, property identifier, array
	' index, write priority, COV flag, polling rate, data type.
	Private Shared Function TryReadTag(ByVal t As ClassDriverInterfaceTagAndDelegate, ByRef address As BACnetTagAddress, ByRef rate As Double,
			ByRef target As BACnetTargetType, ByRef reason As String) As Boolean

		address = Nothing
		rate = 0
		target = BACnetTargetType.Other
		reason = Nothing
		Try
			Dim info = t.DriverInterfaceData
			' Entries 1 to 9 are read, so at least 10 entries are needed.
			If (info Is Nothing) OrElse (info.Length < 10) Then
				reason = "its BACnet address is incomplete"
				Return False
			End If

			If Not TryMakeAddress(info(1), info(2), info(3), info(4), info(5), info(6), Convert.ToBoolean(info(7), CultureInfo.InvariantCulture), address, reason) Then
				Return False
			End If

			rate = Convert.ToDouble(info(8), CultureInfo.InvariantCulture)
			target = ToTargetType(Convert.ToInt32(info(9), CultureInfo.InvariantCulture))
			Return True
		Catch ex As Exception
			address = Nothing
			reason = "its BACnet address cannot be read: " + ex.Message
			Return False
		End Try

	End Function

	' Builds a tag's BACnet driver address from its driver interface information values, rejecting values that
	' can not be encoded (or can not be returned, like a wildcard object instance).
	Private Shared Function TryMakeAddress(ByVal device As Object, ByVal objectType As Object, ByVal instance As Object, ByVal propertyId As Object,
			ByVal arrayIndex As Object, ByVal priority As Object, ByVal useCov As Boolean,
			ByRef address As BACnetTagAddress, ByRef reason As String) As Boolean

		address = Nothing
		reason = Nothing
		Dim d As Long = Convert.ToInt64(device, CultureInfo.InvariantCulture)
		Dim o As Long = Convert.ToInt64(objectType, CultureInfo.InvariantCulture)
		Dim i As Long = Convert.ToInt64(instance, CultureInfo.InvariantCulture)
		Dim p As Long = Convert.ToInt64(propertyId, CultureInfo.InvariantCulture)

		' The checks run in a fixed order, and only the first value out of range is reported.
		If (o < 0) OrElse (o > MaxObjectType) Then
			reason = "object type " + o.ToString(CultureInfo.InvariantCulture) + " is outside 0.." + MaxObjectType.ToString(CultureInfo.InvariantCulture)
		ElseIf (d < 0) OrElse (d > 4194302L) Then
			reason = "device instance " + d.ToString(CultureInfo.InvariantCulture) + " is outside 0.." + (4194302UI).ToString(CultureInfo.InvariantCulture)
		ElseIf (i < 0) OrElse (i > 4194302L) Then
			reason = "object instance " + i.ToString(CultureInfo.InvariantCulture) + " is outside 0.." + (4194302UI).ToString(CultureInfo.InvariantCulture)
		ElseIf (p < 0) OrElse (p > MaxPropertyId) Then
			reason = "property identifier " + p.ToString(CultureInfo.InvariantCulture) + " is outside 0.." + MaxPropertyId.ToString(CultureInfo.InvariantCulture)
		End If
		If reason IsNot Nothing Then
			Return False
		End If

		' The narrowing conversions cannot overflow, since d, o, i and p were range-checked above.
		address = New BACnetTagAddress(CUInt(d), CType(CUInt(o), BacnetObjectTypes), CUInt(i), CUInt(p), Convert.ToInt32(arrayIndex, CultureInfo.InvariantCulture), Convert.ToInt32(priority, CultureInfo.InvariantCulture), useCov)
		Return True

	End Function

	' COV rejection handler: moves a tag whose COV subscription was rejected to polling, for the lifetime of the
	' generation.
	Private Sub OnCovRejected(ByVal gen As Generation, ByVal address As BACnetTagAddress)

		If address Is Nothing Then
			Return
		End If

		SyncLock m_Lock
			If Not ReferenceEquals(m_Gen, gen) Then
				Return
			End If

			' Each address falls back only once.
			If Not m_FallbackToPoll.Add(address.Key) Then
				Return
			End If

			' register False keeps the dispatcher registrations and only redoes the split between
			' polled and COV tags.
			ApplyTags(gen, False)
		End SyncLock

	End Sub

	''' <summary>
	''' Registers a set of device read items on the open endpoint and reads them at once. Items with an invalid
	''' address are logged and reported on the error channel 003; while no endpoint is open, the items are set to
	''' bad quality.
	''' </summary>
	''' <param name="items">The device read items</param>
	Friend Sub UpdateDeviceReadItems(ByVal items() As ClassDriverInterfaceTagAndDelegate)

		If (items Is Nothing) OrElse (items.Length = 0) Then
			Return
		End If

		Dim gen As Generation = Nothing
		Dim reads As New List(Of BACnetTagAddress)()
		Dim bad As New List(Of String)()
		' The offline delegates are collected under m_Lock and invoked after it is released, so no
		' update delegate runs while the lock is held.
		Dim offline As New List(Of KeyValuePair(Of ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues, String))()

		SyncLock m_Lock

			If m_HasBeenShutdown Then
				Return
			End If

			gen = m_Gen
			For Each t In items

				If (t IsNot Nothing) AndAlso (t.DataSource = ClassParameter.ParameterSourceType.BACnet) Then
					Dim address As BACnetTagAddress = Nothing
					Dim rate As Double = 0
					Dim target As BACnetTargetType = Nothing
					Dim reason As String = Nothing

					If Not TryReadTag(t, address, rate, target, reason) Then
						bad.Add(t.FullTagPath + " (" + reason + ")")
					Else

						Dim del = t.DelegateForValueUpdate

						' Without an open endpoint the item gets bad quality whether or not BACnet
						' is licensed.
						If gen Is Nothing Then

							' No endpoint is open: the item is set to bad quality below.
							If del IsNot Nothing Then
								offline.Add(New KeyValuePair(Of ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues, String)(del, address.Key))
							End If
							Continue For
						End If

						If del IsNot Nothing Then
							' Register each path once; a re-pushed item keeps its registration.
							If m_RegisteredPaths.Add(If(t.FullTagPath, "")) Then
								gen.Dispatcher.Register(address, t.FullTagPath, target, Sub(raw, ts, q) Deliver(del, raw, ts, q))
							End If
						End If
						reads.Add(address)
					End If
				End If
			Next
		End SyncLock

		If bad.Count > 0 Then
			For Each s In bad
				LogTransaction("device read of " + s + " is not done")
			Next
			SetSystemError(m_Config03_BadTagAddress, True, "Configuration - 003", 3, bad.Count.ToString(CultureInfo.InvariantCulture) & " device read item(s) have an invalid BACnet address and are not read: " & String.Join("; ", bad.Take(5)) & If(bad.Count > 5, "; ...", ""))
		End If

		If offline.Count > 0 Then
			' The driver interface is not licensed, or the endpoint is not open; signal the bad quality.
			Dim ts As Date = If(ModuleCommon.TimeStampIsUTC, Date.UtcNow, Date.Now)
			For Each t In offline
				Try
					t.Key.Invoke(New Object() {m_Name, t.Value, Nothing, -1}, ts, False, False)
				Catch ex As Exception
					LogTransaction("device read of " + t.Value + ": delivering bad quality failed: " + ex.Message)
				End Try
			Next
			LogTransaction(offline.Count.ToString(CultureInfo.InvariantCulture) & " device read item(s) set to bad quality: no BACnet endpoint is open")
		End If

		' The items are registered in the dispatcher before the read is queued, so a response resolves the value
		' delegates. The read runs on the generation that was open when the items were registered.
		If gen IsNot Nothing AndAlso reads.Count > 0 Then
			gen.Scheduler.ReadNow(reads)
		End If

	End Sub

	' Delivers a BACnet value to the Driver Engine update delegate: the quality is forced false while BACnet is
	' not licensed, and the timestamp is converted to local time unless UTC time stamps are selected.
	Private Sub Deliver(ByVal del As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues,
			ByVal raw() As Object, ByVal ts As Date, ByVal quality As Boolean)

		Dim localTs As Date = If(ModuleCommon.TimeStampIsUTC, ts, ts.ToLocalTime)
		' The license is checked on every delivery, so values already queued when the license
		' lapses still arrive with bad quality.
		del.Invoke(raw, localTs, quality AndAlso LicensedToRun(), False)

	End Sub

	' Converts the data type of a BACnet tag delegate to its value target type.
	Private Shared Function ToTargetType(ByVal dataType As Integer) As BACnetTargetType

		Select Case CType(dataType, ClassParameter.DataTypeTypes)
			Case ClassParameter.DataTypeTypes.LogicalDiscrete : Return BACnetTargetType.Boolean
			Case ClassParameter.DataTypeTypes.SingleFloat, ClassParameter.DataTypeTypes.DoubleFloat : Return BACnetTargetType.Double
			Case ClassParameter.DataTypeTypes.TextString, ClassParameter.DataTypeTypes.JSON :  Return BACnetTargetType.String

			Case ClassParameter.DataTypeTypes.SByteInteger, ClassParameter.DataTypeTypes.ByteInteger,
				 ClassParameter.DataTypeTypes.ShortInteger, ClassParameter.DataTypeTypes.UShortInteger,
				 ClassParameter.DataTypeTypes.IntegerNumber, ClassParameter.DataTypeTypes.UIntegerNumber,
				 ClassParameter.DataTypeTypes.LongInteger, ClassParameter.DataTypeTypes.ULongInteger
				Return BACnetTargetType.Integer

			Case Else
				Return BACnetTargetType.Other
		End Select

	End Function

	''' <summary>
	''' Carries out a BACnet write. The outcome is reported exactly once through a WriteCompletion: the write tags
	''' result, the OPC UA write callback and the quality update delegate. A write is refused while BACnet is not
	''' licensed or the address is invalid, and completed as offline when no endpoint is open.
	''' </summary>
	''' <param name="info">The driver interface information of the write (at least 19 entries).</param>
	Friend Sub WriteValue(ByVal info() As Object)

		' Entry 18 holds the value to write.
		If (info Is Nothing) OrElse (info.Length < 19) Then
			LogTransaction("a write without the expected 19 slots was ignored")
			Return
		End If

		Dim cmp As WriteCompletion
		Try
			' A constructor that throws leaves no completion, so such a write has no result
			' reported.
			cmp = New WriteCompletion(Me, info)
		Catch ex As Exception
			LogTransaction("a write whose result slots cannot be read was ignored: " + ex.Message)
			Return
		End Try

		If Not LicensedToRun() Then
			' BACnet is not licensed; the writes are not performed.
			cmp.Description = If(TryCast(info(1), String), "(no address)")
			cmp.Complete(BACnetWriteOutcome.Failed, "refused: BACnet is not licensed")
			Return
		End If

		Dim address As BACnetTagAddress = Nothing
		Dim reason As String = Nothing
		Try
			' The return value is not used; a Nothing address signals the failure. Writes never
			' use COV.
			TryMakeAddress(info(2), info(3), info(4), info(5), info(6), info(7), False, address, reason)
		Catch ex As Exception
			address = Nothing
			reason = "cannot be read: " + ex.Message
		End Try

		If address Is Nothing Then
			cmp.Description = If(TryCast(info(1), String), "(no address)")
			cmp.Complete(BACnetWriteOutcome.Failed, "the BACnet address is invalid: " + reason)
			Return
		End If
		Dim description As String = address.Key + " priority " + address.WritePriority.ToString(CultureInfo.InvariantCulture)
		cmp.Description = description

		' The number of seconds after which the written value is released.
		Dim releaseAfter As Double = 0
		Try
			' Nothing, DBNull or an unreadable value gives a release time of 0.
			If (info(8) IsNot Nothing) AndAlso (Not TypeOf info(8) Is DBNull) Then
				releaseAfter = Convert.ToDouble(info(8), CultureInfo.InvariantCulture)
			End If
		Catch
			releaseAfter = 0
		End Try

		Dim req As New BACnetWriteRequest() With {.Address = address, .Value = info(18), .ReleaseAfterSeconds = releaseAfter, .Completed = AddressOf cmp.Complete}

		Dim enqueued As Boolean = False
		SyncLock m_Lock
			' The enqueue happens under m_Lock, and every path that takes a generation out of
			' m_Gen does so under m_Lock before retiring it. A write therefore either lands in a
			' generation that Retire will later complete through FailQueued, or it finds no
			' generation and is completed as offline below.
			If (Not m_HasBeenShutdown) AndAlso (m_Gen IsNot Nothing) Then
				m_Gen.Writer.Enqueue(req)
				enqueued = True
			End If
		End SyncLock

		If Not enqueued Then
			cmp.Complete(BACnetWriteOutcome.Offline, "the BACnet driver interface " & m_Name & " has no open endpoint")
		End If

	End Sub

	' The components of one open endpoint: the client host and everything built on it.
	Private NotInheritable Class Generation
		Public Host As BACnetClientHost
		Public Endpoint As BACnetEndpointSettings
		Public Resolver As BACnetAddressResolver
		Public Dispatcher As BACnetValueDispatcher
		Public Scheduler As BACnetPollScheduler
		Public Cov As BACnetCovManager
		Public CovRejected As BACnetCovFallbackHandler
		Public CovInitialRead As BACnetCovReadHandler
		Public Writer As BACnetWriter
	End Class

	' Completes a write at most once: sets the write tags result, answers the OPC UA write callback, calls the
	' quality update delegate, and logs the outcome. The result slots are read from the write's driver interface
	' information (entries 11 to 16).
	Private NotInheritable Class WriteCompletion

		Private ReadOnly m_Owner As DriverInterface
		Private ReadOnly m_UseWriteTagsResult As Boolean
		Private ReadOnly m_WriteTagsIndex As Integer
		Private ReadOnly m_WriteTagsGuid As String
		Private ReadOnly m_UseGuid As Boolean
		Private ReadOnly m_OpcUaWriteData As ClassOPCUAWriteData
		Private ReadOnly m_Quality As ModuleCommon.DelegateQualityUpdate
		Private m_Done As Integer

		Public Description As String = ""

		Public Sub New(ByVal owner As DriverInterface, ByVal info() As Object)

			m_Owner = owner

			m_UseGuid = (info(11) IsNot Nothing) AndAlso CBool(info(11))
			m_OpcUaWriteData = TryCast(info(12), ClassOPCUAWriteData)
			m_Quality = TryCast(info(13), ModuleCommon.DelegateQualityUpdate)
			m_UseWriteTagsResult = (info(14) IsNot Nothing) AndAlso CBool(info(14))
			If m_UseWriteTagsResult Then
				m_WriteTagsIndex = CInt(info(15))
				m_WriteTagsGuid = CStr(info(16))
			End If
		End Sub

		Public Sub Complete(ByVal outcome As BACnetWriteOutcome, ByVal message As String)

			' Complete can be reached from this routine, from the writer and from Retire's
			' FailQueued on different threads. The exchange lets only the first caller report, so
			' the outcome is delivered exactly once.
			If Interlocked.Exchange(m_Done, 1) <> 0 Then
				Return
			End If

			Try
				' Each reporting step is guarded on its own, so a failure in one does not skip the
				' others or the log.
				ModuleCommon_Utils.SetWriteTagsResult(m_UseWriteTagsResult, m_WriteTagsGuid, m_WriteTagsIndex, outcome)
			Catch
			End Try

			If m_UseGuid AndAlso (m_OpcUaWriteData IsNot Nothing) Then
				Try
					If m_OpcUaWriteData.okToUse Then
						' Success maps to Good, Offline to BadNoCommunication and every other
						' outcome to Bad.
						Dim onComplete = CType(CType(m_OpcUaWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler)
						Select Case outcome

							Case BACnetWriteOutcome.Success
								onComplete(m_OpcUaWriteData.operationHandle, CType(m_OpcUaWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
							Case BACnetWriteOutcome.Offline
								onComplete(m_OpcUaWriteData.operationHandle, CType(m_OpcUaWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadNoCommunication, False)
							Case Else
								onComplete(m_OpcUaWriteData.operationHandle, CType(m_OpcUaWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Bad, False)
						End Select
					End If
				Catch
				End Try
			End If

			Try
				If m_Quality IsNot Nothing Then
					' The quality is True only for a successful write.
					m_Quality.Invoke(outcome = BACnetWriteOutcome.Success)
				End If
			Catch
			End Try

			m_Owner.LogTransaction("write " + Description + ": " + outcome.ToString() + If(String.IsNullOrEmpty(message), "", " " + message))

		End Sub
	End Class

	''' <summary>
	''' The timer routine, every 30 milliseconds: it stops the interface while BACnet is not licensed, retries
	''' opening the endpoint at the return to online period, and drives the components of the open generation.
	''' </summary>
	Private m_Comm16_Timer As Boolean
	Private Sub TimerRoutine(ByVal state As Object)

		' Ensure that only one instance of the timer routine is run at any moment, so a routine that takes longer
		' than the period does not build up a backlog of invocations.
		If Interlocked.Exchange(m_InTimer, 1) = 1 Then
			Return
		End If

		Try

			' Stop the interface while BACnet is not licensed.
			If Not LicensedToRun() Then

				StopUnlicensed()
				Return
			End If

			Dim gen As Generation
			Dim tryOpen As Boolean = False
			Dim licenseClearedNow As Boolean = False
			Dim now As Date
			SyncLock m_Lock

				If m_HasBeenShutdown Then
					Return
				End If

				' The license is valid again: retry the endpoint at once.
				If m_Unlicensed Then
					m_Unlicensed = False
					m_LastOpenAttempt = Date.MinValue
					licenseClearedNow = True
				End If

				gen = m_Gen
				If (gen Is Nothing) AndAlso (m_Settings IsNot Nothing) Then

					Dim wait As Double = m_Settings.ReturnToOnlineSeconds
					' A NaN comparison is always false, so NaN needs its own test. A setting of 2
					' seconds becomes 5 seconds.
					If Double.IsNaN(wait) OrElse (wait < MinReopenSeconds) Then
						wait = MinReopenSeconds
					End If
					' For example, with a 5 second wait and the last attempt 3 seconds ago, no
					' open is tried on this tick.
					tryOpen = ((Date.UtcNow - m_LastOpenAttempt).TotalSeconds >= wait)
				End If
			End SyncLock

			' A driver interface that is licensed again clears the license error channel.
			If licenseClearedNow Then
				SetSystemError(m_License01, False, "License - 001", 1, "BACnet Licensed")
			End If

			' The captured generation is driven outside m_Lock.
			If gen Is Nothing Then

				' No open endpoint: the endpoint, if configured, is re-opened once the return to online
				' period has elapsed since the last try.
				If tryOpen Then
					TryReopen()
				End If
				Return
			End If

			' Drive the components of the open generation.
			now = Date.UtcNow
			gen.Dispatcher.Pump()
			gen.Scheduler.Tick(now)
			gen.Cov.Tick(now)
			gen.Writer.Tick()

			SetSystemError(m_Comm16_Timer, False, "Communications - 016", 16, "Timer OK")

		Catch ex As Exception

			SetSystemError(m_Comm16_Timer, True, "Communications - 016", 16, "Timer: " + ex.Message)

		Finally

			' The busy flag is also cleared when the routine returns early.
			Interlocked.Exchange(m_InTimer, 0)
		End Try

	End Sub

	' Re-opens an endpoint that failed to open, with the configured settings and the current status report. The
	' configuration lock is taken with TryEnter, so a busy reconfiguration is not waited for; it is a no-op after
	' a shutdown, or when an endpoint is open or none is configured.
	Private Sub TryReopen()

		' A reconfiguration that holds the lock opens the endpoint itself, so it is not waited
		' for.
		If Not Monitor.TryEnter(m_ConfigLock) Then
			Return
		End If
		Try
			Dim s As BACnetDriverSettings
			Dim status As BACnetStatus
			SyncLock m_Lock
				' The state is checked again under both locks, since it may have changed after the
				' timer decided to reopen.
				If m_HasBeenShutdown OrElse (m_Gen IsNot Nothing) OrElse (m_Settings Is Nothing) Then
					Return
				End If

				s = m_Settings
				status = m_Status
			End SyncLock

			OpenEndpoint(s, status)
		Finally
			Monitor.Exit(m_ConfigLock)
		End Try

	End Sub

	''' <summary>
	''' Returns the driver interface status text for the user interface; "disabled" after a shutdown.
	''' </summary>
	Friend Function GetUIStatus() As String
		SyncLock m_Lock
			If m_HasBeenShutdown Then
				Return "disabled"
			End If

			Return m_Status.UIStatus
		End SyncLock
	End Function

	''' <summary>
	''' Shut down the driver interface.
	''' </summary>
	''' <param name="restartShutdown">True if the driver interface is shut down to be restarted; the timer is then
	''' kept.</param>
	''' <remarks>A concurrent configuration change is serialised by the configuration lock.</remarks>
	Friend Sub Shutdown(ByVal restartShutdown As Boolean)

		SyncLock m_ConfigLock

			Dim toClose As Generation = Nothing
			Dim timerToDispose As Threading.Timer = Nothing
			SyncLock m_Lock
				' The flag is set first, so a timer tick or an OpenEndpoint that is still running
				' sees the shutdown and publishes nothing.
				m_HasBeenShutdown = True
				m_Unlicensed = False

				' The timer is disposed only on a final shutdown, not on a restart shutdown.
				If Not restartShutdown Then
					timerToDispose = m_Timer
					m_Timer = Nothing
				End If

				toClose = m_Gen
				m_Gen = Nothing
				' Without settings, TryReopen does nothing until UpdateDriverInterfaceInfo
				' configures the endpoint again.
				m_Settings = Nothing
				m_FallbackToPoll.Clear()
				m_RegisteredPaths.Clear()
				m_CovPolledLogged.Clear()
				m_Status = New BACnetStatus()
			End SyncLock

			' Stop the timer before the generation is retired.
			If timerToDispose IsNot Nothing Then
				timerToDispose.Dispose()
			End If

			' Retire the generation that was open.
			Retire(toClose, "the BACnet driver interface " & m_Name & " was shut down")

		End SyncLock

		' Reset all communications error flags of the BACnet driver interface.
		SetSystemError(m_Config01_TagConfig, False, "Configuration - 001", 1, "Shutdown")
		SetSystemError(m_Config02_Endpoint, False, "Configuration - 002", 2, "Shutdown")
		SetSystemError(m_Config03_BadTagAddress, False, "Configuration - 003", 3, "Shutdown")
		SetSystemError(m_Comm16_Timer, False, "Communications - 016", 16, "Shutdown")
		SetSystemError(m_License01, False, "License - 001", 1, "Shutdown")

		If FENREVELLogs.m_LogTransactionsBACnet Then
			FENREVELLogs.LogTransaction("Driver Interface: " + m_Name + " Shutdown")
		End If

	End Sub

	''' <summary>
	''' Logs a driver interface text message, in the BACnet transaction log, when BACnet transaction logging is
	''' enabled.
	''' </summary>
	Private Sub LogTransaction(ByVal text As String)

		If FENREVELLogs.m_LogTransactionsBACnet Then
			FENREVELLogs.LogTransaction(m_Name + ": " + text)
		End If

	End Sub

	''' <summary>
	''' Set a system error message for a BACnet driver interface error.
	''' </summary>
	''' <param name="flag">The private data flag for the particular error</param>
	''' <param name="isError">True to set the error, False to clear it</param>
	''' <param name="category">The error category of the system error</param>
	''' <param name="id">The error id of the system error</param>
	''' <param name="text">The text message of the system error</param>
	Private Sub SetSystemError(ByRef flag As Boolean, ByVal isError As Boolean, ByVal category As String, ByVal id As Integer, _
			ByVal text As String)

		' The error flags have their own lock so the routine can be called with or without m_Lock
		' held. ApplyTags calls it under m_Lock, so the order is always m_Lock before m_ErrorLock.
		SyncLock m_ErrorLock

			' Only a change of state is logged and posted. The timer clears channel 016 every 30
			' ms, but only the first clear after an error reaches the log.
			If flag = isError Then
				Return
			End If

			flag = isError

			' The state of the error changed since the last call: set the system error and, if the
			' IncludeOPCErrorsInAlarms variable is true, post it to alarms.
			FENREVELLogs.LogSystemError(0, isError, "BACnet", m_Name, category, id, text, False, False, "")
			If ModuleCommon.IncludeOPCErrorsInAlarms Then
				' Spaces are removed from the category, so "Configuration - 002" becomes
				' "Configuration-002" in the alarm name.
				FENREVELAlarms.PostAlarm("BACnet-" + m_Name + "-" + category.Replace(" ", ""), "OPC", "Communications", 0, m_Name + " BACnet " + category + ": " + text, isError, 0.0)
			End If
		End SyncLock

	End Sub

End Class

End Namespace
