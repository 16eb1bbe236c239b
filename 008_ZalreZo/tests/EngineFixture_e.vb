Imports System.Net
Imports System.Net.Sockets
Imports ZalreZo

''' <summary>
''' The engine started in this test process once, through its own start-up
''' (ModuleHostInterface.HostInit), on ports of its own (589xx) so that StartTests can still run the
''' start program on the fixed ports in the same collection. An engine another fixture already
''' started in this process is reused; tests read the ports from the engine's settings.
''' </summary>
Public Class EngineFixture_e
    Private Shared ReadOnly Started As New Lazy(Of Boolean)(AddressOf StartEngine)

    Public Sub New()
        Dim unused = Started.Value
    End Sub

    Private Shared Function StartEngine() As Boolean
        If OASSecurity.Securities Is Nothing Then
            OASNetwork.TCPPortNumber = 58927
            OASNetwork.BackupPortNumber = 58937
            ModuleCommon.RESTWebPortNumber = 58925
            ModuleCommon.RESTWebConfigSecurePort = 58935
            ModuleCommon.MCPPortNumber = 58930
            ModuleCommon.OASMQTTBrokerPortNumber = 58983
            ModuleHostInterface.HostInit()
        End If
        Return WaitFor(Function() PortOpen(OASNetwork.TCPPortNumber) AndAlso PortOpen(ModuleCommon.RESTWebPortNumber), 90)
    End Function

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

    ''' <summary>Waits up to the given seconds for a condition that the engine's timers bring about.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(100)
        Loop While sw.Elapsed.TotalSeconds < seconds
        Return condition()
    End Function
End Class
