' Maps named Snowflake settings onto the driver interface's private fields, builds one string that
' captures all of those settings, and defines two small holder classes. SetProperties_Snowflake
' receives one property name and value at a time. Text-valued choices are turned into enum
' members, accepting several spellings and falling back to a default, while other values are
' assigned directly. SnowflakeConfigSignature later reads the same fields back through SFSig and
' joins them, so two calls return equal strings when every listed field renders the same. The
' remaining classes carry either a name plus a copied object array, or a name, an execute count
' and a pending flag.
Imports System.IO.Ports
Imports System.Xml.Serialization
Imports MQTTnet
Imports BrateRa
Imports ZalreZo.ClassOASProperties

Partial Public Class ClassDriverInterface
    Implements Runtime.Serialization.ISerializable,    IDriverInterface

    ''' <summary>
    ''' Property names that match no Case fall through the outer Select with no effect, so a
    ''' misspelled name leaves every field at its previous value rather than raising an error.
    ''' </summary>
    Private Sub SetProperties_Snowflake(PropertyName As String, Value As Object, Version As Integer)
        Select Case PropertyName
            Case "Snowflake_TransportType"
                Dim LocalValue As String = Value
                ' Every input, including unknown or empty text, ends up as REST_x_API, since that
                ' is the only transport member this Select assigns.
                Select Case LocalValue
                    Case "REST_x_API", "REST API", "RESTAPI"
                        m_Snowflake_TransportType = ClassOASProperties.SnowflakeTransportTypes.REST_x_API
                    Case Else
                        m_Snowflake_TransportType = ClassOASProperties.SnowflakeTransportTypes.REST_x_API
                End Select

            Case "Snowflake_AccountIdentifier"
                ' Plain settings like this one are stored exactly as passed. The field's declared
                ' type decides any conversion, and nothing here checks that the value is non-empty
                ' or within a range.
                m_Snowflake_AccountIdentifier = Value

            Case "Snowflake_AccountHostOverride"
                m_Snowflake_AccountHostOverride = Value

            Case "Snowflake_User"
                m_Snowflake_User = Value

            Case "Snowflake_AuthType"
                'Older spellings are still accepted for backward compatibility
                Dim LocalValue As String = Value
                ' Each member is matched in three forms: the enum-style name with _x_ separators,
                ' the spaced form and the run-together form. Any other text, such as an empty
                ' string, becomes Key_x_Pair_x_JWT.
                Select Case LocalValue
                    Case "Key_x_Pair_x_JWT", "Key Pair JWT", "KeyPairJWT"
                        m_Snowflake_AuthType = ClassOASProperties.SnowflakeAuthTypes.Key_x_Pair_x_JWT
                    Case "Programmatic_x_Access_x_Token", "Programmatic Access Token", "ProgrammaticAccessToken"
                        m_Snowflake_AuthType = ClassOASProperties.SnowflakeAuthTypes.Programmatic_x_Access_x_Token
                    Case Else
                        m_Snowflake_AuthType = ClassOASProperties.SnowflakeAuthTypes.Key_x_Pair_x_JWT
                End Select

            Case "Snowflake_PrivateKeyPem"
                m_Snowflake_PrivateKeyPem = Value

            Case "Snowflake_PrivateKeyPath"
                m_Snowflake_PrivateKeyPath = Value

            Case "Snowflake_PrivateKeyPassphrase"
                m_Snowflake_PrivateKeyPassphrase = Value

            Case "Snowflake_ProgrammaticAccessToken"
                m_Snowflake_ProgrammaticAccessToken = Value

            Case "Snowflake_IngestHostOverride"
                m_Snowflake_IngestHostOverride = Value

            Case "Snowflake_Database"
                m_Snowflake_Database = Value

            Case "Snowflake_SchemaName"
                m_Snowflake_SchemaName = Value

            Case "Snowflake_Table"
                m_Snowflake_Table = Value

            Case "Snowflake_Pipe"
                m_Snowflake_Pipe = Value

            Case "Snowflake_ChannelName"
                m_Snowflake_ChannelName = Value

            Case "Snowflake_CreateTableIfMissing"
                m_Snowflake_CreateTableIfMissing = Value

            Case "Snowflake_FailOnUncommittedRows"
                m_Snowflake_FailOnUncommittedRows = Value

            Case "Snowflake_ColumnMap"
                m_Snowflake_ColumnMap = Value

            Case "Snowflake_MaxRequestBytes"
                m_Snowflake_MaxRequestBytes = Value

            Case "Snowflake_MaxLatencyMs"
                m_Snowflake_MaxLatencyMs = Value

            Case "Snowflake_Compression"
                Dim LocalValue As String = Value
                ' Only the three exact names match. Any other text, including an empty string,
                ' selects Gzip rather than None, so compression stays on unless None is given
                ' explicitly.
                Select Case LocalValue
                    Case "None"
                        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.None
                    Case "Gzip"
                        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Gzip
                    Case "Zstd"
                        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Zstd
                    Case Else
                        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Gzip
                End Select

            Case "Snowflake_RequestTimeoutMs"
                m_Snowflake_RequestTimeoutMs = Value

            Case "Snowflake_MaxRetries"
                m_Snowflake_MaxRetries = Value

            Case "Snowflake_RetryBackoffMs"
                m_Snowflake_RetryBackoffMs = Value

            Case "Snowflake_EnableValidation"
                m_Snowflake_EnableValidation = Value

            Case "Snowflake_ValidationInterval"
                m_Snowflake_ValidationInterval = Value

            Case "Snowflake_ValidationErrorAction"
                ' CStr converts the Object here instead of going through a String local as the
                ' other enum cases do. Text that matches none of the nine spellings selects
                ' Raise_x_System_x_Error.
                Select Case CStr(Value)
                    Case "Log_x_Only", "Log Only", "LogOnly"
                        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Log_x_Only
                    Case "Raise_x_System_x_Error", "Raise System Error", "RaiseSystemError"
                        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Raise_x_System_x_Error
                    Case "Raise_x_And_x_Set_x_Comm_x_Bad", "Raise And Set Comm Bad", "RaiseAndSetCommBad"
                        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Raise_x_And_x_Set_x_Comm_x_Bad
                    Case Else
                        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Raise_x_System_x_Error
                End Select

            ' The validation values and their Tag counterparts are stored the same way as the
            ' connection settings, and every one of them is also included in the signature below.
            Case "Snowflake_Validation_RowsInserted"
                m_Snowflake_Validation_RowsInserted = Value

            Case "Snowflake_Validation_RowsInsertedTag"
                m_Snowflake_Validation_RowsInsertedTag = Value

            Case "Snowflake_Validation_RowsErrorCount"
                m_Snowflake_Validation_RowsErrorCount = Value

            Case "Snowflake_Validation_RowsErrorCountTag"
                m_Snowflake_Validation_RowsErrorCountTag = Value

            Case "Snowflake_Validation_LastErrorMessage"
                m_Snowflake_Validation_LastErrorMessage = Value

            Case "Snowflake_Validation_LastErrorMessageTag"
                m_Snowflake_Validation_LastErrorMessageTag = Value

            Case "Snowflake_Validation_LatencyMs"
                m_Snowflake_Validation_LatencyMs = Value

            Case "Snowflake_Validation_LatencyMsTag"
                m_Snowflake_Validation_LatencyMsTag = Value

            Case "Snowflake_Validation_LastCommittedOffset"
                m_Snowflake_Validation_LastCommittedOffset = Value

            Case "Snowflake_Validation_LastCommittedOffsetTag"
                m_Snowflake_Validation_LastCommittedOffsetTag = Value

            ' The failover group covers account, user, credentials and target objects. In this
            ' method it has no separate transport, auth type, ingest host, channel or tuning
            ' entries.
            Case "Snowflake_Failover_AccountIdentifier"
                m_Snowflake_Failover_AccountIdentifier = Value

            Case "Snowflake_Failover_AccountHostOverride"
                m_Snowflake_Failover_AccountHostOverride = Value

            Case "Snowflake_Failover_User"
                m_Snowflake_Failover_User = Value

            Case "Snowflake_Failover_PrivateKeyPem"
                m_Snowflake_Failover_PrivateKeyPem = Value

            Case "Snowflake_Failover_PrivateKeyPath"
                m_Snowflake_Failover_PrivateKeyPath = Value

            Case "Snowflake_Failover_PrivateKeyPassphrase"
                m_Snowflake_Failover_PrivateKeyPassphrase = Value

            Case "Snowflake_Failover_ProgrammaticAccessToken"
                m_Snowflake_Failover_ProgrammaticAccessToken = Value

            Case "Snowflake_Failover_Database"
                m_Snowflake_Failover_Database = Value

            Case "Snowflake_Failover_SchemaName"
                m_Snowflake_Failover_SchemaName = Value

            Case "Snowflake_Failover_Table"
                m_Snowflake_Failover_Table = Value

            Case "Snowflake_Failover_Pipe"
                m_Snowflake_Failover_Pipe = Value

        End Select
    End Sub

    ''' <summary>
    ''' Fields are rendered in a fixed order and separated by the NUL character, which keeps
    ''' neighbouring values from running together. For example, "ab" then "c" gives "ab"+NUL+"c",
    ''' while "a" then "bc" gives "a"+NUL+"bc", so the two results differ. Because SFSig renders
    ''' Nothing as an empty string, a field holding Nothing and one holding "" give the same
    ''' signature. Enum fields contribute their member name through ToString. Reordering the list
    ''' changes the result for identical settings, so any signature stored earlier would no longer
    ''' match.
    ''' </summary>
    Private Function SnowflakeConfigSignature() As String
        ' Build a deterministic signature of every connection-relevant
        ' Snowflake property. If you add a new connection-relevant
        ' property, append it to this method's list.
        Return String.Join(ControlChars.NullChar, New String() { _
            SFSig(m_Snowflake_TransportType), _
            SFSig(m_Snowflake_AccountIdentifier), _
            SFSig(m_Snowflake_AccountHostOverride), _
            SFSig(m_Snowflake_User), _
            SFSig(m_Snowflake_AuthType), _
            SFSig(m_Snowflake_PrivateKeyPem), _
            SFSig(m_Snowflake_PrivateKeyPath), _
            SFSig(m_Snowflake_PrivateKeyPassphrase), _
            SFSig(m_Snowflake_ProgrammaticAccessToken), _
            SFSig(m_Snowflake_IngestHostOverride), _
            SFSig(m_Snowflake_Database), _
            SFSig(m_Snowflake_SchemaName), _
            SFSig(m_Snowflake_Table), _
            SFSig(m_Snowflake_Pipe), _
            SFSig(m_Snowflake_ChannelName), _
            SFSig(m_Snowflake_CreateTableIfMissing), _
            SFSig(m_Snowflake_FailOnUncommittedRows), _
            SFSig(m_Snowflake_ColumnMap), _
            SFSig(m_Snowflake_MaxRequestBytes), _
            SFSig(m_Snowflake_MaxLatencyMs), _
            SFSig(m_Snowflake_Compression), _
            SFSig(m_Snowflake_RequestTimeoutMs), _
            SFSig(m_Snowflake_MaxRetries), _
            SFSig(m_Snowflake_RetryBackoffMs), _
            SFSig(m_Snowflake_EnableValidation), _
            SFSig(m_Snowflake_ValidationInterval), _
            SFSig(m_Snowflake_ValidationErrorAction), _
            SFSig(m_Snowflake_Validation_RowsInserted), _
            SFSig(m_Snowflake_Validation_RowsInsertedTag), _
            SFSig(m_Snowflake_Validation_RowsErrorCount), _
            SFSig(m_Snowflake_Validation_RowsErrorCountTag), _
            SFSig(m_Snowflake_Validation_LastErrorMessage), _
            SFSig(m_Snowflake_Validation_LastErrorMessageTag), _
            SFSig(m_Snowflake_Validation_LatencyMs), _
            SFSig(m_Snowflake_Validation_LatencyMsTag), _
            SFSig(m_Snowflake_Validation_LastCommittedOffset), _
            SFSig(m_Snowflake_Validation_LastCommittedOffsetTag), _
            SFSig(m_Snowflake_Failover_AccountIdentifier), _
            SFSig(m_Snowflake_Failover_AccountHostOverride), _
            SFSig(m_Snowflake_Failover_User), _
            SFSig(m_Snowflake_Failover_PrivateKeyPem), _
            SFSig(m_Snowflake_Failover_PrivateKeyPath), _
            SFSig(m_Snowflake_Failover_PrivateKeyPassphrase), _
            SFSig(m_Snowflake_Failover_ProgrammaticAccessToken), _
            SFSig(m_Snowflake_Failover_Database), _
            SFSig(m_Snowflake_Failover_SchemaName), _
            SFSig(m_Snowflake_Failover_Table), _
            SFSig(m_Snowflake_Failover_Pipe) _
        })
    End Function

    ''' <summary>
    ''' Returns an empty string for Nothing so that ToString is never called on a null reference.
    ''' Any other value uses its own ToString, so a Boolean becomes "True" or "False".
    ''' </summary>
    Private Shared Function SFSig(Value As Object) As String
        If Value Is Nothing Then Return ""
        Return Value.ToString
    End Function

End Class

''' <summary>
''' Pairs a driver interface name with its own array of tag configuration entries.
''' </summary>
Public Class ClassDriverInterfaceAutomatedSolutionsTagConfig_45
    Friend DriverInterfaceName As String
    Friend m_TagConfigAll() As Object
    Public Sub New(ByVal NewName As String, ByVal NewTagConfigAll() As Object)
        DriverInterfaceName = NewName
        ' ReDim takes an upper bound, so Length-1 gives a 3-element input indices 0 to 2, and an
        ' empty input gives an empty array. A Nothing input throws here. CopyTo copies only
        ' element references, so replacing slots in the caller's array later does not affect this
        ' one, but the element objects themselves are shared.
        ReDim m_TagConfigAll(NewTagConfigAll.GetLength(0) - 1)
        NewTagConfigAll.CopyTo(m_TagConfigAll, 0)
    End Sub
End Class

''' <summary>
''' Tracks one named item's last recorded execute count and whether it is pending. The constructor
''' sets only the name and count, so Pending always starts False until the setter changes it.
''' </summary>
Public Class ClassDriverInterfaceOrder

    Private m_Name As String
    Public Property Name() As String
        Get
            Return (m_Name)
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Held as a Long and stored exactly as given, with no check for negative values.
    ''' </summary>
    Private m_LastExecuteCount As Long
    Public Property LastExecuteCount() As Long
        Get
            Return (m_LastExecuteCount)
        End Get
        Set(ByVal Value As Long)
            m_LastExecuteCount = Value
        End Set
    End Property
    Private m_Pending As Boolean = False
    Public Property [Pending]() As Boolean
        Get
            Return (m_Pending)
        End Get
        Set(ByVal Value As Boolean)
            m_Pending = Value
        End Set
    End Property

    Public Sub New(ByVal NewName As String, ByVal NewExecuteCount As Long)
        m_Name = NewName
        m_LastExecuteCount = NewExecuteCount
    End Sub

End Class
