' Converts loosely typed configuration values into OPC UA and MTConnect driver settings, and
' provides two generic helpers that turn an object into an enum member. SetProperties_OPCUA
' matches a property name, stores the value in the matching backing field, and raises several
' timing values to a floor. For the two certificate-related names it may also set
' OASOPCUA.OverrideCertificate. oBIXEnumValue keeps the current value whenever the input is
' missing or does not map to a defined member, and hands text conversion to oBIXTryEnumText.
Imports Newtonsoft.Json.Linq
Imports System.IO.Ports
Imports NModbus
Imports System.Xml.Serialization


Partial Class ClassDriverInterface : Implements Runtime.Serialization.ISerializable, IDriverInterface

    ''' <summary>
    ''' Returns Current when Value is Nothing, or when it is an integer with no matching member in
    ''' T. For example, 99 keeps Current if T has no member with value 99.
    ''' </summary>
    Friend Shared Function oBIXEnumValue(Of T As Structure)(Value As Object, Current As T) As T
        If Value Is Nothing Then Return Current
        If TypeOf Value Is T Then Return DirectCast(Value, T)
        ' Only Integer is checked by number here. Other numeric types fall through to CStr and are
        ' parsed as text.
        If TypeOf Value Is Integer Then
            If [Enum].IsDefined(GetType(T), Value) Then Return DirectCast([Enum].ToObject(GetType(T), Value), T)
            Return Current
        End If

        Dim Result As T = Current
        If oBIXTryEnumText(Of T)(CStr(Value), Result) Then Return Result
        Return Current
    End Function

    Friend Shared Function oBIXTryEnumText(Of T As Structure)(Text As String, ByRef Result As T) As Boolean
        ' Hyphens become "_y_" and spaces become "_x_", so "Read Only" is tried as "Read_x_Only".
        ' Matching is case-insensitive.
        Dim Candidate As String = Text.Trim() _
            .Replace("-", "_y_") _
            .Replace(" ", "_x_")
        Dim Value As T = Nothing

        ' The IsDefined check is needed because TryParse also accepts numeric strings such as
        ' "42", even when no member has that value.
        If [Enum].TryParse(Candidate, True, Value) AndAlso [Enum].IsDefined(GetType(T), Value) Then
            Result = Value
            Return True
        End If

        Return False
    End Function

    Private Sub SetProperties_OPCUA(ByVal PropertyName As String, ByVal Value As Object, ByVal Version As Integer)


        ' Property names not listed here are ignored.
        Select Case PropertyName

            Case "OPCUAServer"
                m_OPCUAServer = Value
            Case "OPCUAEndPoint"
                m_OPCUAEndPoint = Value
            Case "OPCUAUseSecurity"
                m_OPCUAUseSecurity = Value
            Case "OPCUADomainNameSecurityOverride"
                m_OPCUADomainNameSecurityOverride = Value
                ' Any non-empty override turns the flag on. An empty override leaves the flag as
                ' it was, so this case never clears it.
                If m_OPCUADomainNameSecurityOverride <> "" Then
                    OASOPCUA.OverrideCertificate = True
                End If
            Case "AllowInvalidCertificate"
                m_AllowInvalidCertificate = Value
                ' False leaves OverrideCertificate unchanged; only True sets it.
                If m_AllowInvalidCertificate Then
                    OASOPCUA.OverrideCertificate = True
                End If
            Case "MTConnect_Enable"
                m_MTConnect_Enable = Value
            Case "MTConnect_AddTagsAutomatically"
                m_MTConnect_AddTagsAutomatically = Value
            Case "MTConnect_LiveDataUrl"
                m_MTConnect_LiveDataUrl = Value
            Case "OPCUADisableEndpointValidation"
                m_OPCUADisableEndpointValidation = Value
            Case "OPCUAUseUsername"
                ' False leaves the authentication type as it is, so this flag can only switch to
                ' Username.
                If CBool(Value) = True Then
                    m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
                End If
            Case "OPCUAUsername" 'DO NOT USE
                m_OPCUAUsername = Value
            Case "OPCUAPassword" 'DO NOT USE
                m_OPCUAPassword = Value
            Case "OPCUAAuthenticationType"
                ' Matching is exact and case-sensitive, so any other text leaves the
                ' authentication type unchanged.
                Select Case CStr(Value)
                    Case "Anonymous"
                        m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
                    Case "Username"
                        m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
                    Case "Certificate"
                        m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Certificate
                End Select
            Case "OPCUAPFXCertificateFilePath"
                m_OPCUAPFXCertificateFilePath = Value
            Case "OPCUAPFXCertificatePassword"
                m_OPCUAPFXCertificatePassword = Value
            Case "OPCUAWatchdogTimeout"
                m_OPCUAWatchdogTimeout = Value
                ' Values below 60 are raised to 60. For example, 30 becomes 60, while 120 stays
                ' 120.
                If m_OPCUAWatchdogTimeout < 60 Then
                    m_OPCUAWatchdogTimeout = 60
                End If
            Case "OPCUASessionTimeout"
                m_OPCUASessionTimeout = Value
            Case "OPCUAOperationTimeout"
                m_OPCUAOperationTimeout = Value
            Case "OPCUAPublishTimeout"
                m_OPCUAPublishTimeout = Value
                ' Values below 60 are raised to 60, the same floor as the watchdog timeout.
                If m_OPCUAPublishTimeout < 60 Then
                    m_OPCUAPublishTimeout = 60
                End If
            Case "OPCUASecureChannelTimeout"
                m_OPCUASecureChannelTimeout = Value
            Case "OPCUAMaxKeepAliveTime"
                m_OPCUAMaxKeepAliveTime = Value
            Case "OPCUALifetime"
                m_OPCUALifetime = Value
            Case "OPCUAMaxNotificationsPerPublish"
                m_OPCUAMaxNotificationsPerPublish = Value
            Case "OPCUAPriority"
                m_OPCUAPriority = Value
            Case "OPCUAWatchdogCycleTime"
                m_OPCUAWatchdogCycleTime = Value
                ' Values below 30 are raised to 30, so 5 becomes 30.
                If m_OPCUAWatchdogCycleTime < 30 Then
                    m_OPCUAWatchdogCycleTime = 30
                End If
            Case "OPCUAReconnectDelay"
                m_OPCUAReconnectDelay = Value
                ' Values below 10 are raised to 10.
                If m_OPCUAReconnectDelay < 10 Then
                    m_OPCUAReconnectDelay = 10
                End If
            Case "OPCUAReconnectTimeout"
                m_OPCUAReconnectTimeout = Value
                ' Values below 60 are raised to 60.
                If m_OPCUAReconnectTimeout < 60 Then
                    m_OPCUAReconnectTimeout = 60
                End If
            Case "OPCUADefaultNamespaceIndex"
                m_OPCUADefaultNamespaceIndex = Value

        End Select
    End Sub

End Class
