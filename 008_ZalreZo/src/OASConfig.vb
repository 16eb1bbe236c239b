' Answers a request for configuration values, runs it inside an audit scope tied to whether it
' came from the config app, and turns any failure into a fixed error reply. The class also holds
' shared state: recently added tag times, a per-thread deferred row, suppression counters and the
' set of property names whose values are redacted in the audit trail.
Partial Friend Class OASConfig

    Private Const AUDIT_NAME_SAMPLE_MAX As Integer = 3

    Private Const RECENT_ADD_WINDOW_SECONDS As Integer = 30
    ''' <summary>
    ''' Keys are compared ordinally, so tag names differing only in case are kept as separate
    ''' entries.
    ''' </summary>
    Private Shared ReadOnly s_recentlyAddedTags As New Dictionary(Of String, Date)(StringComparer.Ordinal)
    Private Shared ReadOnly s_recentlyAddedLock As New Object()
    ''' <summary>
    ''' Each thread has its own copy, so a deferred row set on one thread is not visible to another.
    ''' </summary>
    <System.ThreadStatic>
    Private Shared s_deferredAdd As DeferredAddRow

    Private Shared s_suppressDepth As Integer = 0
    Private Shared s_suppressUntilTicks As Long = 0

    ' Sensitive fields - values are redacted from the audit trail.
    Private Const SENSITIVE_REDACTION As String = "<redacted>"
    ''' <summary>
    ''' Matching ignores case, so "dbpassword" is treated like "DBPassword".
    ''' </summary>
    Private Shared ReadOnly s_sensitivePropertyNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "Password", "EncryptedServicePassword",
        "MQTTPrivateKeyPassword", "MQTTClientPassword",
        "OPCUAPassword", "OPCUAPFXCertificatePassword",
        "PFXCertificatePassword", "ServerPFXCertificatePassword",
        "DBPassword",
        "Kafka_SaslPassword", "Kafka_SslKeyPassword", "Kafka_SslKeystorePassword",
        "Kafka_Failover_SaslPassword", "Kafka_Failover_SslKeyPassword", "Kafka_Failover_SslKeystorePassword",
        "AzureClientSecret", "AzureIoTConnectionString",
        "Failover_Password", "Failover_PFXCertificatePassword",
        "Failover_ServerPFXCertificatePassword",
        "Failover_OPCUAPassword", "Failover_OPCUAPFXCertificatePassword",
        "Failover_AzureClientSecret", "Failover_AzureIoTConnectionString",
        "InfluxDBToken", "AccessKey", "SecretKey",
        "EMailPassword", "EMailIncomingPassword", "EMailAcknowledgeSecurityPassword",
        "SMSAuthenticationToken", "VoiceAuthenticationToken"
    }

    ''' <summary>
    ''' No exception escapes this function: on failure it returns a protobuf result with ErrorString
    ''' set when UseProtobuf is True, and otherwise a string array.
    ''' </summary>
    Friend Shared Function SecureConfigValues(SecUserName As String, SecPasswordEncrypted As String, ConfigType As String, PackedValueFromRequest() As Byte, ConvertPropertiesVersion As Integer, FromConfigApp As Boolean, UseProtobuf As Boolean) As Object
        Try
            Return localConfigValues(SecUserName, SecPasswordEncrypted, ConfigType, PackedValueFromRequest, ConvertPropertiesVersion, FromConfigApp, UseProtobuf)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureConfigValues: Main Exception: " & ex.Message)

            If UseProtobuf = True Then
                Dim Returned_Value_Protobuf As New BrilaRel.Config_Values_Result With {
                    .ErrorString = "Error Getting Value"
                }

                Return Returned_Value_Protobuf
            Else
                ' The upper bound of 1 gives two elements, so callers get {"Error", "Error Getting
                ' Value"}.
                Dim Error_Values(1) As String
                Error_Values(0) = "Error"
                Error_Values(1) = "Error Getting Value"

                Return Error_Values
            End If
        End Try

    End Function

    Private Shared Function localConfigValues(SecUserName As String, SecPasswordEncrypted As String, ConfigType As String, PackedValueFromRequest() As Byte, ConvertPropertiesVersion As Integer, FromConfigApp As Boolean, UseProtobuf As Boolean) As Object
        ' Using disposes the scope even when the core call throws, so the scope is closed before
        ' SecureConfigValues catches the exception.
        Using AuditContext.ConfigAppScope(FromConfigApp)
            Return localConfigValuesCore(SecUserName, SecPasswordEncrypted, ConfigType, PackedValueFromRequest, ConvertPropertiesVersion, FromConfigApp, UseProtobuf)
        End Using
    End Function

End Class
