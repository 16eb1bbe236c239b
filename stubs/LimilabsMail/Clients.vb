' Stands in for the mail clients of Limilabs Mail.dll, as the engine's alarm notification and report e-mail call
' them (ClassAlarmNotification, ClassReport): Smtp sends, Pop3 reads and deletes the replies that acknowledge
' alarms. MailKit's SmtpClient and Pop3Client do the work.
Imports System.IO
Imports System.Security.Authentication
Imports MailKit
Imports MailKit.Net.Pop3
Imports MailKit.Net.Smtp
Imports MailKit.Security

Namespace Limilabs.Client

    Public Class SSLConfiguration
        ''' <summary>None lets the operating system choose the protocol version.</summary>
        Public Property EnabledSslProtocols As SslProtocols = SslProtocols.None
    End Class

    ''' <summary>What Smtp and Pop3 share: connect plain or over TLS from the first byte, log in, close.</summary>
    Public MustInherit Class ClientBase
        Implements IDisposable

        Protected ReadOnly Service As MailService

        Public ReadOnly Property SSLConfiguration As New SSLConfiguration

        Protected Sub New(service As MailService)
            Me.Service = service
        End Sub

        Public Sub Connect(host As String, port As Integer)
            Open(host, port, SecureSocketOptions.None)
        End Sub

        Public Sub ConnectSSL(host As String, port As Integer)
            Open(host, port, SecureSocketOptions.SslOnConnect)
        End Sub

        Private Sub Open(host As String, port As Integer, options As SecureSocketOptions)
            Service.SslProtocols = SSLConfiguration.EnabledSslProtocols
            Service.Connect(host, port, options)
        End Sub

        ''' <summary>Logs in with the strongest mechanism that the server offers.</summary>
        Public Sub UseBestLogin(user As String, password As String)
            Service.Authenticate(user, password)
        End Sub

        ''' <summary>Says goodbye (QUIT), which on POP3 also commits the deletions.</summary>
        Public Sub Close()
            If Service.IsConnected Then Service.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Service.Dispose()
        End Sub
    End Class

End Namespace

Namespace Limilabs.Client.SMTP

    Public Class Smtp
        Inherits ClientBase

        Public Sub New()
            MyBase.New(New SmtpClient())
        End Sub

        Public Sub SendMessage(mail As Limilabs.Mail.IMail)
            DirectCast(Service, SmtpClient).Send(DirectCast(mail, Limilabs.Mail.MimeMail).Message)
        End Sub
    End Class

End Namespace

Namespace Limilabs.Client.POP3

    Public Class Pop3
        Inherits ClientBase

        Private m_Uids As IList(Of String) = New List(Of String)

        Public Sub New()
            MyBase.New(New Pop3Client())
        End Sub

        Private ReadOnly Property Client As Pop3Client
            Get
                Return DirectCast(Service, Pop3Client)
            End Get
        End Property

        ''' <summary>Asks the server for the mailbox statistics (STAT); returns the message count.</summary>
        Public Function GetAccountStat() As Integer
            Return Client.GetMessageCount()
        End Function

        ''' <summary>The unique ids (UIDL) of all messages in the mailbox.</summary>
        Public Function GetAll() As List(Of String)
            m_Uids = Client.GetMessageUids()
            Return m_Uids.ToList()
        End Function

        Public Function GetMessageByUID(uid As String) As Byte()
            Using buffer As New MemoryStream()
                Client.GetStream(IndexOf(uid)).CopyTo(buffer)
                Return buffer.ToArray()
            End Using
        End Function

        ''' <summary>Marks the message for deletion; Close commits it.</summary>
        Public Sub DeleteMessageByUID(uid As String)
            Client.DeleteMessage(IndexOf(uid))
        End Sub

        Private Function IndexOf(uid As String) As Integer
            Dim index As Integer = m_Uids.IndexOf(uid)
            If index < 0 Then
                m_Uids = Client.GetMessageUids()
                index = m_Uids.IndexOf(uid)
            End If
            If index < 0 Then Throw New ArgumentException("No message with UID " & uid & " in the mailbox.", NameOf(uid))
            Return index
        End Function
    End Class

End Namespace
