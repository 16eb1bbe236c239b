' Samples the process and machine counters and serves them to the system data sources.
' StartSampling takes a baseline sample at once, then a timer calls Sample every second. Each
' sample turns the change since the previous one into the CPU percentages and network rates, and
' stores them in module fields. The properties for those rates return the stored fields. The other
' properties query the process, GC, /proc or the OS on every call. Until StartSampling has run and
' a second sample follows, the rate properties read 0.
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' The values of the system data sources: this process (CPU, memory, threads, handles, GC,
''' uptime), the machine (CPU, memory, uptime, process count), its network interfaces and its
''' disks, for the system data sources and the system info page. A one-second timer, started by StartSampling, takes the rates and percentages; the
''' other values are read when asked for.
''' </summary>
Friend Module ModuleSystemCounters

    ''' <summary>
    ''' Guards timer creation and every run of Sample, so overlapping timer callbacks run one at a
    ''' time and each m_Last* baseline stays paired with m_LastSampleTime.
    ''' </summary>
    Private ReadOnly m_Lock As New Object
    ''' <summary>
    ''' Nothing until StartSampling; it is both the started flag and the reference that keeps the
    ''' timer alive.
    ''' </summary>
    Private m_Timer As Timer
    ''' <summary>
    ''' One Process object for the module's lifetime; its values are cached, so readers call Refresh
    ''' first.
    ''' </summary>
    Private ReadOnly m_Process As Process = Process.GetCurrentProcess()

    Private m_CpuPercent As Double
    Private m_ProcessCpuPercent As Double
    Private m_NetworkReceivedKbps As Double
    Private m_NetworkSentKbps As Double
    Private m_NetworkErrorsPerSec As Double

    ''' <summary>
    ''' Date.MinValue marks that no sample has run yet.
    ''' </summary>
    Private m_LastSampleTime As Date = Date.MinValue
    Private m_LastProcessCpu As TimeSpan
    ''' <summary>
    ''' -1 on these baselines means no previous reading, so the first sample only records values and
    ''' computes no rate.
    ''' </summary>
    Private m_LastSystemIdle As Long = -1
    Private m_LastSystemTotal As Long = -1
    Private m_LastBytesReceived As Long = -1
    Private m_LastBytesSent As Long = -1
    Private m_LastErrors As Long = -1

    ''' <summary>Starts the sampling timer once; later calls do nothing.</summary>
    Friend Sub StartSampling()
        SyncLock m_Lock
            If m_Timer IsNot Nothing Then Exit Sub
            ' Sample takes m_Lock again on this thread, which Monitor allows. The baseline lets
            ' the first tick, one second later, already produce rates.
            Sample(Nothing)
            m_Timer = New Timer(AddressOf Sample, Nothing, 1000, 1000)
        End SyncLock
    End Sub

    Private Sub Sample(ByVal state As Object)
        SyncLock m_Lock
            Try
                Dim SampleTime As Date = Date.UtcNow
                ' Seconds is 0 on the first sample, which skips every rate formula below and
                ' avoids dividing by zero.
                Dim Seconds As Double = If(m_LastSampleTime = Date.MinValue, 0, (SampleTime - m_LastSampleTime).TotalSeconds)

                m_Process.Refresh()
                Dim ProcessCpu As TimeSpan = m_Process.TotalProcessorTime
                If Seconds > 0 Then
                    ' CPU time used divided by the wall time of all cores: 0.5 s of CPU over 1 s
                    ' on 4 processors gives 0.5 / (1 × 4) × 100 = 12.5%, clamped to 0..100.
                    m_ProcessCpuPercent = Math.Max(0, Math.Min(100, (ProcessCpu - m_LastProcessCpu).TotalSeconds / (Seconds * Environment.ProcessorCount) * 100.0))
                End If
                m_LastProcessCpu = ProcessCpu

                Dim Idle As Long, Total As Long
                If TryReadSystemCpuTimes(Idle, Total) Then
                    ' Total must have grown, so a zero denominator cannot occur. With an idle
                    ' delta of 300 and a total delta of 400, this gives (1 − 0.75) × 100 = 25%.
                    If m_LastSystemTotal >= 0 AndAlso Total > m_LastSystemTotal Then
                        m_CpuPercent = Math.Max(0, Math.Min(100, (1.0 - CDbl(Idle - m_LastSystemIdle) / CDbl(Total - m_LastSystemTotal)) * 100.0))
                    End If
                    m_LastSystemIdle = Idle
                    m_LastSystemTotal = Total
                Else
                    ' Without machine CPU times, the machine figure falls back to this process's
                    ' CPU percent.
                    m_CpuPercent = m_ProcessCpuPercent
                End If

                Dim Received As Long, Sent As Long, Errors As Long
                ReadNetworkTotals(Received, Sent, Errors)
                ' Needs both elapsed time and an earlier byte count.
                If Seconds > 0 AndAlso m_LastBytesReceived >= 0 Then
                    ' Bytes become kilobits per second: 125000 bytes in 1 s gives 125000 × 8 /
                    ' 1000 = 1000 kbps. Math.Max keeps the rate at 0 when the totals drop, as when
                    ' an interface disappears.
                    m_NetworkReceivedKbps = Math.Max(0, (Received - m_LastBytesReceived) * 8.0 / 1000.0 / Seconds)
                    m_NetworkSentKbps = Math.Max(0, (Sent - m_LastBytesSent) * 8.0 / 1000.0 / Seconds)
                    m_NetworkErrorsPerSec = Math.Max(0, (Errors - m_LastErrors) / Seconds)
                End If
                m_LastBytesReceived = Received
                m_LastBytesSent = Sent
                m_LastErrors = Errors

                m_LastSampleTime = SampleTime
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleSystemCounters: Sample: Exception: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    <StructLayout(LayoutKind.Sequential)>
    Private Structure FILETIME
        Public Low As UInteger
        Public High As UInteger
        Public Function Ticks() As Long
            ' Joins the two 32-bit halves into one 64-bit count of 100-ns units; Low, being
            ' unsigned, widens without sign extension.
            Return (CLng(High) << 32) Or CLng(Low)
        End Function
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function GetSystemTimes(ByRef IdleTime As FILETIME, ByRef KernelTime As FILETIME, ByRef UserTime As FILETIME) As Boolean
    End Function

    ''' <summary>Idle and total CPU time of the machine since boot: /proc/stat on Linux, GetSystemTimes on Windows.</summary>
    Private Function TryReadSystemCpuTimes(ByRef Idle As Long, ByRef Total As Long) As Boolean
        Try
            If RuntimeInformation.IsOSPlatform(OSPlatform.Linux) Then
                ' Only the aggregate line starting "cpu " with a space matches; per-core lines
                ' such as "cpu0" do not.
                For Each Line As String In IO.File.ReadLines("/proc/stat")
                    If Line.StartsWith("cpu ") Then
                        Dim Parts As String() = Line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
                        Total = 0
                        ' Parts(0) is the "cpu" label, so every later field adds to Total, and
                        ' index 4 is idle and index 5 iowait.
                        For Index As Integer = 1 To Parts.Length - 1
                            Total += Long.Parse(Parts(Index))
                        Next
                        ' idle + iowait
                        Idle = Long.Parse(Parts(4)) + If(Parts.Length > 5, Long.Parse(Parts(5)), 0)
                        Return True
                    End If
                Next
            ElseIf RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
                Dim IdleTime, KernelTime, UserTime As FILETIME
                If GetSystemTimes(IdleTime, KernelTime, UserTime) Then
                    Idle = IdleTime.Ticks
                    ' Kernel time includes idle time.
                    Total = KernelTime.Ticks + UserTime.Ticks
                    Return True
                End If
            End If
        Catch
        End Try
        ' Reached on other platforms, when no aggregate line exists, or on any failure. Idle and
        ' Total are then left as the caller passed them.
        Return False
    End Function

    ''' <summary>
    ''' Adds into the ByRef arguments, so the caller must pass zeroed variables. Each call sums
    ''' fresh since-boot totals of every non-loopback interface.
    ''' </summary>
    Private Sub ReadNetworkTotals(ByRef Received As Long, ByRef Sent As Long, ByRef Errors As Long)
        For Each Nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If Nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
            ' An interface whose statistics throw is left out of all three totals.
            Try
                Dim Stats As IPInterfaceStatistics = Nic.GetIPStatistics()
                Received += Stats.BytesReceived
                Sent += Stats.BytesSent
                Try
                    Errors += Stats.IncomingPacketsWithErrors + Stats.OutgoingPacketsWithErrors
                Catch
                    ' Not every platform reports error counts.
                End Try
            Catch
            End Try
        Next
    End Sub

    ''' <summary>MemTotal and MemAvailable of /proc/meminfo, else the GC's view of physical memory.</summary>
    Private Sub ReadMemory(ByRef TotalBytes As Double, ByRef AvailableBytes As Double)
        Try
            If IO.File.Exists("/proc/meminfo") Then
                Dim Found As Integer = 0
                For Each Line As String In IO.File.ReadLines("/proc/meminfo")
                    Dim Parts As String() = Line.Split(New Char() {" "c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
                    If Parts.Length < 2 Then Continue For
                    ' /proc/meminfo gives kB, hence × 1024. The sub exits once both values are
                    ' found; otherwise it falls through to the GC figures below, which overwrite
                    ' any partial result.
                    If Parts(0) = "MemTotal" Then TotalBytes = Double.Parse(Parts(1)) * 1024.0 : Found += 1
                    If Parts(0) = "MemAvailable" Then AvailableBytes = Double.Parse(Parts(1)) * 1024.0 : Found += 1
                    If Found = 2 Then Exit Sub
                Next
            End If
        Catch
        End Try
        ' Available is estimated as the memory the GC can use minus the current memory load.
        Dim Info As GCMemoryInfo = GC.GetGCMemoryInfo()
        TotalBytes = Info.TotalAvailableMemoryBytes
        AvailableBytes = Math.Max(0, Info.TotalAvailableMemoryBytes - Info.MemoryLoadBytes)
    End Sub

    ''' <summary>
    ''' Read without the lock; this holds the value from the latest sample.
    ''' </summary>
    Friend ReadOnly Property CpuPercent As Double
        Get
            Return m_CpuPercent
        End Get
    End Property

    Friend ReadOnly Property ProcessCpuPercent As Double
        Get
            Return m_ProcessCpuPercent
        End Get
    End Property

    Friend ReadOnly Property WorkingSetMB As Double
        Get
            ' 1048576 bytes per MB.
            Return Environment.WorkingSet / 1048576.0
        End Get
    End Property

    Friend ReadOnly Property PrivateBytesMB As Double
        Get
            ' Refresh is needed because Process caches its values from the previous Refresh.
            m_Process.Refresh()
            Return m_Process.PrivateMemorySize64 / 1048576.0
        End Get
    End Property

    Friend ReadOnly Property ManagedHeapMB As Double
        Get
            Return GC.GetTotalMemory(False) / 1048576.0
        End Get
    End Property

    Friend ReadOnly Property ThreadCount As Double
        Get
            m_Process.Refresh()
            Return m_Process.Threads.Count
        End Get
    End Property

    Friend ReadOnly Property HandleCount As Double
        Get
            m_Process.Refresh()
            Return m_Process.HandleCount
        End Get
    End Property

    Friend ReadOnly Property GCGen0 As Double
        Get
            Return GC.CollectionCount(0)
        End Get
    End Property

    Friend ReadOnly Property GCGen1 As Double
        Get
            Return GC.CollectionCount(1)
        End Get
    End Property

    Friend ReadOnly Property GCGen2 As Double
        Get
            Return GC.CollectionCount(2)
        End Get
    End Property

    Friend ReadOnly Property UptimeSeconds As Double
        Get
            ' StartTime is local time, so local Date.Now is used for the difference.
            Return (Date.Now - m_Process.StartTime).TotalSeconds
        End Get
    End Property

    Friend ReadOnly Property MemoryTotalMB As Double
        Get
            Dim Total, Available As Double
            ' Each memory property reads the source afresh, so two properties read together may
            ' come from different moments.
            ReadMemory(Total, Available)
            Return Total / 1048576.0
        End Get
    End Property

    Friend ReadOnly Property MemoryAvailableMB As Double
        Get
            Dim Total, Available As Double
            ReadMemory(Total, Available)
            Return Available / 1048576.0
        End Get
    End Property

    Friend ReadOnly Property MemoryUsedMB As Double
        Get
            Dim Total, Available As Double
            ReadMemory(Total, Available)
            Return (Total - Available) / 1048576.0
        End Get
    End Property

    Friend ReadOnly Property MemoryUsedPercent As Double
        Get
            Dim Total, Available As Double
            ReadMemory(Total, Available)
            ' Avoids dividing by zero when no memory total could be read.
            If Total <= 0 Then Return 0
            Return (Total - Available) / Total * 100.0
        End Get
    End Property

    Friend ReadOnly Property SystemUptimeSeconds As Double
        Get
            ' TickCount64 counts milliseconds since the system started.
            Return Environment.TickCount64 / 1000.0
        End Get
    End Property

    Friend ReadOnly Property ProcessCount As Double
        Get
            ' Each returned Process holds OS resources; only the count is kept, so each is
            ' disposed.
            Dim Processes As Process() = Process.GetProcesses()
            For Each P As Process In Processes
                P.Dispose()
            Next
            Return Processes.Length
        End Get
    End Property

    Friend ReadOnly Property NetworkReceivedKbps As Double
        Get
            Return m_NetworkReceivedKbps
        End Get
    End Property

    Friend ReadOnly Property NetworkSentKbps As Double
        Get
            Return m_NetworkSentKbps
        End Get
    End Property

    Friend ReadOnly Property NetworkErrorsPerSec As Double
        Get
            Return m_NetworkErrorsPerSec
        End Get
    End Property

    ''' <summary>1 when a network interface other than loopback is up, else 0.</summary>
    Friend ReadOnly Property NetworkAvailable As Double
        Get
            Return If(NetworkInterface.GetIsNetworkAvailable(), 1.0, 0.0)
        End Get
    End Property

    ''' <summary>The root paths of the ready fixed volumes, e.g. "C:\" or "/".</summary>
    Friend Function GetVolumeNames() As List(Of String)
        Dim Names As New List(Of String)
        For Each Drive As IO.DriveInfo In IO.DriveInfo.GetDrives()
            Try
                ' Drive properties can throw for a drive being removed, so each drive is checked
                ' on its own; volumes of size 0 are skipped.
                If Drive.IsReady AndAlso Drive.DriveType = IO.DriveType.Fixed AndAlso Drive.TotalSize > 0 Then Names.Add(Drive.RootDirectory.FullName)
            Catch
            End Try
        Next
        Return Names
    End Function

    ''' <summary>Free (available to this process) and total bytes of the volume holding the path.</summary>
    Friend Function TryGetDisk(ByVal Volume As String, ByRef FreeBytes As Long, ByRef TotalBytes As Long) As Boolean
        Try
            Dim Drive As New IO.DriveInfo(Volume)
            ' When the drive is not ready, False is returned and the output values are left
            ' untouched.
            If Not Drive.IsReady Then Return False
            FreeBytes = Drive.AvailableFreeSpace
            TotalBytes = Drive.TotalSize
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Free and total bytes of a drive given as ClassParameterSystemTag.SystemDriveTypes (0 = C):
    ''' on Windows the drive letter, elsewhere only 0, the root file system "/".
    ''' </summary>
    Friend Function TryGetDiskForDrive(ByVal DriveIndex As Integer, ByRef FreeBytes As Long, ByRef TotalBytes As Long) As Boolean
        ' The index counts letters from C: DriveIndex 3 gives ChrW(67 + 3) = "F", so the path is
        ' "F:\".
        If RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then Return TryGetDisk(ChrW(AscW("C"c) + DriveIndex) & ":\", FreeBytes, TotalBytes)
        ' Elsewhere only index 0, the root file system, maps to a path; every other index returns
        ' False.
        If DriveIndex = 0 Then Return TryGetDisk("/", FreeBytes, TotalBytes)
        Return False
    End Function

End Module
