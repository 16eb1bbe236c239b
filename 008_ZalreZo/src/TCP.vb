' Holds the option flags for one tag write, and wraps TcpListener so callers can read whether it
' is listening. Apart from the empty constructor, each WriteTagOptions constructor sets the queue
' lock plus one of two groups: the GUID flag with OPC UA write data, or the write-tags result
' index and GUID.
Imports System.Reflection.Metadata
Imports System.Security.Cryptography
Imports Org.BouncyCastle.Ocsp
Imports ProtoBuf.Serializers
Imports System.Net.Sockets
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Authentication
Imports OASEngine
Friend Class WriteTagOptions

    Friend LockDriverInterfaceWriteQueue As Boolean = False
    Friend LockListOfDirectOPCWrites As Boolean = False
    Friend UseGuid As Boolean = False
    Friend locOPCUAWriteData As ClassOPCUAWriteData = Nothing

    Friend UseWriteTagsResult As Boolean = False
    Friend writeTagsIndex As Integer = 0
    Friend writeTagsGuid As String = ""

    Friend UseValueTime As Boolean = False
    Friend Sub New()

    End Sub
    Friend Sub New(ByVal lockQueue As Boolean, ByVal useGuidValue As Boolean, ByVal opcuaData As ClassOPCUAWriteData)
        LockDriverInterfaceWriteQueue = lockQueue
        UseGuid = useGuidValue
        locOPCUAWriteData = opcuaData
    End Sub
    ''' <summary>
    ''' The GUID flag and OPC UA data keep their defaults of False and Nothing here.
    ''' </summary>
    Friend Sub New(ByVal lockQueue As Boolean, ByVal useWriteTagsResultValue As Boolean, ByVal tagsIndex As Integer, ByVal tagsGuid As String)
        LockDriverInterfaceWriteQueue = lockQueue
        UseWriteTagsResult = useWriteTagsResultValue
        writeTagsIndex = tagsIndex
        writeTagsGuid = tagsGuid
    End Sub
End Class
Public Class OASTCPListener
    Inherits TcpListener
    Sub New(ByVal NewIpEndPoint As IPEndPoint)
        MyBase.New(NewIpEndPoint)
    End Sub

    Sub New(ByVal NewIPAddress As IPAddress, ByVal NewPort As Integer)
        MyBase.New(NewIPAddress, NewPort)
    End Sub

    ''' <summary>
    ''' Active is protected in TcpListener, so this property is how outside code can see it; it is
    ''' True between Start and Stop.
    ''' </summary>
    Public ReadOnly Property IsActive As Boolean
        Get
            Return Active
        End Get
    End Property
End Class
