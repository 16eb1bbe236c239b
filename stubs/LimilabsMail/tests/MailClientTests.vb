Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Limilabs.Client.POP3
Imports Limilabs.Client.SMTP
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Xunit

Public Class MailClientTests

    ''' <summary>
    ''' A one-connection line server on loopback: sends the greeting, then answers each command
    ''' line with what respond returns (Nothing: no reply) until QUIT.
    ''' Returns the port and the task that ends with the commands received.
    ''' </summary>
    Private Shared Function Serve(greeting As String, respond As Func(Of String, String)) As (Port As Integer, Commands As Task(Of List(Of String)))
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim run = Task.Run(Function()
                               Dim commands As New List(Of String)
                               Using client = listener.AcceptTcpClient(), stream = client.GetStream(),
                                     reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.NewLine = vbCrLf, .AutoFlush = True}
                                   writer.WriteLine(greeting)
                                   Dim line = reader.ReadLine()
                                   Do While line IsNot Nothing
                                       commands.Add(line)
                                       Dim reply = respond(line)
                                       If reply IsNot Nothing Then writer.WriteLine(reply)
                                       If line.StartsWith("QUIT") Then Exit Do
                                       line = reader.ReadLine()
                                   Loop
                               End Using
                               listener.Stop()
                               Return commands
                           End Function)
        Return (port, run)
    End Function

    ''' <summary>The alarm e-mail as ClassAlarmNotification sends it on the alternate connection.</summary>
    <Fact>
    Public Async Function SmtpSendsTheBuiltMessageToEveryRecipient() As Task
        Dim data As String = ""
        Dim server = Serve("220 localhost ESMTP", Function(line)
                                                      If line.StartsWith("DATA") Then Return "354 go ahead"
                                                      If line = "." Then Return "250 queued"
                                                      If line.StartsWith("QUIT") Then Return "221 bye"
                                                      If line.StartsWith("EHLO") OrElse line.StartsWith("MAIL") OrElse line.StartsWith("RCPT") Then Return "250 OK"
                                                      data &= line & vbLf ' a line of the message: no reply
                                                      Return Nothing
                                                  End Function)
        Dim builder As New MailBuilder()
        builder.From.Add(New MailBox("engine@example.test"))
        builder.To.Add(New MailBox("op1@example.test"))
        builder.Cc.Add(New MailBox("op2@example.test"))
        builder.Subject = "Tank High"
        builder.Text = "Tank level is 97"
        Dim smtp As New Smtp()
        smtp.SSLConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.None
        smtp.Connect("127.0.0.1", server.Port)
        smtp.SendMessage(builder.Create())
        smtp.Close()

        Dim commands = Await server.Commands
        Assert.Contains(commands, Function(c) c.StartsWith("MAIL FROM:<engine@example.test>"))
        Assert.Contains(commands, Function(c) c.StartsWith("RCPT TO:<op1@example.test>"))
        Assert.Contains(commands, Function(c) c.StartsWith("RCPT TO:<op2@example.test>"))
        Assert.Contains("Subject: Tank High", data)
        Assert.Contains("Tank level is 97", data)
    End Function

    ''' <summary>
    ''' The acknowledgement check as ClassAlarmNotification runs it: log in, STAT, list the UIDs,
    ''' read each reply by UID, delete it by UID, and QUIT to commit.
    ''' </summary>
    <Fact>
    Public Async Function Pop3ReadsAndDeletesRepliesByUid() As Task
        Dim messages = {"Subject: Re: Tank High" & vbCrLf & vbCrLf & "ok" & vbCrLf,
                        "Subject: Re: Tank High" & vbCrLf & vbCrLf & "ACK please" & vbCrLf}
        Dim server = Serve("+OK ready", Function(line)
                                            If line = "CAPA" Then Return "+OK" & vbCrLf & "USER" & vbCrLf & "UIDL" & vbCrLf & "."
                                            If line = "STAT" Then Return "+OK 2 80"
                                            If line = "UIDL" Then Return "+OK" & vbCrLf & "1 uid-a" & vbCrLf & "2 uid-b" & vbCrLf & "."
                                            If line.StartsWith("RETR ") Then Return "+OK" & vbCrLf & messages(CInt(line.Substring(5)) - 1) & "."
                                            Return "+OK"
                                        End Function)
        Dim pop As New Pop3()
        pop.Connect("127.0.0.1", server.Port)
        pop.UseBestLogin("alarms", "secret")
        Assert.Equal(2, pop.GetAccountStat())
        Dim uids = pop.GetAll()
        Assert.Equal({"uid-a", "uid-b"}, uids)
        Dim builder As New MailBuilder()
        Assert.Contains("ACK", builder.CreateFromEml(pop.GetMessageByUID("uid-b")).Text)
        Assert.DoesNotContain("ACK", builder.CreateFromEml(pop.GetMessageByUID("uid-a")).Text)
        pop.DeleteMessageByUID("uid-b")
        pop.Close()

        Dim commands = Await server.Commands
        Assert.Contains("USER alarms", commands)
        Assert.Contains("PASS secret", commands)
        Assert.Contains("DELE 2", commands)
        Assert.Equal("QUIT", commands.Last())
    End Function

End Class
