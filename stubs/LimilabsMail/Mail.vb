' Stands in for the message side of Limilabs Mail.dll, as the engine's alarm notification and report e-mail
' call it (ClassAlarmNotification, ClassReport): MailBuilder, IMail and MailBox over MimeKit's MimeMessage.
Imports System.IO
Imports MimeKit

Namespace Limilabs.Mail.Headers

    Public Class MailBox
        Public ReadOnly Property Address As String
        Public Sub New(address As String)
            Me.Address = address
        End Sub
    End Class

End Namespace

Namespace Limilabs.Mail

    Public Interface IMail
        ''' <summary>The plain-text body; a message with only an HTML body gives that body, markup and all.</summary>
        ReadOnly Property Text As String
        ''' <summary>The senders named in the From header.</summary>
        ReadOnly Property From As IList(Of Headers.MailBox)
    End Interface

    ''' <summary>An IMail over the MimeKit message that is sent or was received.</summary>
    Friend Class MimeMail
        Implements IMail

        Friend ReadOnly Message As MimeMessage

        Friend Sub New(message As MimeMessage)
            Me.Message = message
        End Sub

        Public ReadOnly Property Text As String Implements IMail.Text
            Get
                If Message.TextBody IsNot Nothing Then Return Message.TextBody
                If Message.HtmlBody IsNot Nothing Then Return Message.HtmlBody
                Return ""
            End Get
        End Property

        Public ReadOnly Property From As IList(Of Headers.MailBox) Implements IMail.From
            Get
                Return Message.From.Mailboxes.Select(Function(m) New Headers.MailBox(m.Address)).ToList()
            End Get
        End Property
    End Class

    Public Class MailBuilder
        Public ReadOnly Property From As New List(Of Headers.MailBox)
        Public ReadOnly Property [To] As New List(Of Headers.MailBox)
        Public ReadOnly Property Cc As New List(Of Headers.MailBox)
        Public Property Subject As String = ""
        Public Property Text As String = ""

        ''' <summary>A plain-text message from the addresses, subject and text set.</summary>
        Public Function Create() As IMail
            Dim message As New MimeMessage()
            message.From.AddRange(From.Select(Function(m) New MailboxAddress("", m.Address)))
            message.To.AddRange([To].Select(Function(m) New MailboxAddress("", m.Address)))
            message.Cc.AddRange(Cc.Select(Function(m) New MailboxAddress("", m.Address)))
            message.Subject = Subject
            message.Body = New TextPart("plain") With {.Text = If(Text, "")}
            Return New MimeMail(message)
        End Function

        ''' <summary>Parses a received message in RFC 822 (.eml) form.</summary>
        Public Function CreateFromEml(eml As Byte()) As IMail
            Using stream As New MemoryStream(eml)
                Return New MimeMail(MimeMessage.Load(stream))
            End Using
        End Function
    End Class

End Namespace
