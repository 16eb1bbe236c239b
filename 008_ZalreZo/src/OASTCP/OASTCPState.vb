Option Strict Off
Option Explicit On

' History
' 2023
' May 7, 2026:
' - Add UseAB (bool), A and B (Strings).

Imports System.IO
Imports System.Net.Sockets

Namespace OASTCP
''' <summary>
''' Per-connection state for one TCP client: stream, buffers and handshake settings.
''' </summary>
Friend Class OASTCPState
    ' book keeping on this particular connection and method of data transfer AB or direct.
    Public Data As New List(Of Byte)
    Public Client As TcpClient
    Public Stream As Stream    '  NetworkStream
    Public IsSecure As Boolean = False
    Friend ReadOnly WriteLock As New Object()

    Public BytesRead As Integer = 0
    Public UseProtobuf As Boolean ' send received data using Google Protobuf
    Public UseHybrid As Boolean ' send received data using Hybrid protocol by automatic handshake detection with sendMode=UseJson
    Public ClientHandshake As Integer ' handshake that the client uses to communicate with the server
    Public HandShake As Integer  ' handshake param that the Top Level Indicator Block mapped to this client (Client) need to receive to accept command
    Public HandShakeIsZero As Boolean = True ' Only evaluate HandShake Param if received HandShake is equal to zero
    Public Disable As Boolean = False
    Public HandShakeOffset As Int16 ' handshake param offset that the Top Level Indicator must evaluate to change value and notify Client through Network
    Public InvalidPacket As Boolean = False  ' the received packet  has more than one json message
    Public Buffer As Byte()
    Public ContentLength As Double = 0
    Public ID As Integer = 0
    Private sendSize As Integer = 1024
    Private receiveSize As Integer = 1024

    ' additional flags and places to stash data. Sent by the A/B File from the client.
    Friend UseAB As Boolean = False
    Friend A As String
    Friend B As String
    Friend ExpectingAB As Boolean = False
    Friend ABSeed As String = ""
    Friend LastABListID As String = ""

    ''' <summary>
    ''' A new GUID per instance, so each connection state has its own ID string.
    ''' </summary>
    Friend InstanceID As String = System.Guid.NewGuid.ToString()

    Public Sub New(c As TcpClient)
        Client = c
        c.ReceiveBufferSize = receiveSize
        c.SendBufferSize = sendSize
        Stream = Client.GetStream()
        ' The ReDim bound is the last index, so a 1024-byte socket buffer gives indices 0 to 1023.
        ReDim Buffer(c.ReceiveBufferSize - 1)
    End Sub

    Public Sub New(c As TcpClient, secureStream As Stream)
        Client = c
        c.ReceiveBufferSize = receiveSize
        c.SendBufferSize = sendSize
        ' IsSecure makes HasBufferedData return False for this stream.
        Stream = secureStream
        IsSecure = True
        ReDim Buffer(c.ReceiveBufferSize - 1)

    End Sub

    Public Function HasBufferedData() As Boolean
        ' Does the client have data pending
        If IsSecure Then Return False
        ' Any stream that is not a NetworkStream also reports no pending data.
        Dim networkStream = TryCast(Stream, NetworkStream)
        Return networkStream IsNot Nothing AndAlso networkStream.DataAvailable
    End Function

    Public Sub Reset()
        Data = New List(Of Byte)
        BytesRead = 0
        receiveSize = 1024
        ' This bypasses the property setter. ResetBuffer reads this socket size, so it must come
        ' after it.
        Client.ReceiveBufferSize = receiveSize
        ResetBuffer()
    End Sub

    ''' <summary>
    ''' ReDim without Preserve gives a new zeroed array, so unread bytes in the old one are lost.
    ''' </summary>
    Friend Sub ResetBuffer()
        ReDim Buffer(Client.ReceiveBufferSize - 1)
    End Sub


    Public Property SendBufferSize As Integer
        Get
            Return sendSize
        End Get
        Set(value As Integer)
            If value <> sendSize Then Client.SendBufferSize = value
            sendSize = value
        End Set
    End Property

    Public Property ReceiveBufferSize As Integer
        Get
            Return receiveSize
        End Get
        Set(value As Integer)
            ' Buffer keeps its old length until ResetBuffer or Reset runs.
            If value <> receiveSize Then Client.ReceiveBufferSize = value
            receiveSize = value
        End Set
    End Property
End Class
End Namespace
