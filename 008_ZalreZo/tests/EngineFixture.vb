Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports ZalreZo

''' <summary>
''' The engine started in this test process, once, through ModuleHostInterface.HostInit (its own
''' start-up). Its servers listen on ports of their own (588xx), so
''' StartTests can still run the start program on the fixed ports in the same collection. A test
''' class uses it with Implements IClassFixture(Of EngineFixture); HostInit runs on the first use only,
''' and not at all when another fixture has already started the engine in this process.
''' </summary>
Public Class EngineFixture
    Private Shared ReadOnly Started As New Lazy(Of Boolean)(AddressOf StartEngine)

    Public Sub New()
        Dim unused = Started.Value
    End Sub

    Private Shared Function StartEngine() As Boolean
        ' An engine another fixture already started in this process is reused.
        If OASSecurity.Securities Is Nothing Then
            OASNetwork.TCPPortNumber = 58827
            OASNetwork.BackupPortNumber = 58837
            ModuleCommon.ClientTCPPortNumber = 58827
            ModuleCommon.ClientBackupPortNumber = 58837
            ModuleCommon.RESTWebPortNumber = 58825
            ModuleCommon.RESTWebConfigSecurePort = 58835
            ModuleCommon.MCPPortNumber = 58830
            ModuleCommon.OASMQTTBrokerPortNumber = 58883
            ModuleHostInterface.HostInit()
        End If
        ' Tests begin behind the licence: the runtime timer scans it shortly after the start.
        Return WaitFor(Function() OASLicense.LicenseScanned, 90)
    End Function

    ''' <summary>Waits up to the given seconds for a condition that the engine's timers bring about.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(100)
        Loop While sw.Elapsed.TotalSeconds < seconds
        Return condition()
    End Function

    ''' <summary>True when something accepts a connection on this loopback port.</summary>
    Public Shared Function PortOpen(port As Integer) As Boolean
        Try
            Using c As New TcpClient()
                c.Connect(IPAddress.Loopback, port)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>A loopback port that no one listens on now.</summary>
    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function
End Class
