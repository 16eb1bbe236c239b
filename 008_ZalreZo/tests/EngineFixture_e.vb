Imports System.Net
Imports System.Net.Sockets
Imports ZalreZo

''' <summary>
''' The engine started in this test process once, through its own start-up
''' (ModuleHostInterface.HostInit), on ports above the fixed ones so that StartTests can still run
''' the start program on the fixed ports in the same collection. Another fixture that already
''' started the engine on these ports is reused (its TCP port answers).
''' </summary>
Public Class EngineFixture_e
    Private Shared ReadOnly Started As New Lazy(Of Boolean)(AddressOf StartEngine)
    Public Const TcpPort As Integer = 58827
    Public Const RestPort As Integer = 58825

    Public Sub New()
        Dim unused = Started.Value
    End Sub

    Private Shared Function StartEngine() As Boolean
        If Not PortOpen(TcpPort) Then
            OASNetwork.TCPPortNumber = TcpPort
            OASNetwork.BackupPortNumber = 58837
            ModuleCommon.RESTWebPortNumber = RestPort
            ModuleCommon.MCPPortNumber = 58830
            ModuleHostInterface.HostInit()
        End If
        Return WaitFor(Function() PortOpen(TcpPort) AndAlso PortOpen(RestPort), 90)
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
