Imports Confluent.Kafka

Partial Public Class ClassKafkaChannel_45
    Implements IDriverChannel

    ' UTC time of the last producer error observed.

    ''' <summary>
    ''' Producer log output only goes to the shared capture; this handler records no error time and
    ''' reports nothing.
    ''' </summary>
    Private Sub OnProducerLog(ByVal localKafkaClient As IProducer(Of String, Byte()), ByVal localLogMessage As LogMessage)
        CaptureKafkaLog(localLogMessage)

    End Sub

    Private Sub OnProducerError(ByVal producer As IProducer(Of String, Byte()), ByVal [error] As Confluent.Kafka.Error)
        If [error].IsError Then
            ' Any IsError is treated as a broker / auth / protocol problem
            ' and is reported so the user sees something instead of
            ' silent retry noise.
            m_LastProducerErrorTime = DateTime.UtcNow
            NoteProducerFatal([error])
            ReportSendFailureOnce([error], "Producer: " & [error].Reason)
            NoteSendFailure([error], [error].Reason)
        End If

    End Sub

    ''' <summary>
    ''' Holds an abandoned consumer with the UTC time it was abandoned and whether it has already
    ''' been reported.
    ''' </summary>
    Private Class OrphanedConsumer
        Friend Consumer As IDisposable
        Friend AbandonedUtc As DateTime
        Friend Reported As Boolean

    End Class

End Class
