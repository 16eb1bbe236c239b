' Gives a validation routine read access to this class's runtime connection settings through a
' function that turns a property key into display text. GetConfigReviewIssues passes that function
' to ValidateConnectionProps and returns its list of string arrays unchanged, so that routine
' decides which keys are read and how each entry is built. The lookup reads the m_ fields when it
' is called, so the result reflects the settings as they stand while validation runs. Booleans
' become the text True or False, and enums and numbers become their ToString text. Several secret
' fields are reduced to a mask before they leave the class.
Partial Public Class ClassDriverInterfaceRuntime


    ''' <summary>
    ''' Keeps no state of its own. The result depends only on what ValidateConnectionProps does with
    ''' the key lookup below.
    ''' </summary>
    Friend Function GetConfigReviewIssues() As List(Of String())

        ' The lambda captures Me, so each lookup reads the field's value at call time rather than
        ' a copy taken when the function was built.
        Return ValidateConnectionProps(
            Function(key)
                ' Keys are matched as whole strings against each Case. A key with different letter
                ' case falls through to Case Else unless the project compares text without regard
                ' to case.
                Select Case key
                    ' Booleans are written as fixed True or False text rather than left to Boolean
                    ' formatting. Every Boolean field below follows the same pattern.
                    Case "Simulate" : Return If(m_Simulate, "True", "False")
                    Case "Enable" : Return If(m_EnableToUse, "True", "False")
                    Case "EnableByTag" : Return If(m_EnableByTag, "True", "False")
                    Case "EnableTag" : Return m_EnableTag
                    Case "EnableFailover" : Return If(m_EnableFailover, "True", "False")
                    Case "ForceFailoverByTag" : Return If(m_ForceFailoverByTag, "True", "False")
                    Case "ForceFailoverTag" : Return m_ForceFailoverTag

                    ' Enum fields go through ToString, which gives the member name, or the plain
                    ' number when the field holds a value with no named member.
                    Case "Driver" : Return m_Driver.ToString()
                    Case "Connection" : Return m_Connection.ToString()
                    ' String fields are returned as stored, so an unset one may come back as
                    ' Nothing rather than empty text.
                    Case "IPAddress" : Return m_IPAddress
                    Case "Backplane" : Return m_Backplane.ToString()
                    Case "Slot" : Return m_Slot.ToString()
                    Case "ModbusSlaveDeviceAddress" : Return m_ModbusSlaveDeviceAddress.ToString()
                    Case "SiemensRack" : Return m_SiemensRack.ToString()
                    Case "SiemensSlot" : Return m_SiemensSlot.ToString()
                    Case "TCPPortNumber" : Return m_TCPPortNumber.ToString()
                    Case "MQTTPort" : Return m_MQTTPort.ToString()
                    Case "OPCUAServer" : Return m_OPCUAServer
                    Case "MTConnect_LiveDataUrl" : Return m_MTConnect_LiveDataUrl
                    Case "SNMP_Version" : Return m_SNMP_Version.ToString()
                    Case "SNMP_V3User" : Return m_SNMP_V3User
                    Case "SNMP_V3AuthProtocol" : Return m_SNMP_V3AuthProtocol.ToString()
                    Case "SNMP_V3PrivProtocol" : Return m_SNMP_V3PrivProtocol.ToString()
                    ' Both SNMP community strings pass True to SNMPSecretSentinel, while the two
                    ' SNMPv3 passwords below pass False. That helper therefore decides how each
                    ' kind of secret is presented, and its output is returned as is.
                    Case "SNMP_ReadCommunity" : Return SNMPSecretSentinel(m_SNMP_ReadCommunity, True)
                    Case "SNMP_WriteCommunity" : Return SNMPSecretSentinel(m_SNMP_WriteCommunity, True)
                    Case "SNMP_V3AuthPassword" : Return SNMPSecretSentinel(m_SNMP_V3AuthPassword, False)
                    Case "SNMP_V3PrivPassword" : Return SNMPSecretSentinel(m_SNMP_V3PrivPassword, False)
                    Case "BACnet_LocalAddress" : Return m_BACnet_LocalAddress
                    Case "BACnet_LocalPort" : Return m_BACnet_LocalPort.ToString()
                    Case "BACnet_UseBBMD" : Return If(m_BACnet_UseBBMD, "True", "False")
                    Case "BACnet_BBMDAddress" : Return m_BACnet_BBMDAddress
                    Case "OPCUAAuthenticationType" : Return m_OPCUAAuthenticationType.ToString
                    Case "OPCUAUsername" : Return m_OPCUAUsername
                    ' The mask keeps only whether a value exists. An empty field stays empty, and
                    ' anything else, for example a password of abc, becomes three asterisks. VB
                    ' string equality treats Nothing as equal to an empty string, so an unset
                    ' field also yields empty text.
                    Case "OPCUAPassword" : Return If(m_OPCUAPassword = "", "", "***")
                    Case "IoTEndPoint" : Return m_IoTEndPoint
                    Case "DatabaseName" : Return m_DatabaseName

                    Case "Kafka_BootstrapServers" : Return m_Kafka_BootstrapServers
                    Case "Kafka_Failover_BootstrapServers" : Return m_Kafka_Failover_BootstrapServers
                    Case "SerialPortName" : Return m_SerialPortName
                    Case "UserName" : Return m_UserName
                    Case "Password" : Return If(m_Password = "", "", "***")
                    Case "SSL" : Return If(m_SSL, "True", "False")
                    Case "CreateCertificate" : Return If(m_CreateCertificate, "True", "False")
                    Case "CertificateFilePath" : Return m_CertificateFilePath
                    Case "PrivateKeyFilePath" : Return m_PrivateKeyFilePath
                    Case "PFXCertificateFilePath" : Return m_PFXCertificateFilePath
                    Case "PFXCertificatePassword" : Return m_PFXCertificatePassword
                    Case "ServerPFXCertificatePassword" : Return m_ServerPFXCertificatePassword
                    Case "OPCUAPFXCertificatePassword" : Return m_OPCUAPFXCertificatePassword
                    Case "Failover_PFXCertificatePassword" : Return m_Failover_PFXCertificatePassword
                    Case "Failover_ServerPFXCertificatePassword" : Return m_Failover_ServerPFXCertificatePassword
                    Case "Failover_OPCUAPFXCertificatePassword" : Return m_Failover_OPCUAPFXCertificatePassword
                    Case "ABDriver" : Return m_ABDriver.ToString()
                    Case "ABClassicProcessorType" : Return m_ABClassicProcessorType.ToString()
                    Case "OPCUAPFXCertificateFilePath" : Return m_OPCUAPFXCertificateFilePath

                    Case "Snowflake_AccountIdentifier" : Return m_Snowflake_AccountIdentifier
                    Case "Snowflake_AccountHostOverride" : Return m_Snowflake_AccountHostOverride
                    Case "Snowflake_Database" : Return m_Snowflake_Database
                    Case "Snowflake_SchemaName" : Return m_Snowflake_SchemaName
                    Case "Snowflake_Table" : Return m_Snowflake_Table
                    Case "Snowflake_Pipe" : Return m_Snowflake_Pipe
                    Case "Snowflake_ColumnMap" : Return m_Snowflake_ColumnMap
                    Case "Snowflake_AuthType" : Return m_Snowflake_AuthType.ToString()
                    Case "Snowflake_User" : Return m_Snowflake_User
                    ' The Snowflake private key text and the access token further down use the
                    ' same mask. The returned text shows only whether each one is present, never
                    ' its content.
                    Case "Snowflake_PrivateKeyPem" : Return If(m_Snowflake_PrivateKeyPem = "", "", "***")
                    Case "Snowflake_PrivateKeyPath" : Return m_Snowflake_PrivateKeyPath
                    Case "Snowflake_ProgrammaticAccessToken" : Return If(m_Snowflake_ProgrammaticAccessToken = "", "", "***")

                    Case "Kafka_SecurityProtocol" : Return m_Kafka_SecurityProtocol.ToString()
                    Case "Kafka_SaslUsername" : Return m_Kafka_SaslUsername
                    Case "Kafka_SaslPassword" : Return If(m_Kafka_SaslPassword = "", "", "***")
                    Case "Kafka_EnableSchemaRegistry" : Return If(m_Kafka_EnableSchemaRegistry, "True", "False")
                    Case "Kafka_SchemaRegistryUrl" : Return m_Kafka_SchemaRegistryUrl
                    Case "Kafka_SchemaSubjectName" : Return m_Kafka_SchemaSubjectName
                    Case "Publish_Topic_ID" : Return m_Publish_Topic_ID
                    Case "Kafka_Failover_SchemaRegistryUrl" : Return m_Kafka_Failover_SchemaRegistryUrl

                    Case "OutputFormat" : Return m_OutputFormat.ToString()
                    Case "AvroSchema" : Return m_AvroSchema
                    Case "DBProvider" : Return m_DBProvider.ToString()
                    Case "UseWinNTAuthentication" : Return If(m_UseWinNTAuthentication, "True", "False")
                    Case "DBUserName" : Return m_DBUserName
                    Case "InfluxDBVersion" : Return m_InfluxDBVersion.ToString()
                    Case "InfluxDBUrl" : Return m_InfluxDBUrl
                    Case "InfluxDBBucket" : Return m_InfluxDBBucket
                    Case "InfluxDBOrg" : Return m_InfluxDBOrg
                    Case "InfluxDBToken" : Return If(m_InfluxDBToken = "", "", "***")
                    Case "Url" : Return m_Url
                    Case "SecretKey" : Return If(m_SecretKey = "", "", "***")
                    Case "OracleUseTNSNamesFile" : Return If(m_OracleUseTNSNamesFile, "True", "False")
                    Case "OracleTNSNamesFolder" : Return m_OracleTNSNamesFolder
                    ' Ports are rendered with ToString, so a port of zero comes back as the text
                    ' 0, not as an empty string like an unset text field.
                    Case "SQLServerPort" : Return m_SQLServerPort.ToString
                    Case "OraclePort" : Return m_OraclePort.ToString
                    Case "mySQLPort" : Return m_mySQLPort.ToString
                    Case "MariaDBPort" : Return m_MariaDBPort.ToString
                    Case "PostgreSQLPort" : Return m_PostgreSQLPort.ToString
                    Case "CassandraPort" : Return m_CassandraPort.ToString
                    Case "MongoDBPort" : Return m_MongoDBPort.ToString
                    Case "InfluxDBPort" : Return m_InfluxDBPort.ToString
                    Case "Cluster" : Return m_Cluster
                    Case "AccessKey" : Return If(m_AccessKey = "", "", "***")

                    Case "Publish_Selected_Tags" : Return If(m_Publish_Selected_Tags, "True", "False")
                    Case "Publish_All_Tags_As_One_Topic" : Return If(m_Publish_All_Tags_As_One_Topic, "True", "False")
                    Case "Publish_Payload_Name" : Return m_Publish_Payload_Name

                        'oBIX
                    Case "oBIX_LobbyUrl" : Return m_oBIX_LobbyUrl
                    ' The failover lobby URL has its own key beside the primary one, so each can
                    ' be read and checked on its own.
                    Case "Failover_oBIX_LobbyUrl" : Return m_Failover_oBIX_LobbyUrl
                    Case "oBIX_Version" : Return m_oBIX_Version.ToString
                    Case "oBIX_Binding" : Return m_oBIX_Binding.ToString
                    Case "oBIX_Encoding" : Return m_oBIX_Encoding.ToString
                    Case "oBIX_ReadMode" : Return m_oBIX_ReadMode.ToString
                    Case "oBIX_WatchLease" : Return m_oBIX_WatchLease.ToString
                    Case "oBIX_MaxItemsPerRequest" : Return m_oBIX_MaxItemsPerRequest.ToString
                    Case "oBIX_ImportAlarms" : Return If(m_oBIX_ImportAlarms, "True", "False")
                    Case "oBIX_AlarmSubjectHref" : Return m_oBIX_AlarmSubjectHref
                    Case "oBIX_AlarmType" : Return m_oBIX_AlarmType.ToString
                    Case "oBIX_AlarmGroupSource" : Return m_oBIX_AlarmGroupSource.ToString
                    Case "oBIX_AlarmGroup" : Return m_oBIX_AlarmGroup
                    Case "oBIX_AlarmGroupChild" : Return m_oBIX_AlarmGroupChild
                    Case "oBIX_AlarmPriorityChild" : Return m_oBIX_AlarmPriorityChild
                    Case "oBIX_AlarmDefaultPriority" : Return m_oBIX_AlarmDefaultPriority.ToString
                    Case "oBIX_AlarmAckRemote" : Return If(m_oBIX_AlarmAckRemote, "True", "False")
                    ' Any key not listed, including a misspelled one, returns empty text. An unset
                    ' string field gives the same value, so the lookup alone cannot tell an
                    ' unknown key from a blank setting.
                    Case Else : Return ""
                End Select
            End Function)

    End Function

End Class
