Namespace oBIXDriver

    ' Everything the driver's REST client needs in order to connect - the
    ' interface record's fields, translated into the transport package's
    ' typed settings.
    Friend NotInheritable Class ObixSessionSettings

        ' Public Properties *****************************************************

        Public Property InterfaceName As String = ""

        ''' <summary>
        ''' Absolute uri of the server's lobby, the entry point of the server's object tree.
        ''' </summary>
        Public Property LobbyUri As Uri

        Public Property UserName As String = ""

        Public Property Password As String = ""

        Public Property TimeoutMs As Integer = 1000

        Public Property ConnectionTimeoutMs As Integer = 2500

        Public Property NumberOfRetries As Integer = 3

        ''' <summary>
        ''' Empty or whitespace means no certificate is trusted by configuration. Only errorless
        ''' handshakes, or AllowInvalidCertificate, then get through.
        ''' </summary>
        Public Property ServerCertificateFilePath As String = ""

        ''' <summary>
        ''' When True, a certificate failing validation is accepted and logged once per thumbprint
        ''' instead of refused.
        ''' </summary>
        Public Property AllowInvalidCertificate As Boolean

        Public Property Encoding As oBIXCore.ObixEncoding = oBIXCore.ObixEncoding.Xml

        Public Property Version As oBIXCore.ObixVersion = oBIXCore.ObixVersion.V1_1

        Public Property ReadLimits As oBIXCore.ObixReadLimits = oBIXCore.ObixReadLimits.Default

    End Class

End Namespace
