' Applies named configuration settings to the driver's private fields one property at a time, for
' the Azure and BACnet groups. Each setter takes a property name and a loosely typed value, picks
' the matching field by name and converts the value with the Visual Basic conversion functions.
' Names it does not recognise are ignored without error. Enum settings are parsed from display
' text or underscore-encoded names, and BACnet flags go through the shared BACnetToBool helper
' instead of CBool.
Imports System.Text.Json.Serialization

Partial Public Class ClassDriverInterface
    Implements System.Runtime.Serialization.ISerializable
    Implements IDriverInterface


    ' *** BACnet Branch Start ***
    ' *** BACnet Branch End ***

    ' *** BACnet Branch Start ***
    ' *** BACnet Branch End ***

    ' *** BACnet Branch Start ***
    ' *** BACnet Branch End ***

    ' *** BACnet Branch Start ***
    ' *** BACnet Branch End ***

    ' *** BACnet Branch Start ***
    ' *** BACnet Branch End ***

#Region "Azure"

    Private Sub SetProperties_Azure(ByVal PropertyName As String, ByVal Value As Object, ByVal Version As Integer)
        Select Case PropertyName
            Case "Azure_Type"

                ' Matching here is exact and case-sensitive. Both the encoded name and the spaced
                ' display text map to the same member, and any other text leaves the previous
                ' value in place.
                Select Case CStr(Value)

                    Case "IoT_x_Hub", "IoT Hub"

                        Me.m_Azure_Type = ClassFENREVELProperties.AzureTypes.IoT_x_Hub

                    Case "Event_x_Hubs", "Event Hubs"

                        Me.m_Azure_Type = ClassFENREVELProperties.AzureTypes.Event_x_Hubs

                End Select

            Case "Schema_Type"

                Select Case CStr(Value)

                    Case "None"

                        Me.m_Schema_Type = ClassFENREVELProperties.SchemaTypes.None

                    Case "Avro"

                        Me.m_Schema_Type = ClassFENREVELProperties.SchemaTypes.Avro

                End Select

            Case "AzureEventHubHost"

                Me.m_AzureEventHubHost = CStr(Value)

            Case "AzureTenantId"

                Me.m_AzureTenantId = CStr(Value)

            Case "AzureClientId"

                Me.m_AzureClientId = CStr(Value)

            Case "AzureClientSecret"

                Me.m_AzureClientSecret = CStr(Value)

            Case "AzureSchemaGroup"

                Me.m_AzureSchemaGroup = CStr(Value)

            Case "AzureSchemaGUID"

                Me.m_AzureSchemaGUID = CStr(Value)

            Case "AzureIoTDeviceID"

                Me.m_AzureIoTDeviceID = CStr(Value)

            Case "AzureIoTConnectionString"

                Me.m_AzureIoTConnectionString = CStr(Value)

            Case "AzureIoTHubURL"

                Me.m_AzureIoTHubURL = CStr(Value)

            Case "AzurePartitionKey"

                Me.m_AzurePartitionKey = CStr(Value)

            Case "AzureIoTTransport"

                ' Upper-casing first makes this the only enum match in this method that ignores
                ' case, so "amqp" and "Amqp Web Sockets Only" are both accepted.
                Dim TempValue As String = CStr(Value)
                TempValue = TempValue.ToUpper()

                Select Case TempValue

                    Case "AMQP"

                        Me.m_AzureIoTTransport = AzureIoTTransportTypes.AMQP

                    Case "AMQPWEBSOCKETSONLY", "AMQP WEB SOCKETS ONLY"

                        Me.m_AzureIoTTransport = AzureIoTTransportTypes.AMQPWebSocketsOnly

                End Select
            Case "CreateCertificate"
                ' CBool is applied directly here, so text it cannot convert throws rather than
                ' falling back to False as the BACnet flags do.
                Me.m_CreateCertificate = CBool(Value)
            Case "CertificateFilePath"
                Me.m_CertificateFilePath = CStr(Value)
            Case "PrivateKeyFilePath"
                Me.m_PrivateKeyFilePath = CStr(Value)
            Case "PFXCertificateFilePath"
                Me.m_PFXCertificateFilePath = CStr(Value)
            Case "PFXCertificatePassword"
                Me.m_PFXCertificatePassword = CStr(Value)
            Case "ServerCertificateFilePath"
                Me.m_ServerCertificateFilePath = CStr(Value)
            Case "ServerPFXCertificateFilePath"
                Me.m_ServerPFXCertificateFilePath = CStr(Value)
            Case "ServerPFXCertificatePassword"
                Me.m_ServerPFXCertificatePassword = CStr(Value)

            Case "IoTEndPoint"
                Me.m_IoTEndPoint = CStr(Value)

            Case "AWSBrokerPort"
                ' CInt throws on non-numeric text and rounds fractions to the nearest even
                ' integer, so 1883.5 is stored as 1884.
                Me.m_AWSBrokerPort = CInt(Value)

            Case "MQTTPort"
                Me.m_MQTTPort = CInt(Value)

        End Select
    End Sub

#End Region

    Private Sub SetProperties_BACnet(ByVal PropertyName As String, ByVal Value As Object, ByVal Version As Integer)

        Select Case PropertyName

            ' ****************************************************************
            ' BACnet Branch Start

            Case "BACnet_LocalAddress"
                ' A missing value is stored as an empty string rather than Nothing, and padded
                ' input is stored without its surrounding spaces.
                Me.m_BACnet_LocalAddress = If(Value Is Nothing, "", CStr(Value).Trim())

            Case "BACnet_LocalPort"
                Me.m_BACnet_LocalPort = CInt(Value)

            Case "BACnet_UseBBMD"
                Me.m_BACnet_UseBBMD = BACnetToBool(Value)

            Case "BACnet_BBMDAddress"
                Me.m_BACnet_BBMDAddress = If(Value Is Nothing, "", CStr(Value).Trim())

            Case "BACnet_BBMDTimeToLive"
                Me.m_BACnet_BBMDTimeToLive = CInt(Value)

            Case "BACnet_DiscoveryCacheLifetime"
                Me.m_BACnet_DiscoveryCacheLifetime = CInt(Value)

            Case "BACnet_EnableCOV"
                Me.m_BACnet_EnableCOV = BACnetToBool(Value)

            Case "BACnet_COVLifetime"
                Me.m_BACnet_COVLifetime = CInt(Value)

            Case "BACnet_MaxObjectsPerRead"
                ' Clamped to at least one, so 0 or -5 is stored as 1 while 20 stays 20.
                Me.m_BACnet_MaxObjectsPerRead = Math.Max(1, CInt(Value))

                ' BACnet Branch End
                ' ****************************************************************

        End Select

    End Sub

    ' BACnet: accept a dropdown the user means as true (True / "1" / "true").
    Private Shared Function BACnetToBool(ByVal Value As Object) As Boolean

        ' A real Boolean is returned as is. Any other value is compared as trimmed text, so no
        ' caller has to pre-convert dropdown output.
        If TypeOf Value Is Boolean Then Return CBool(Value)

        ' Nothing becomes an empty string, which then matches neither case and yields False.
        Dim S As String = If(Value Is Nothing, "", CStr(Value).Trim())

        ' Only "1" or any casing of "true" gives True. For example, " TRUE " trims to "TRUE" and
        ' is True, and the integer 1 becomes "1" and is True. "yes", "0" and "2" are all False.
        Return S = "1" OrElse S.Equals("TRUE", StringComparison.OrdinalIgnoreCase)

    End Function

End Class
