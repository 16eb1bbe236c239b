Imports System.Runtime.Serialization

<Serializable()>
Public Class ClassSecurities
    Implements ISerializable

    ''' <summary>
    ''' Group name to ClassSecurity. Values are typed Object, so reads rely on implicit conversion
    ''' or CType. The constructor seeds the "Default" and "Admin" entries, and Ready needs more than
    ''' one entry here before the checks that call it will pass.
    ''' </summary>
    Private colSecurity As New Dictionary(Of String, Object)
    ''' <summary>
    ''' The same ClassSecurity instance that is stored under "Default" in colSecurity, held
    ''' separately so checks can reach it without a lookup. The constructors and CheckIfSet point it
    ''' at that entry; if deserialization fails before a Default group is read, it stays Nothing
    ''' until CheckIfSet runs.
    ''' </summary>
    Private localDefaultSecurity As ClassSecurity
    ''' <summary>
    ''' User name to ClassUser. AddUser, SetAdminUser and ChangeUserName keep the key equal to the
    ''' user's UserName, and each user's SecurityGroup is looked up as a key of colSecurity. A user
    ''' can exist here without a credential in colEncryptedPasswords, and then every credential
    ''' comparison for that name fails.
    ''' </summary>
    Private colUser As New Dictionary(Of String, Object)
    ''' <summary>
    ''' User name to the stored credential string. Checks compare the caller's SecPasswordEncrypted
    ''' with this value as a plain string, so callers present the stored form, not the typed
    ''' password; only GetReadSecurity and CheckWriteTags also try the ComputeABAsString form of the
    ''' presented value. SetPassword with Legacy True turns a typed password into this form.
    ''' </summary>
    Private colEncryptedPasswords As New Dictionary(Of String, Object)
    ''' <summary>The key every site that turns a typed password into the stored credential encrypts it with.</summary>
    Friend Const PasswordEncryptionKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

    ''' <summary>
    ''' Latched True by a failed login in CheckIfEnabled or CheckIfUserExists and cleared by the
    ''' next successful one there, which also logs a single "OK" system error, so the system-error
    ''' log shows one recovery per run of failures rather than one entry per success.
    ''' </summary>
    Private m_SystemErrorInvalidUserID As Boolean = False

    ''' <summary>
    ''' Reverse lookup keyed by stored credential string, holding ABHashed(user name, stored
    ''' credential) for each user; GetAB reads it. It is cleared and refilled from
    ''' colEncryptedPasswords after credential changes, and because its keys are credential values,
    ''' two users with the same stored value make Dictionary.Add throw during a refill.
    ''' </summary>
    Friend ABList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Replaced with Guid.NewGuid.ToString after each ABList refill, so comparing it with an
    ''' earlier value shows whether the reverse map has changed; it starts empty.
    ''' </summary>
    Friend ABListID As String = ""

    ''' <summary>
    ''' A fresh instance holds only the Default and Admin groups and no users or credentials, so
    ''' Ready returns False until a user is added.
    ''' </summary>
    Public Sub New()
        localDefaultSecurity = New ClassSecurity("Default")
        colSecurity.Add("Default", localDefaultSecurity)

        Dim localSecurity As New ClassSecurity("Admin")
        colSecurity.Add("Admin", localSecurity)

    End Sub
    ''' <summary>
    ''' Repairs the group table after loading: reuses or creates Default and re-points
    ''' localDefaultSecurity at it, then reuses or creates Admin, and finally notifies
    ''' OASSecurity.ReadAccessChanged. Example: an empty colSecurity returns False and leaves two
    ''' groups; a loaded table holding Default and Admin returns True and only forces Admin to allow
    ''' everything.
    ''' </summary>
    Public Function CheckIfSet() As Boolean
        ' Taken before any repair, so the result reflects the table as it was found, not as it is
        ' left.
        Dim localIsSet As Boolean = colSecurity.Count > 0

        If colSecurity.ContainsKey("Default") Then
            localDefaultSecurity = colSecurity("Default")
        Else
            localDefaultSecurity = New ClassSecurity("Default")
            colSecurity.Add("Default", localDefaultSecurity)
        End If

        If colSecurity.ContainsKey("Admin") Then
            Dim localSecurity As ClassSecurity = colSecurity("Admin")
            ' An existing Admin group is forced to allow everything whatever was saved; a newly
            ' created Admin in the Else branch keeps whatever ClassSecurity's constructor sets.
            localSecurity.EnableAll = True
        Else
            Dim localSecurity As New ClassSecurity("Admin")
            colSecurity.Add("Admin", localSecurity)
        End If

        OASSecurity.ReadAccessChanged()
        Return localIsSet
    End Function

    ''' <summary>
    ''' The count includes the seeded Default and Admin groups, so a fresh instance reports 2.
    ''' </summary>
    Friend Function NumberOfSecurityGroups() As Integer
        Return colSecurity.Count
    End Function
    Friend Function NumberOfUsers() As Integer
        Return colUser.Count
    End Function

    ''' <summary>
    ''' Needs at least two groups and at least one user. With only the seeded Default and Admin
    ''' groups, adding the first user makes it True; several checks treat False as not set up and
    ''' either deny or return the setup message.
    ''' </summary>
    Friend Function Ready() As Boolean
        Return colSecurity.Count > 1 AndAlso colUser.Count > 0
    End Function


    ''' <summary>
    ''' Rebuilds the object from the keys GetObjectData writes. From version 1 on, groups and users
    ''' are read by index through the ClassSecurity and ClassUser constructors that take an index;
    ''' credentials come from indexed pairs in version 2 and later, or from a single Hashtable in
    ''' earlier versions. Credentials saved before version 3 are converted once through
    ''' ComputeABAsString with the user name so they match the form stored now. Any exception is
    ''' logged and swallowed, leaving whatever had been loaded so far, and CheckIfSet can then
    ''' repair Default and Admin.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            ' Field initializers still run in this constructor, so the dictionaries exist even if
            ' this first read throws; localDefaultSecurity is only set when a saved group is named
            ' Default.
            Dim localSecuritiesVersionNumber As Integer = info.GetInt32("SecuritiesVersionNumber")

            If localSecuritiesVersionNumber >= 1 Then
                Dim localCount As Integer = info.GetInt32("SecurityCount")

                Dim I As Integer

                SyncLock colSecurity
                    Dim LocalSecurity As ClassSecurity
                    For I = 0 To localCount - 1
                        LocalSecurity = New ClassSecurity(info, context, I)

                        ' Keeps localDefaultSecurity and colSecurity("Default") pointing at the
                        ' same loaded object.
                        If LocalSecurity.GroupName = "Default" Then
                            localDefaultSecurity = LocalSecurity
                        End If

                        colSecurity.Add(LocalSecurity.GroupName, LocalSecurity)

                    Next

                    ' With zero or one saved group an Admin group is added, so Ready's two-group
                    ' rule can still be met after loading.
                    If localCount < 2 Then
                        Dim NewClassSecurity As New ClassSecurity("Admin")
                        colSecurity.Add("Admin", NewClassSecurity)
                    End If

                End SyncLock

                ' The same counter variable is reused for users, and each user is keyed by its
                ' loaded UserName.
                localCount = info.GetInt32("UserCount")

                SyncLock colUser
                    Dim LocalUser As ClassUser
                    For I = 0 To localCount - 1
                        LocalUser = New ClassUser(info, context, I)
                        colUser.Add(LocalUser.UserName, LocalUser)
                    Next
                End SyncLock
            End If

            ' Both maps are cleared and refilled together so that after loading ABList mirrors
            ' colEncryptedPasswords entry for entry.
            SyncLock colEncryptedPasswords
                SyncLock ABList
                    ABList.Clear()
                    colEncryptedPasswords.Clear()

                    If localSecuritiesVersionNumber >= 2 Then

                        Dim I As Integer
                        Dim localUserName As String
                        Dim localPasswordEncrypted As String

                        ' The upper bound is read once when the loop starts; entries live under
                        ' EncryptedPasswordsUser0, EncryptedPasswordsPassword0 and so on up to the
                        ' count minus one.
                        For I = 0 To info.GetInt32("EncryptedPasswordsCount") - 1
                            localUserName = info.GetString("EncryptedPasswordsUser" & I.ToString)
                            localPasswordEncrypted = info.GetString("EncryptedPasswordsPassword" & I.ToString)
                            ' Version 2 saved credentials before conversion, so each is passed
                            ' through ComputeABAsString with its user name; version 3 values are
                            ' already converted and kept as read.
                            If localSecuritiesVersionNumber < 3 Then
                                localPasswordEncrypted = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localPasswordEncrypted)
                            End If
                            colEncryptedPasswords.Add(localUserName, localPasswordEncrypted)
                            ABList.Add(localPasswordEncrypted, New ABHashed(localUserName, localPasswordEncrypted))
                        Next
                    Else

                        ' Before version 2 the credentials were one Hashtable under a single key,
                        ' and every entry is converted the same way as version 2 values. A version
                        ' 0 stream reaches here with no groups or users loaded.
                        Dim ht As Hashtable = info.GetValue("EncryptedPasswords", GetType(Hashtable))
                        Dim de As DictionaryEntry
                        Dim EnumList As IDictionaryEnumerator = ht.GetEnumerator()
                        Dim localUserName As String
                        Dim localPasswordEncrypted As String
                        While EnumList.MoveNext()
                            de = EnumList.Current

                            localUserName = de.Key.ToString
                            localPasswordEncrypted = de.Value.ToString

                            localPasswordEncrypted = BrilaRel.ABFunctions.ComputeABAsString(localUserName, localPasswordEncrypted)
                            colEncryptedPasswords.Add(localUserName, localPasswordEncrypted)
                            ABList.Add(localPasswordEncrypted, New ABHashed(localUserName, localPasswordEncrypted))
                        End While
                    End If
                End SyncLock
            End SyncLock

            ' A new ID so anything holding the previous ABListID sees the reverse map as changed.
            ABListID = Guid.NewGuid.ToString

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: New: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes version 3, then groups and users by index through their own GetObjectData overloads,
    ''' then the credentials twice: as the whole dictionary under EncryptedPasswords and as indexed
    ''' pairs. The loading constructor reads the indexed pairs for version 2 and later and reads
    ''' EncryptedPasswords only for older streams. Index order is the dictionary's enumeration
    ''' order; the reader needs only indexes 0 to count minus one. Exceptions are logged and
    ''' swallowed, so a failure can leave a partly filled SerializationInfo.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            ' Version 3 marks credentials as already in converted form, so loading skips
            ' ComputeABAsString for them.
            Dim localSecuritiesVersionNumber As Integer = 3
            info.AddValue("SecuritiesVersionNumber", localSecuritiesVersionNumber)

            Dim I As Integer
            SyncLock colSecurity
                ' The count is written before the items so the reader knows how many indexes to
                ' request.
                info.AddValue("SecurityCount", colSecurity.Count)
                I = 0
                For Each localSec As ClassSecurity In colSecurity.Values
                    localSec.GetObjectData(info, context, I)
                    I += 1
                Next
            End SyncLock

            SyncLock colUser
                info.AddValue("UserCount", colUser.Count)
                I = 0
                For Each localUser As ClassUser In colUser.Values
                    localUser.GetObjectData(info, context, I)
                    I += 1
                Next
            End SyncLock

            SyncLock colEncryptedPasswords
                ' Hands the dictionary object itself to the formatter; the loading constructor
                ' reads this key back only on its pre-version-2 path.
                info.AddValue("EncryptedPasswords", colEncryptedPasswords)

                Dim localNumberOfUsers As Integer = 0
                info.AddValue("EncryptedPasswordsCount", colEncryptedPasswords.Count)
                For Each localKV As KeyValuePair(Of String, Object) In colEncryptedPasswords
                    Dim localUser As String = localKV.Key.ToString
                    Dim localPasswordEncrypted As String = localKV.Value.ToString

                    info.AddValue("EncryptedPasswordsUser" & localNumberOfUsers.ToString, localUser)
                    info.AddValue("EncryptedPasswordsPassword" & localNumberOfUsers.ToString, localPasswordEncrypted)

                    localNumberOfUsers += 1
                Next
            End SyncLock

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: GetObjectData: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Default group's EnableAll flag with no Ready check.
    ''' </summary>
    Friend Function CheckIfDefaultEnabled() As Boolean
        Return localDefaultSecurity.EnableAll
    End Function

    ''' <summary>
    ''' Returns True when some user other than UserToSkip has a non-empty group that exists in
    ''' colSecurity and whose GroupName differs from GroupToSkip. RemoveUser calls it with
    ''' GroupToSkip "" to make sure another usable account remains. Example: user1 in Admin and
    ''' user2 in Ops; skipping user1 finds user2 and returns True, while with user1 alone it returns
    ''' False and the removal is refused.
    ''' </summary>
    Friend Function CheckForUserAndGroup(ByVal UserToSkip As String, _
                                         ByVal GroupToSkip As String) As Boolean

        ' These two count tests run before the locks are taken and short-circuit the empty cases,
        ' including a table that holds fewer than two groups.
        If colUser.Count < 1 Then
            Return False
        End If

        If colSecurity.Count < 2 Then
            Return False
        End If

        SyncLock colUser
            SyncLock colSecurity
                Dim LocalClassUser As ClassUser
                For Each LocalClassUser In colUser.Values
                    If LocalClassUser.SecurityGroup <> "" Then
                        If LocalClassUser.UserName <> UserToSkip Then
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                ' Compares the group object's own GroupName with GroupToSkip, not
                                ' the dictionary key; ChangeGroupName keeps the two equal.
                                If CType(colSecurity(LocalClassUser.SecurityGroup), ClassSecurity).GroupName <> GroupToSkip Then
                                    Return True
                                End If
                            End If
                        End If
                    End If
                Next
            End SyncLock
        End SyncLock

        Return False

    End Function

    ''' <summary>
    ''' Returns "Success" or a message explaining the refusal. It refuses when fewer than two groups
    ''' exist or when any user's SecurityGroup equals GroupName; it does not check that the group
    ''' exists, which RemoveSecurity does afterwards.
    ''' </summary>
    Friend Function CheckToRemoveGroup(ByVal GroupName As String) As String
        If colSecurity.Count < 2 Then
            Return "Need at least 1 security group."
        End If

        SyncLock colUser
            SyncLock colSecurity
                Dim LocalClassUser As ClassUser
                For Each LocalClassUser In colUser.Values
                    If LocalClassUser.SecurityGroup = GroupName Then
                        Return "The user " & LocalClassUser.UserName & " is using this group."
                    End If
                Next
            End SyncLock
        End SyncLock

        Return "Success"

    End Function

    ''' <summary>
    ''' Answers whether SecurityOption is allowed, returning messages through errString. The
    ''' credential is checked first so failed logins are logged and sent to EmitFailedAuth, then
    ''' Ready, then the Default group when notAllowedInDefault is False, and only after that does a
    ''' bad credential deny. Default can therefore grant an option even for a bad credential, and
    ''' errString may then still hold the credential message while True is returned. Otherwise the
    ''' user's own group decides; a credential with no record in colUser, or a user whose group is
    ''' missing, gives False.
    ''' </summary>
    Friend Function CheckIfEnabled(ByVal SecUserName As String, _
                                   ByVal SecPasswordEncrypted As String, _
                                   ByVal SecurityOption As String, _
                                   ByRef errString As String, _
                                   ByVal notAllowedInDefault As Boolean) As Boolean
        Try
            Dim invalidUser As Boolean = False

            ' A Nothing name also equals "" under VB string comparison, so it takes this branch.
            If SecUserName = "" Then
                errString = "User name is blank."
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            ' Latches the failure so the next successful check logs the recovery
                            ' once.
                            m_SystemErrorInvalidUserID = True
                            OASLogs.LogSystemErrorWithStack(0, True, "Security", "User", "Access", 1, "Invalid User Login Attempt.", False, False, "", New StackFrame(0, True))
                            OASConfig.EmitFailedAuth(SecUserName, "Invalid password for user.")
                            errString = "Invalid password for user."
                            invalidUser = True
                        ElseIf m_SystemErrorInvalidUserID Then
                            ' First success after a failure streak: clear the latch and log a
                            ' single "OK" entry.
                            m_SystemErrorInvalidUserID = False
                            OASLogs.LogSystemError(0, False, "Security", "User", "Access", 1, "OK", False, False, "")
                        End If
                    Else
                        m_SystemErrorInvalidUserID = True
                        OASLogs.LogSystemErrorWithStack(0, True, "Security", "User", "Access", 1, "Invalid User Login Attempt.", False, False, "", New StackFrame(0, True))
                        OASConfig.EmitFailedAuth(SecUserName, "User does not exist.")
                        errString = "User does not exist."
                        invalidUser = True
                    End If
                End SyncLock
            End If

            ' Ready is checked after the credential so a login attempt is logged and audited even
            ' before setup is complete.
            If Not Ready() Then
                errString = "Run AdminCreate app in " & OEMSettings.OEM_Engine_Service & " directory." & ControlChars.NewLine &
                            "Visit https://www.vendor.example/security-setup"
                Return False
            End If

            ' When notAllowedInDefault is True the Default group is skipped and only the user's
            ' own group can grant the option.
            If Not notAllowedInDefault Then
                ' EnableAll on Default grants without consulting the option; otherwise Default's
                ' own option check may grant, and it may write errString either way.
                If localDefaultSecurity.EnableAll Then
                    Return True
                ElseIf localDefaultSecurity.CheckIfEnabled(SecurityOption, errString) Then
                    Return True
                End If
            End If

            ' Reached only when Default did not grant; a bad or missing credential now denies with
            ' the message set above.
            If invalidUser Then
                Return False
            End If

            SyncLock colUser
                If colUser.ContainsKey(SecUserName) Then
                    Dim LocalClassUser As ClassUser = colUser(SecUserName)
                    SyncLock colSecurity
                        If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                            ' The group's answer is returned directly, together with any errString
                            ' it sets.
                            Return CType(colSecurity(LocalClassUser.SecurityGroup), ClassSecurity).CheckIfEnabled(SecurityOption, errString)
                        End If
                    End SyncLock
                End If
            End SyncLock

            Return False
        Catch Ex As Exception
            ' An exception is reported to the caller through errString as well as the log, and the
            ' result is False.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckIfEnabled: Main Exception: " & Ex.Message)
            errString = "Exception in validation: " & Ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the user's SecurityGroup, or "" for an unknown name; no credential is checked.
    ''' </summary>
    Friend Function GetGroupFromUser(ByVal SecUserName As String) As String

        SyncLock colUser
            If colUser.ContainsKey(SecUserName) Then
                Return CType(colUser(SecUserName), ClassUser).SecurityGroup
            End If
        End SyncLock

        Return ""

    End Function

    ''' <summary>
    ''' Decides whether TagName may be browsed: localMasterOverride grants at once, not Ready
    ''' denies, Default's EnableAll or its browse rule grants, and only then are the name and
    ''' credential checked before the user's group decides. Failed credentials here return False
    ''' without logging or auditing. Example: once Ready, if Default allows browsing TagName, any
    ''' caller, even with a blank name, gets True.
    ''' </summary>
    Friend Function CheckIfOKToBrowse(ByVal SecUserName As String, _
                                      ByVal SecPasswordEncrypted As String, _
                                      ByVal TagName As String, _
                                      ByVal localMasterOverride As Boolean) As Boolean
        Try
            If localMasterOverride Then Return True

            If Not Ready() Then Return False

            If localDefaultSecurity.EnableAll Then
                Return True
            ElseIf localDefaultSecurity.IsOKToBrowse(TagName) Then
                Return True
            End If

            If SecUserName = "" Then Return False

            SyncLock colEncryptedPasswords
                If colEncryptedPasswords.ContainsKey(SecUserName) Then
                    If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End SyncLock

            SyncLock colUser
                If colUser.ContainsKey(SecUserName) Then
                    Dim LocalClassUser As ClassUser = colUser(SecUserName)
                    SyncLock colSecurity
                        If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                            Return CType(colSecurity(LocalClassUser.SecurityGroup), ClassSecurity).IsOKToBrowse(TagName)
                        End If
                    End SyncLock
                End If
            End SyncLock

            Return False
        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckIfOKToBrowse: Main Exception: " & Ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same order as CheckIfOKToBrowse for updating DriverName, without a master override: not
    ''' Ready returns the setup message, Default may grant, then name, credential and group are
    ''' checked. A name absent from colEncryptedPasswords returns False with errString left as the
    ''' caller passed it, and the group's DriverIsOKToUpdate result is returned without a message.
    ''' </summary>
    Friend Function CheckIfDriverOKToUpdate(ByVal SecUserName As String, _
                                            ByVal SecPasswordEncrypted As String, _
                                            ByVal DriverName As String, _
                                            ByRef errString As String) As Boolean
        Try
            If Not Ready() Then
                errString = "Run AdminCreate app in " & OEMSettings.OEM_Engine_Service & " directory." & ControlChars.NewLine &
                            "Visit https://www.vendor.example/security-setup"
                Return False
            End If

            If localDefaultSecurity.EnableAll Then
                Return True
            ElseIf localDefaultSecurity.DriverIsOKToUpdate(DriverName) Then
                Return True
            End If

            If SecUserName = "" Then
                errString = "user name is blank"
                Return False
            End If

            SyncLock colEncryptedPasswords
                If colEncryptedPasswords.ContainsKey(SecUserName) Then
                    If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                        errString = "Invalid password for user."
                        Return False
                    End If
                Else
                    Return False
                End If
            End SyncLock

            SyncLock colUser
                If colUser.ContainsKey(SecUserName) Then
                    Dim LocalClassUser As ClassUser = colUser(SecUserName)
                    SyncLock colSecurity
                        If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                            Return CType(colSecurity(LocalClassUser.SecurityGroup), ClassSecurity).DriverIsOKToUpdate(DriverName)
                        End If
                    End SyncLock
                End If
            End SyncLock

            Return False
        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckIfDriverOKToBrowse: Main Exception: " & Ex.Message)
            errString = "Driver Validation Exception: " & Ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' True only when the name is non-empty and the presented value equals the stored credential
    ''' exactly. It needs neither Ready nor an entry in colUser, so a credential without a user
    ''' record still validates.
    ''' </summary>
    Friend Function CheckIfValidUser(ByVal SecUserName As String, _
                                     ByVal SecPasswordEncrypted As String) As Boolean
        Try
            If SecUserName = "" Then Return False

            SyncLock colEncryptedPasswords
                If colEncryptedPasswords.ContainsKey(SecUserName) Then
                    If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End SyncLock

            Return True
        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckIfValidUser: Main Exception: " & Ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored credential for the name, or Nothing for an empty or unknown name or on an
    ''' exception; there is no Ready or user-record check.
    ''' </summary>
    Friend Function GetEncryptedPasswordForUser(ByVal SecUserName As String) As String
        Try
            If String.IsNullOrEmpty(SecUserName) Then
                Return Nothing
            End If

            SyncLock colEncryptedPasswords
                If colEncryptedPasswords.ContainsKey(SecUserName) Then
                    Return colEncryptedPasswords(SecUserName).ToString()
                End If
            End SyncLock

            Return Nothing
        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: GetEncryptedPasswordForUser: Main Exception: " & Ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Login check returning a string array: one element "Success" on success, or two elements,
    ''' "Error" and a message. Callers read element 1 only after seeing "Error". The order is Ready,
    ''' then blank name, then credential lookup; each failure after the Ready test latches
    ''' m_SystemErrorInvalidUserID and logs an invalid-login system error, and a success clears the
    ''' latch and emits a success audit record.
    ''' </summary>
    Friend Function CheckIfUserExists(ByVal SecUserName As String, _
                                      ByVal SecPasswordEncrypted As String) As String()
        Try

            If Not Ready() Then
                Dim localString(1) As String
                localString(0) = "Error"
                localString(1) = "Run AdminCreate app in " & OEMSettings.OEM_Engine_Service & " directory." & ControlChars.NewLine &
                                 "Visit https://www.vendor.example/security-setup"

                Return localString
            End If

            ' With no user name to attribute, the audit record is sent with an empty name and a
            ' reason chosen from AuditContext and from whether a credential was supplied.
            If SecUserName = "" Then
                Dim localString(1) As String
                localString(0) = "Error"
                localString(1) = "Invalid User Authentication."

                m_SystemErrorInvalidUserID = True
                OASLogs.LogSystemErrorWithStack(0, True, "Security", "User", "Access", 1, "Invalid User Login Attempt.", False, False, "", New StackFrame(0, True))
                Dim auditReason As String
                ' GetAB calls AuditContext.MarkCredentialDecodeFailed when its lookup misses, and
                ' this reads that flag to pick the decode-failure reason; otherwise a non-empty or
                ' an empty credential selects one of the other two reasons.
                If OASConfig.AuditContext.CredentialDecodeFailed Then
                    auditReason = "Invalid User Authentication (encrypted credential could not be decoded — likely wrong password; typed user name is not recoverable at the engine layer)."
                ElseIf Not String.IsNullOrEmpty(SecPasswordEncrypted) Then
                    auditReason = "Invalid User Authentication (opaque credential — typed user name is not recoverable at the engine layer)."
                Else
                    auditReason = "Invalid User Authentication (empty credentials)."
                End If
                OASConfig.EmitFailedAuth("", auditReason)
                ' Cleared after use so a later blank-name attempt is not reported with this miss's
                ' reason.
                OASConfig.AuditContext.ClearCredentialDecodeFailed()

                Return localString
            End If

            SyncLock colEncryptedPasswords
                If colEncryptedPasswords.ContainsKey(SecUserName) Then
                    ' Exact string comparison; a mismatch is audited under the given user name.
                    If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                        Dim localString(1) As String
                        localString(0) = "Error"
                        localString(1) = "Invalid password."

                        m_SystemErrorInvalidUserID = True
                        OASLogs.LogSystemErrorWithStack(0, True, "Security", "User", "Access", 1, "Invalid User Login Attempt.", False, False, "", New StackFrame(0, True))
                        OASConfig.EmitFailedAuth(SecUserName, "Invalid password.")

                        Return localString
                    Else
                        ' Successful authentication: emit an audit record attributed to the user.
                        Try
                            OASConfig.EmitSuccessfulAuth(SecUserName)
                        Catch
                            ' Never let audit-write failures wedge auth.
                        End Try
                        ' A one-element array; callers tell success from failure by element 0.
                        Dim localString(0) As String
                        localString(0) = "Success"
                        If m_SystemErrorInvalidUserID Then
                            m_SystemErrorInvalidUserID = False
                            OASLogs.LogSystemError(0, False, "Security", "User", "Access", 1, "OK", False, False, "")
                        End If

                        Return localString
                    End If
                Else
                    ' An unknown name latches and logs like a wrong password but sends no
                    ' EmitFailedAuth record.
                    Dim localString(1) As String
                    localString(0) = "Error"
                    localString(1) = "User does not exist."

                    m_SystemErrorInvalidUserID = True
                    OASLogs.LogSystemErrorWithStack(0, True, "Security", "User", "Access", 1, "Invalid User Login Attempt.", False, False, "", New StackFrame(0, True))

                    Return localString
                End If
            End SyncLock

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckIfUserExists: Main Exception: " & Ex.Message)
            ' Exceptions come back as a two-element Error result and are counted as a failed
            ' login.
            Dim localString(1) As String
            localString(0) = "Error"
            localString(1) = "Exception: " & Ex.Message

            m_SystemErrorInvalidUserID = True
            OASLogs.LogSystemErrorWithStack(0, True, "Security", "User", "Access", 1, "Invalid User Login Attempt.", False, False, "", New StackFrame(0, True))

            Return localString
        End Try

    End Function

    ''' <summary>
    ''' Reports whether Default restricts reading: not Ready counts as restricted, Default with
    ''' EnableAll counts as unrestricted, and otherwise ReadTagsDisableAll or a non-empty read
    ''' disable list restricts.
    ''' </summary>
    Friend Function CheckIfDefaultReadDisabled() As Boolean
        If Not Ready() Then Return True

        If localDefaultSecurity.EnableAll Then Return False

        Return localDefaultSecurity.ReadTagsDisableAll Or _
               localDefaultSecurity.ReadTagsDisableListCount > 0
    End Function

    ''' <summary>
    ''' Same as CheckIfDefaultReadDisabled except that any write restriction in Default also counts;
    ''' Or evaluates every operand.
    ''' </summary>
    Friend Function CheckIfDefaultReadOrWriteDisabled() As Boolean
        If Not Ready() Then Return True

        If localDefaultSecurity.EnableAll Then Return False

        Return localDefaultSecurity.ReadTagsDisableAll Or _
               localDefaultSecurity.WriteTagsDisableAll Or _
               localDefaultSecurity.ReadTagsDisableListCount > 0 Or _
               localDefaultSecurity.WriteTagsDisableListCount > 0
    End Function

    ''' <summary>
    ''' Returns the tags the caller may read. localMasterOverride returns the same Tags array, not
    ''' Ready returns an empty array with OneOrMoreIsBad set, and a Default with no read restriction
    ''' returns Tags unchanged. Otherwise GetReadSecurity picks the group and its CheckReadTags
    ''' filters, filling DisableClientTags and OneOrMoreIsBad. On an exception an empty array comes
    ''' back and OneOrMoreIsBad is left as it was.
    ''' </summary>
    Friend Function CheckReadTags(ByVal SecUserName As String, _
                                  ByVal SecPasswordEncrypted As String, _
                                  ByVal Tags() As String, _
                                  ByRef DisableClientTags() As ClassClientTagDataSource, _
                                  ByVal NetworkNode_OPCSystemsInstanceGUID As String, _
                                  ByVal DisableOnlyLocalTags As Boolean, _
                                  ByVal localMasterOverride As Boolean, _
                                  ByRef OneOrMoreIsBad As Boolean) As String()
        Try
            If localMasterOverride Then
                Return Tags
            End If

            Dim localReady As Boolean = Ready()
            If Not localReady Then
                OneOrMoreIsBad = True
                Return New String() {}
            End If

            ' localReady is already True here, so the outcome rests on Default's two read
            ' settings; Default's EnableAll is not consulted in this method.
            If Not localDefaultSecurity.ReadTagsDisableAll AndAlso localDefaultSecurity.ReadTagsDisableListCount < 1 And localReady Then
                Return Tags
            End If

            Return GetReadSecurity(SecUserName, SecPasswordEncrypted).CheckReadTags(Tags, DisableClientTags, NetworkNode_OPCSystemsInstanceGUID, DisableOnlyLocalTags, OneOrMoreIsBad)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckReadTags: Main Exception: " & Ex.Message)
            Return New String() {}
        End Try

    End Function

    ''' <summary>
    ''' Returns the group used for read checks, falling back to localDefaultSecurity rather than
    ''' Nothing. The presented value is accepted if it equals the stored credential directly or
    ''' after ComputeABAsString with the user name, so callers may pass either form. Any failure,
    ''' including a user whose group is missing, falls back to Default.
    ''' </summary>
    Friend Function GetReadSecurity(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String) As ClassSecurity

        Dim isInvalidUserID As Boolean = False
        If SecUserName = "" Then
            isInvalidUserID = True
        Else
            SyncLock colEncryptedPasswords
                If colEncryptedPasswords.ContainsKey(SecUserName) Then
                    If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                        ' The second form is tried only for an existing user with a direct
                        ' mismatch; SecPasswordEncrypted is ByVal, so the reassignment stays
                        ' local.
                        SecPasswordEncrypted = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            isInvalidUserID = True
                        End If
                    End If
                Else
                    isInvalidUserID = True
                End If
            End SyncLock
        End If

        Dim localClassSecurity As ClassSecurity = Nothing

        If isInvalidUserID Then
            localClassSecurity = localDefaultSecurity
        Else
            SyncLock colUser
                If colUser.ContainsKey(SecUserName) Then
                    Dim LocalClassUser As ClassUser = colUser(SecUserName)
                    SyncLock colSecurity
                        If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                            localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                        End If
                    End SyncLock
                End If
            End SyncLock
        End If

        If localClassSecurity Is Nothing Then
            localClassSecurity = localDefaultSecurity
        End If

        Return localClassSecurity

    End Function

    ''' <summary>
    ''' Reports whether Default restricts reading at all; unlike CheckIfDefaultReadDisabled it
    ''' ignores EnableAll, so a Default with EnableAll and a non-empty read list still reports True.
    ''' Not Ready also gives True.
    ''' </summary>
    Friend Function ReadTagsRestricted() As Boolean

        If Not Ready() Then Return True

        Return localDefaultSecurity.ReadTagsDisableAll OrElse localDefaultSecurity.ReadTagsDisableListCount >= 1

    End Function

    ''' <summary>
    ''' Returns Default when it allows everything or when localMasterOverride is set, otherwise the
    ''' authenticated user's group, with Default as the fallback for a bad credential, unknown user
    ''' or missing group. Only an exact credential match counts here. An exception returns Nothing,
    ''' the one path that does.
    ''' </summary>
    Friend Function GetSecurityGroupForUser(ByVal SecUserName As String, _
                                            ByVal SecPasswordEncrypted As String, _
                                            ByVal localMasterOverride As Boolean) As ClassSecurity

        Try
            If localDefaultSecurity.EnableAll Then
                Return localDefaultSecurity
            ElseIf localMasterOverride Then
                Return localDefaultSecurity
            End If

            Dim isInvalidUserID As Boolean = False
            If SecUserName = "" Then
                isInvalidUserID = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            isInvalidUserID = True
                        End If
                    Else
                        isInvalidUserID = True
                    End If
                End SyncLock
            End If
            Dim localClassSecurity As ClassSecurity = Nothing

            If isInvalidUserID Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                localClassSecurity = localDefaultSecurity
            End If
            Return localClassSecurity

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: GetSecurityGroupForUser: Main Exception: " & Ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Vets a REST tag write. When Default allows everything, localMasterOverride is set, or
    ''' Default restricts no writes, the write is bypassed: the arrays are untouched, a REST
    ''' transaction can be logged, and recorded write-denial errors for these tags are cleared.
    ''' Otherwise the user's group is resolved as in GetReadSecurity, accepting either credential
    ''' form, and its CheckWriteTags receives the ByRef Tags and Values along with a complaint
    ''' string explaining any fallback to Default. Ready is not consulted. Exceptions are logged and
    ''' leave the arrays as they stood at that moment.
    ''' </summary>
    Friend Sub CheckWriteTags(ByVal SecUserName As String, _
                              ByVal SecPasswordEncrypted As String, _
                              ByVal RESTLogString As String, _
                              ByRef Tags() As String, _
                              ByRef Values() As Object, _
                              ByVal localMasterOverride As Boolean)
        Try
            Dim isBypassed As Boolean = False
            Dim userIDComplaint As String = ""

            If localDefaultSecurity.EnableAll Then
                isBypassed = True
            ElseIf localMasterOverride Then
                isBypassed = True
            Else
                If Not localDefaultSecurity.WriteTagsDisableAll AndAlso
                        localDefaultSecurity.WriteTagsDisableListCount < 1 Then
                    isBypassed = True
                End If
            End If

            If isBypassed Then
                ' RESTLogString is ByVal, so prefixing it only changes the copy sent to
                ' LogTransaction.
                If OASLogs.m_LogTransactionsRESTAPI AndAlso RESTLogString <> "" Then
                    RESTLogString = "REST API taglists/set:" & ControlChars.NewLine &
                                    " All tags allowed to write" & ControlChars.NewLine &
                                    RESTLogString
                    OASLogs.LogTransaction(RESTLogString)
                End If
                ' SystemErrorsSecurityWriteTags is shared state in OASSecurity keyed by tag name;
                ' each tag found is removed and a "Write Allowed" system error is logged, so an
                ' earlier denial for that tag shows as cleared once a write passes.
                SyncLock OASSecurity.SystemErrorsSecurityWriteTags
                    ' The Count test skips the loop when no denials are recorded; empty tag names
                    ' are ignored.
                    If OASSecurity.SystemErrorsSecurityWriteTags.Count > 0 Then
                        Dim LocalTag As String
                        For Each LocalTag In Tags
                            If LocalTag <> "" Then
                                If OASSecurity.SystemErrorsSecurityWriteTags.ContainsKey(LocalTag) Then
                                    OASSecurity.SystemErrorsSecurityWriteTags.Remove(LocalTag)
                                    OASLogs.LogSystemError(0, False, "Security", "Write", LocalTag, 1, "Write Allowed", False, False, "")
                                End If
                            End If
                        Next
                    End If
                End SyncLock
                Exit Sub
            End If


            Dim invalidUser As Boolean = False

            If SecUserName = "" Then
                userIDComplaint = " Username is blank"
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            ' A second attempt with the ComputeABAsString form of the presented
                            ' value, as in GetReadSecurity.
                            SecPasswordEncrypted = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                            If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                                userIDComplaint = " Using Default Group due to Invalid Password"
                                invalidUser = True
                            End If
                        End If
                    Else
                        userIDComplaint = " Using Default Group due to User Not Found"
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                ' Reached only with a valid credential whose user is missing from colUser or whose
                ' group is missing from colSecurity, because an invalid credential already chose
                ' Default; the message replaces the empty complaint.
                userIDComplaint = " Using Default Group due to Security Group Defined to User Not Found"
                localClassSecurity = localDefaultSecurity
            End If

            ' Tags and Values are passed ByRef, so the group's check can change the caller's
            ' arrays.
            localClassSecurity.CheckWriteTags(SecUserName, userIDComplaint, RESTLogString, Tags, Values)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckWriteTags: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as CheckWriteTags for writes that carry OPCUAWriteDatas, without REST logging;
    ''' only an exact credential match counts here, with no second ComputeABAsString attempt.
    ''' OPCUAWriteDatas is passed ByRef to the group's check along with Tags and Values.
    ''' </summary>
    Friend Sub CheckWriteTagsWithGuids(ByVal SecUserName As String, _
                                       ByVal SecPasswordEncrypted As String, _
                                       ByRef Tags() As String, _
                                       ByRef Values() As Object, _
                                       ByRef OPCUAWriteDatas() As ClassOPCUAWriteData, _
                                       ByVal localMasterOverride As Boolean)
        Try
            Dim isBypassed As Boolean = False
            Dim userIDComplaint As String = ""

            If localDefaultSecurity.EnableAll Then
                isBypassed = True
            ElseIf localMasterOverride Then
                isBypassed = True
            Else
                If Not localDefaultSecurity.WriteTagsDisableAll AndAlso
                         localDefaultSecurity.WriteTagsDisableListCount < 1 Then
                    isBypassed = True
                End If
            End If
            If isBypassed Then
                SyncLock OASSecurity.SystemErrorsSecurityWriteTags
                    If OASSecurity.SystemErrorsSecurityWriteTags.Count > 0 Then
                        Dim LocalTag As String
                        For Each LocalTag In Tags
                            If LocalTag <> "" Then
                                If OASSecurity.SystemErrorsSecurityWriteTags.ContainsKey(LocalTag) Then
                                    OASSecurity.SystemErrorsSecurityWriteTags.Remove(LocalTag)
                                    OASLogs.LogSystemError(0, False, "Security", "Write", LocalTag, 1, "Write Allowed", False, False, "")
                                End If
                            End If
                        Next
                    End If
                End SyncLock
                Exit Sub
            End If

            Dim invalidUser As Boolean = False


            If SecUserName = "" Then
                userIDComplaint = " Username is blank"
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            userIDComplaint = " Using Default Group due to Invalid Password"
                            invalidUser = True
                        End If
                    Else
                        userIDComplaint = " Using Default Group due to User Not Found"
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                userIDComplaint = " Using Default Group due to Security Group Defined to User Not Found"
                localClassSecurity = localDefaultSecurity
            End If

            localClassSecurity.CheckWriteTagsWithGuids(SecUserName, userIDComplaint, Tags, Values, OPCUAWriteDatas)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckWriteTagsWithGuids: Main Exception: " & Ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same flow for writes whose results are tracked by writeTagsGuid, but with no master override
    ''' parameter, so only Default's EnableAll or an unrestricted Default bypasses. IndexesToWrite
    ''' is ByRef and is left as given on the bypass path.
    ''' </summary>
    Friend Sub CheckWriteTagsWithResults(ByVal SecUserName As String, _
                                         ByVal SecPasswordEncrypted As String, _
                                         ByRef Tags() As String, _
                                         ByRef Values() As Object, _
                                         ByRef IndexesToWrite() As Integer, _
                                         ByVal writeTagsGuid As String)
        Try
            Dim isBypassed As Boolean = False
            Dim userIDComplaint As String = ""

            If localDefaultSecurity.EnableAll Then
                isBypassed = True
            Else
                If Not localDefaultSecurity.WriteTagsDisableAll AndAlso
                         localDefaultSecurity.WriteTagsDisableListCount < 1 Then
                    isBypassed = True
                End If
            End If
            If isBypassed Then
                SyncLock OASSecurity.SystemErrorsSecurityWriteTags
                    If OASSecurity.SystemErrorsSecurityWriteTags.Count > 0 Then
                        Dim LocalTag As String
                        For Each LocalTag In Tags
                            If LocalTag <> "" Then
                                If OASSecurity.SystemErrorsSecurityWriteTags.ContainsKey(LocalTag) Then
                                    OASSecurity.SystemErrorsSecurityWriteTags.Remove(LocalTag)
                                    OASLogs.LogSystemError(0, False, "Security", "Write", LocalTag, 1, "Write Allowed", False, False, "")
                                End If
                            End If
                        Next
                    End If
                End SyncLock
                Exit Sub
            End If

            Dim invalidUser As Boolean = False


            If SecUserName = "" Then
                userIDComplaint = " Username is blank"
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            userIDComplaint = " Using Default Group due to Invalid Password"
                            invalidUser = True
                        End If
                    Else
                        userIDComplaint = " Using Default Group due to User Not Found"
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                userIDComplaint = " Using Default Group due to Security Group Defined to User Not Found"
                localClassSecurity = localDefaultSecurity
            End If

            localClassSecurity.CheckWriteTagsWithResults(SecUserName, userIDComplaint, Tags, Values, IndexesToWrite, writeTagsGuid)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckWriteTagsWithResults: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Like CheckWriteTagsWithResults with time stamps, but no complaint string or user name is
    ''' passed on; the group's method gets Tags, Values, TimeStamps, IndexesToWrite and
    ''' writeTagsGuid.
    ''' </summary>
    Friend Sub CheckWriteTagsWithResultsWithTimeStamps(ByVal SecUserName As String, _
                                         ByVal SecPasswordEncrypted As String, _
                                         ByRef Tags() As String, _
                                         ByRef Values() As Object, _
                                         ByRef TimeStamps() As Date, _
                                         ByRef IndexesToWrite() As Integer, _
                                         ByVal writeTagsGuid As String)
        Try
            Dim isBypassed As Boolean = False

            If localDefaultSecurity.EnableAll Then
                isBypassed = True
            End If

            ' This test runs even when EnableAll already set isBypassed; either condition alone
            ' bypasses.
            If Not localDefaultSecurity.WriteTagsDisableAll AndAlso _
                        localDefaultSecurity.WriteTagsDisableListCount < 1 Then
                isBypassed = True
            End If

            If isBypassed Then
                SyncLock OASSecurity.SystemErrorsSecurityWriteTags
                    If OASSecurity.SystemErrorsSecurityWriteTags.Count > 0 Then
                        Dim LocalTag As String
                        For Each LocalTag In Tags
                            If LocalTag <> "" Then
                                If OASSecurity.SystemErrorsSecurityWriteTags.ContainsKey(LocalTag) Then
                                    OASSecurity.SystemErrorsSecurityWriteTags.Remove(LocalTag)
                                    OASLogs.LogSystemError(0, False, "Security", "Write", LocalTag, 1, "Write Allowed", False, False, "")
                                End If
                            End If
                        Next
                    End If
                End SyncLock
                Exit Sub
            End If

            Dim invalidUser As Boolean = False

            If SecUserName = "" Then
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            invalidUser = True
                        End If
                    Else
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                localClassSecurity = localDefaultSecurity
            End If

            localClassSecurity.CheckWriteTagsWithResultsWithTimeStamps(Tags, Values, TimeStamps, IndexesToWrite, writeTagsGuid)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckWriteTagsWithResultsWithTimeStamps: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Vets time-stamped writes. Unlike the REST variants, both bypasses also require Ready, and
    ''' the bypass clears no recorded write-denial errors. When not Ready the credential path still
    ''' runs and delegates to the resolved group, or to Default.
    ''' </summary>
    Friend Sub CheckWriteTagsWithTimeStamps(ByVal SecUserName As String, _
                                            ByVal SecPasswordEncrypted As String, _
                                            ByRef Tags() As String, _
                                            ByRef Values() As Object, _
                                            ByRef TimeStamps() As Date)
        Try
            Dim localReady As Boolean = Ready()
            If localDefaultSecurity.EnableAll And localReady Then
                Exit Sub
            End If

            If Not localDefaultSecurity.WriteTagsDisableAll AndAlso _
                        localDefaultSecurity.WriteTagsDisableListCount < 1 And localReady Then
                Exit Sub
            End If

            Dim invalidUser As Boolean = False

            If SecUserName = "" Then
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            invalidUser = True
                        End If
                    Else
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                localClassSecurity = localDefaultSecurity
            End If

            localClassSecurity.CheckWriteTagsWithTimeStamps(Tags, Values, TimeStamps)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckWriteTagsWithTimeStamps: Main Exception: " & Ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Same as CheckWriteTagsWithTimeStamps with the time stamps given as strings in
    ''' TimeStampValues.
    ''' </summary>
    Friend Sub CheckWriteTagsWithTimeStampValues(ByVal SecUserName As String, _
                                            ByVal SecPasswordEncrypted As String, _
                                            ByRef Tags() As String, _
                                            ByRef Values() As Object, _
                                            ByRef TimeStampValues() As String)
        Try
            Dim localReady As Boolean = Ready()
            If localDefaultSecurity.EnableAll And localReady Then
                Exit Sub
            End If

            If Not localDefaultSecurity.WriteTagsDisableAll AndAlso _
                        localDefaultSecurity.WriteTagsDisableListCount < 1 And localReady Then
                Exit Sub
            End If

            Dim invalidUser As Boolean = False

            If SecUserName = "" Then
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            invalidUser = True
                        End If
                    Else
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                localClassSecurity = localDefaultSecurity
            End If

            localClassSecurity.CheckWriteTagsWithTimeStampValues(Tags, Values, TimeStampValues)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckWriteTagsWithTimeStampValues: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same Ready-gated flow for writes that may carry time stamps and alarm event data; all eight
    ''' arrays are ByRef and are handed together to the group's CheckWriteTagsWithEventData.
    ''' </summary>
    Friend Sub CheckWriteTagsWithEventData(ByVal SecUserName As String, _
                                            ByVal SecPasswordEncrypted As String, _
                                            ByRef Tags() As String, _
                                            ByRef Values() As Object, _
                                            ByRef IncludeTimeStamps() As Boolean, _
                                            ByRef TimeStampValues() As String, _
                                            ByRef IncludeEventData() As Boolean, _
                                            ByRef EventDescriptions() As String, _
                                            ByRef EventPriorities() As Integer, _
                                            ByRef EventGroups() As String)
        Try
            Dim localReady As Boolean = Ready()
            If localDefaultSecurity.EnableAll And localReady Then
                Exit Sub
            End If

            If Not localDefaultSecurity.WriteTagsDisableAll AndAlso _
                        localDefaultSecurity.WriteTagsDisableListCount < 1 And localReady Then
                Exit Sub
            End If

            Dim invalidUser As Boolean = False

            If SecUserName = "" Then
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            invalidUser = True
                        End If
                    Else
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                localClassSecurity = localDefaultSecurity
            End If

            localClassSecurity.CheckWriteTagsWithEventData(Tags, Values, IncludeTimeStamps, TimeStampValues, IncludeEventData, EventDescriptions, EventPriorities, EventGroups)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckWriteTagsWithEventData: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the tags allowed for real-time trending. The bypass needs Ready plus either Default
    ''' allowing everything or Default having neither a real-time trend restriction nor a read
    ''' restriction; otherwise the resolved group's CheckTrendRealTimeTags filters. Example: Default
    ''' blocks no trends but has one read-disabled tag, so the group path runs. An exception returns
    ''' an empty array.
    ''' </summary>
    Friend Function CheckTrendPoints(ByVal SecUserName As String,
                                     ByVal SecPasswordEncrypted As String,
                                     ByVal Tags() As String) As String()
        Try
            Dim localReady As Boolean = Ready()
            If localDefaultSecurity.EnableAll And localReady Then
                Return Tags
            End If

            If Not localDefaultSecurity.TrendRealTimeDisableAll AndAlso
                                localDefaultSecurity.TrendRealTimeDisableListCount < 1 AndAlso
                        Not localDefaultSecurity.ReadTagsDisableAll AndAlso
                        localDefaultSecurity.ReadTagsDisableListCount < 1 And localReady Then
                Return Tags
            End If

            Dim invalidUser As Boolean = False

            If SecUserName = "" Then
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            invalidUser = True
                        End If
                    Else
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                localClassSecurity = localDefaultSecurity
            End If

            Return localClassSecurity.CheckTrendRealTimeTags(Tags)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckTrendPoints: Main Exception: " & Ex.Message)
            Return New String() {}
        End Try
    End Function

    ''' <summary>
    ''' Same pattern for trend history; the three arrays are ByRef and may be changed by the group's
    ''' CheckTrendHistoryTags. Only Default's history settings decide the bypass, not its read
    ''' settings.
    ''' </summary>
    Friend Sub CheckTrendHistoryTags(ByVal SecUserName As String, _
                                     ByVal SecPasswordEncrypted As String, _
                                     ByRef HistoryTags() As String, _
                                     ByRef FullTagPaths() As String, _
                                     ByRef StatProcessing() As Integer)
        Try
            Dim localReady As Boolean = Ready()
            If localDefaultSecurity.EnableAll And localReady Then
                Exit Sub
            End If

            If Not localDefaultSecurity.TrendHistoryDisableAll AndAlso _
                        localDefaultSecurity.TrendHistoryDisableListCount < 1 And localReady Then
                Exit Sub
            End If


            Dim invalidUser As Boolean = False

            If SecUserName = "" Then
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            invalidUser = True
                        End If
                    Else
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                localClassSecurity = localDefaultSecurity
            End If

            localClassSecurity.CheckTrendHistoryTags(HistoryTags, FullTagPaths, StatProcessing)

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckTrendHistoryTags: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' SetMasterOverride skips everything and leaves the filter as given. Otherwise the bypass
    ''' needs Ready and a Default that blocks no alarm groups and whose priority window contains the
    ''' requested one; AlarmGroups, MinPriority and MaxPriority are ByRef, so the group's check can
    ''' change the caller's filter. Example: with a Default window of 0 to 1000, a request of 100 to
    ''' 500 bypasses, while 0 to 2000 goes to the resolved group.
    ''' </summary>
    Friend Sub CheckRefreshAlarmDataWithFilter(ByVal SecUserName As String, _
                                               ByVal SecPasswordEncrypted As String, _
                                               ByRef AlarmGroups() As String, _
                                               ByRef MinPriority As Integer, _
                                               ByRef MaxPriority As Integer, ByVal SetMasterOverride As Boolean)
        If Not SetMasterOverride Then
            Try
                Dim localReady As Boolean = Ready()
                If localDefaultSecurity.EnableAll And localReady Then
                    Exit Sub
                End If

                If Not localDefaultSecurity.AlarmRealTimeGroupsDisableAll AndAlso _
                            localDefaultSecurity.AlarmRealTimeGroupsDisableListCount < 1 AndAlso _
                            MinPriority >= localDefaultSecurity.AlarmRealTimeMinPriority AndAlso _
                            MaxPriority <= localDefaultSecurity.AlarmRealTimeMaxPriority And _
                            localReady Then
                    Exit Sub
                End If

                Dim invalidUser As Boolean = False

                If SecUserName = "" Then
                    invalidUser = True
                Else
                    SyncLock colEncryptedPasswords
                        If colEncryptedPasswords.ContainsKey(SecUserName) Then
                            If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                                invalidUser = True
                            End If
                        Else
                            invalidUser = True
                        End If
                    End SyncLock
                End If

                Dim localClassSecurity As ClassSecurity = Nothing

                If invalidUser Then
                    localClassSecurity = localDefaultSecurity
                Else
                    SyncLock colUser
                        If colUser.ContainsKey(SecUserName) Then
                            Dim LocalClassUser As ClassUser = colUser(SecUserName)
                            SyncLock colSecurity
                                If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                    localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                                End If
                            End SyncLock
                        End If
                    End SyncLock
                End If

                If localClassSecurity Is Nothing Then
                    localClassSecurity = localDefaultSecurity
                End If

                localClassSecurity.CheckRefreshAlarmDataWithFilter(AlarmGroups, MinPriority, MaxPriority)

            Catch Ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckRefreshAlarmDataWithFilter: Main Exception: " & Ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' True when Default allows everything with Ready, or when the resolved group allows everything
    ''' with Ready; any narrower group gives False. Example: a valid user in the Admin group, which
    ''' CheckIfSet forces to EnableAll, gets True once Ready. Unlike the filter method there is no
    ''' bypass for a partly restricted Default.
    ''' </summary>
    Friend Function CheckOldRefreshAlarmData(ByVal SecUserName As String, _
                                              ByVal SecPasswordEncrypted As String) As Boolean
        Try
            Dim localReady As Boolean = Ready()
            If localDefaultSecurity.EnableAll And localReady Then
                Return True
            End If

            Dim invalidUser As Boolean = False

            If SecUserName = "" Then
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            invalidUser = True
                        End If
                    Else
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                localClassSecurity = localDefaultSecurity
            End If

            ' The resolved group must itself allow everything; its specific alarm settings are not
            ' consulted here.
            If localClassSecurity.EnableAll And localReady Then Return True

            Return False

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckOldRefreshAlarmData: Main Exception: " & Ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when Default allows everything or blocks no alarm groups, in both cases with Ready;
    ''' otherwise the resolved group's CheckGetAllAlarms decides. An exception gives False.
    ''' </summary>
    Friend Function CheckGetAllAlarms(ByVal SecUserName As String, _
                                      ByVal SecPasswordEncrypted As String) As Boolean
        Try
            Dim localReady As Boolean = Ready()
            If localDefaultSecurity.EnableAll And localReady Then
                Return True
            End If

            If Not localDefaultSecurity.AlarmRealTimeGroupsDisableAll AndAlso _
                            localDefaultSecurity.AlarmRealTimeGroupsDisableListCount < 1 And localReady Then
                Return True
            End If

            Dim invalidUser As Boolean = False

            If SecUserName = "" Then
                invalidUser = True
            Else
                SyncLock colEncryptedPasswords
                    If colEncryptedPasswords.ContainsKey(SecUserName) Then
                        If CStr(colEncryptedPasswords(SecUserName)) <> SecPasswordEncrypted Then
                            invalidUser = True
                        End If
                    Else
                        invalidUser = True
                    End If
                End SyncLock
            End If

            Dim localClassSecurity As ClassSecurity = Nothing

            If invalidUser Then
                localClassSecurity = localDefaultSecurity
            Else
                SyncLock colUser
                    If colUser.ContainsKey(SecUserName) Then
                        Dim LocalClassUser As ClassUser = colUser(SecUserName)
                        SyncLock colSecurity
                            If colSecurity.ContainsKey(LocalClassUser.SecurityGroup) Then
                                localClassSecurity = colSecurity(LocalClassUser.SecurityGroup)
                            End If
                        End SyncLock
                    End If
                End SyncLock
            End If

            If localClassSecurity Is Nothing Then
                localClassSecurity = localDefaultSecurity
            End If

            Return localClassSecurity.CheckGetAllAlarms

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: CheckGetAllAlarms: Main Exception: " & Ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the caller's ClassSecurity object itself, keyed by its GroupName, and returns a
    ''' one-element "Success" or a two-element "Error" plus message. A blank name, "Default" and an
    ''' existing name are refused, so "Admin" is refused by the existence test while it is present.
    ''' </summary>
    Public Function AddSecurity(ByRef localSecurity As ClassSecurity) As String()
        Dim localReturn(1) As String
        Try
            If localSecurity.GroupName = "" Then
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: AddSecurity: GroupName is blank")
                localReturn(0) = "Error"
                localReturn(1) = "Group Name for Adding Security is Blank"

                Return localReturn
            End If

            If localSecurity.GroupName = "Default" Then
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: AddSecurity: GroupName cannot be Default")
                localReturn(0) = "Error"
                localReturn(1) = "Group Name for Adding Security cannot be Default"

                Return localReturn
            End If

            SyncLock colSecurity
                Try
                    If Not colSecurity.ContainsKey(localSecurity.GroupName) Then
                        colSecurity.Add(localSecurity.GroupName, localSecurity)
                        ' Readers of access rules are notified only when the table actually
                        ' changed.
                        OASSecurity.ReadAccessChanged()
                    Else
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: AddSecurity: GroupName Already Exists: Name: " & localSecurity.GroupName)
                        localReturn(0) = "Error"
                        localReturn(1) = "Security Group " & localSecurity.GroupName & " Already Exists"

                        Return localReturn
                    End If

                Catch Ex As Exception
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: AddSecurity: Name: " & localSecurity.GroupName & " Exception: " & Ex.Message)
                    localReturn(0) = "Error"
                    localReturn(1) = "Error Adding Security Group Exception: " & Ex.Message

                    Return localReturn
                End Try
            End SyncLock

            ' ReDim without Preserve makes a new one-element array, the success shape these
            ' methods return.
            ReDim localReturn(0)
            localReturn(0) = "Success"
            Return localReturn

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: AddSecurity: Main Exception: " & Ex.Message)

            localReturn(0) = "Error"
            localReturn(1) = "Error Adding Security Group Exception: " & Ex.Message
            Return localReturn
        End Try
    End Function

    ''' <summary>
    ''' Creates the user if missing, assigns it to the Admin group, then stores the typed Password
    ''' through SetPassword's Legacy conversion. The user lock is released before SetPassword takes
    ''' the credential locks. No ValidateID check is applied to the name here.
    ''' </summary>
    Friend Sub SetAdminUser(UserName As String, Password As String)

        SyncLock colUser
            Dim LocalClassUser As ClassUser
            If colUser.ContainsKey(UserName) Then
                LocalClassUser = colUser(UserName)
            Else
                LocalClassUser = New ClassUser(UserName)
                colUser.Add(UserName, LocalClassUser)
            End If
            LocalClassUser.SecurityGroup = "Admin"
        End SyncLock
        SetPassword(UserName, Password, True)
    End Sub

    ''' <summary>
    ''' Adds the caller's ClassUser object itself after OASSecurity.ValidateID returns "Success" for
    ''' the name; any other return is passed back as the error message. No credential is created, so
    ''' the new user fails credential checks until SetPassword runs.
    ''' </summary>
    Public Function AddUser(ByRef localUser As ClassUser) As String()
        Dim localReturn(1) As String
        Try
            If localUser.UserName = "" Then
                localReturn(0) = "Error"
                localReturn(1) = "User Name for Adding Security is Blank"

                Return localReturn
            End If
            Dim isValidUserName As String = OASSecurity.ValidateID(localUser.UserName, "Username")
            If isValidUserName <> "Success" Then
                localReturn(0) = "Error"
                localReturn(1) = isValidUserName

                Return localReturn
            End If

            SyncLock colUser
                Try
                    If Not colUser.ContainsKey(localUser.UserName) Then
                        colUser.Add(localUser.UserName, localUser)
                        OASSecurity.ReadAccessChanged()
                    Else
                        localReturn(0) = "Error"
                        localReturn(1) = "Security User " & localUser.UserName & " Already Exists"

                        Return localReturn
                    End If

                Catch Ex As Exception
                    localReturn(0) = "Error"
                    localReturn(1) = "Error Adding Security User Exception: " & Ex.Message

                    Return localReturn
                End Try
            End SyncLock

            ReDim localReturn(0)
            localReturn(0) = "Success"
            Return localReturn

        Catch Ex As Exception
            localReturn(0) = "Error"
            localReturn(1) = "Error Adding Security User Exception: " & Ex.Message
            Return localReturn
        End Try
    End Function

    ''' <summary>
    ''' Stores a credential for UserName and refills ABList. With Legacy True, Password is a typed
    ''' password: it is encrypted with ClassSecEncrypt under PasswordEncryptionKey, then passed
    ''' through ComputeABAsString with the user name, giving the form the checks compare against.
    ''' With Legacy False, Password is stored as given and must already be in that form. An existing
    ''' entry is overwritten, and exceptions are only logged.
    ''' </summary>
    Friend Sub SetPassword(UserName As String, Password As String, Legacy As Boolean)
        Try
            ' Or evaluates both sides, and a Nothing argument also equals "" in VB, so blank or
            ' missing input is ignored silently.
            If UserName = "" Or Password = "" Then Exit Sub

            If Legacy Then
                Dim localSecEncrypt As New ClassSecEncrypt(PasswordEncryptionKey)
                Password = localSecEncrypt.EncryptData(Password)
                Password = BrilaRel.ABFunctions.ComputeABAsString(UserName, Password)
            End If

            SyncLock colEncryptedPasswords
                If colEncryptedPasswords.ContainsKey(UserName) Then
                    colEncryptedPasswords(UserName) = Password
                Else
                    colEncryptedPasswords.Add(UserName, Password)
                End If
                ' The whole reverse map is refilled rather than patched, so an overwritten user's
                ' old credential key disappears from it.
                SyncLock ABList
                    ABList.Clear()
                    Dim localUserName As String
                    Dim localPasswordEncrypted As String
                    For Each LocalKV As KeyValuePair(Of String, Object) In colEncryptedPasswords
                        localUserName = LocalKV.Key.ToString
                        localPasswordEncrypted = LocalKV.Value.ToString
                        ABList.Add(localPasswordEncrypted, New ABHashed(localUserName, localPasswordEncrypted))
                    Next
                End SyncLock
            End SyncLock
            ' The ID is renewed and readers notified only after both locks are released.
            ABListID = Guid.NewGuid.ToString
            OASSecurity.ReadAccessChanged()

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: SetPassword: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the user whose stored credential, passed through ComputeABAsString with ABSeed first
    ''' and the credential second, equals HashText, returning ABHashed(user, stored credential), or
    ''' ABHashed("", "") for a blank HashText or no match. The seeded map is built fresh on each
    ''' call and not kept, so cost grows with the number of users; two users whose seeded values
    ''' coincide make Add throw out of this method, which has no Try.
    ''' </summary>
    Friend Function GetABWithSeed(HashText As String, ABSeed As String) As ABHashed
        If HashText = "" Then Return New ABHashed("", "")

        Dim ABSeedList As New Dictionary(Of String, Object)
        SyncLock colEncryptedPasswords
            Dim localPasswordEncrypted As String
            Dim localPasswordEncryptedWithSeed As String
            Dim localUserName As String
            For Each LocalKV As KeyValuePair(Of String, Object) In colEncryptedPasswords
                localPasswordEncrypted = LocalKV.Value.ToString
                localUserName = LocalKV.Key.ToString
                localPasswordEncryptedWithSeed = BrilaRel.ABFunctions.ComputeABAsString(ABSeed, localPasswordEncrypted)
                ABSeedList.Add(localPasswordEncryptedWithSeed, New ABHashed(localUserName, localPasswordEncrypted))
            Next
        End SyncLock

        If ABSeedList.ContainsKey(HashText) Then
            Return ABSeedList(HashText)
        Else
            Return New ABHashed("", "")
        End If

    End Function

    ''' <summary>
    ''' Looks HashText up in ABList directly and returns the matching ABHashed or ABHashed("", "").
    ''' A miss calls AuditContext.MarkCredentialDecodeFailed, which CheckIfUserExists later reads
    ''' when it receives a blank user name; the Try keeps an audit failure from affecting the
    ''' lookup. A blank HashText returns early and marks nothing.
    ''' </summary>
    Friend Function GetAB(HashText As String) As ABHashed
        If HashText = "" Then Return New ABHashed("", "")
        SyncLock ABList
            If ABList.ContainsKey(HashText) Then
                Return ABList(HashText)
            Else
                Try
                    OASConfig.AuditContext.MarkCredentialDecodeFailed()
                Catch
                End Try

                Return New ABHashed("", "")
            End If
        End SyncLock

    End Function

    ''' <summary>
    ''' Removes one group after refusing a blank name, "Default", a group any user still holds
    ''' (through CheckToRemoveGroup), a missing group, or a removal from a table of two or fewer
    ''' groups. Example: with Default, Admin and Ops, Ops can go if no user holds it; with only
    ''' Default and Admin, Admin is refused. CheckToRemoveGroup runs before colSecurity is locked.
    ''' </summary>
    Public Function RemoveSecurity(ByVal GroupName As String) As String()
        Dim localReturn(1) As String
        Try
            If GroupName = "" Then
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveSecurity: GroupName is blank")
                localReturn(0) = "Error"
                localReturn(1) = "Cannot Remove Security, GroupName is Blank."

                Return localReturn
            End If

            If GroupName = "Default" Then
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveSecurity: GroupName was Default")
                localReturn(0) = "Error"
                localReturn(1) = "Cannot Remove Default Security."

                Return localReturn
            End If

            Dim localCheckToRemove As String = CheckToRemoveGroup(GroupName)
            If localCheckToRemove <> "Success" Then
                localReturn(0) = "Error"
                localReturn(1) = "Security group not removed." & ControlChars.NewLine &
                                 localCheckToRemove
                Return localReturn
            End If

            SyncLock colSecurity
                Try
                    If Not colSecurity.ContainsKey(GroupName) Then
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveSecurity: Security Group Does not Exist: " & GroupName)
                        localReturn(0) = "Error"
                        localReturn(1) = "Cannot Remove Security, Group " & GroupName & " does not exist"

                        Return localReturn
                    Else
                        If colSecurity.Count > 2 Then   ' Default and Admin are always defined
                            colSecurity.Remove(GroupName)
                            OASSecurity.ReadAccessChanged()
                        Else
                            localReturn(0) = "Error"
                            localReturn(1) = "Security group not removed, there should be at least one security group for admin access."

                            Return localReturn
                        End If
                    End If

                Catch Ex As Exception
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveSecurity: GroupName: " & GroupName & " Exception: " & Ex.Message)
                    localReturn(0) = "Error"
                    localReturn(1) = "Cannot Remove Security, Group " & GroupName & " Exception: " & Ex.Message

                    Return localReturn
                End Try
            End SyncLock

            ReDim localReturn(0)
            localReturn(0) = "Success"
            Return localReturn

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveSecurity: Main Exception: " & Ex.Message)

            localReturn(0) = "Error"
            localReturn(1) = "Cannot Remove Security, Group " & GroupName & " Exception: " & Ex.Message
            Return localReturn
        End Try
    End Function

    ''' <summary>
    ''' Removes a user together with its stored credential and its ABList entry.
    ''' CheckForUserAndGroup first requires another user with an existing group to remain, so
    ''' removing the only user is refused. The reverse map is refilled from what remains and
    ''' ABListID renewed.
    ''' </summary>
    Public Function RemoveUser(ByVal UserName As String) As String()
        Dim localReturn(1) As String
        Try
            If UserName = "" Then
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveUser: UserName is blank")
                localReturn(0) = "Error"
                localReturn(1) = "Cannot Remove User, UserName is Blank."

                Return localReturn
            End If

            If Not CheckForUserAndGroup(UserName, "") Then
                localReturn(0) = "Error"
                localReturn(1) = "User not removed, there should be at least one user defined to a security group."

                Return localReturn
            End If

            SyncLock colUser
                Try
                    If Not colUser.ContainsKey(UserName) Then
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveUser: Security User Does not Exists: " & UserName)
                        localReturn(0) = "Error"
                        localReturn(1) = "Cannot Remove Security, User " & UserName & " does not exist"

                        Return localReturn
                    Else
                        colUser.Remove(UserName)
                        SyncLock colEncryptedPasswords
                            If colEncryptedPasswords.ContainsKey(UserName) Then
                                colEncryptedPasswords.Remove(UserName)
                            End If
                            SyncLock ABList
                                Dim localUserName As String
                                Dim localPasswordEncrypted As String
                                ABList.Clear()
                                For Each LocalKV As KeyValuePair(Of String, Object) In colEncryptedPasswords
                                    localUserName = LocalKV.Key.ToString
                                    localPasswordEncrypted = LocalKV.Value.ToString
                                    ABList.Add(localPasswordEncrypted, New ABHashed(localUserName, localPasswordEncrypted))
                                Next
                            End SyncLock
                        End SyncLock
                        ABListID = Guid.NewGuid.ToString
                        OASSecurity.ReadAccessChanged()
                    End If

                Catch Ex As Exception
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveUser: UserName: " & UserName & " Exception: " & Ex.Message)
                    localReturn(0) = "Error"
                    localReturn(1) = "Cannot Remove Security, User " & UserName & " Exception: " & Ex.Message

                    Return localReturn
                End Try
            End SyncLock

            ReDim localReturn(0)
            localReturn(0) = "Success"
            Return localReturn

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveUser: Main Exception: " & Ex.Message)

            localReturn(0) = "Error"
            localReturn(1) = "Cannot Remove Security, User " & UserName & " Exception: " & Ex.Message
            Return localReturn
        End Try

    End Function


    ''' <summary>
    ''' Renames a group by moving the same ClassSecurity object to NewGroupName and updating its
    ''' GroupName. It does nothing when either name is "Default", the old name is missing or the new
    ''' name is taken. No ClassUser.SecurityGroup is changed here, so a user still holding the old
    ''' name resolves to no group and the checks fall back to Default for that user.
    ''' </summary>
    Public Sub ChangeGroupName(ByVal OldGroupName As String, _
                               ByVal NewGroupName As String)
        Try
            If OldGroupName = "Default" Then Exit Sub
            If NewGroupName = "Default" Then Exit Sub

            SyncLock colSecurity
                If Not colSecurity.ContainsKey(OldGroupName) Then Exit Sub
                If colSecurity.ContainsKey(NewGroupName) Then Exit Sub
                Dim localClassSecurity As ClassSecurity = CType(colSecurity(OldGroupName), ClassSecurity)
                ' GroupName is set before rekeying so the stored object and its key agree once Add
                ' succeeds; the empty Catch blocks swallow a failure of either step.
                localClassSecurity.GroupName = NewGroupName
                Try
                    colSecurity.Remove(OldGroupName)
                Catch Ex As Exception
                End Try
                Try
                    colSecurity.Add(NewGroupName, localClassSecurity)
                Catch Ex As Exception
                End Try
            End SyncLock
            OASSecurity.ReadAccessChanged()
        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: ChangeGroupName: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Renames a user by moving the same ClassUser object and the stored credential to NewUserName,
    ''' then refilling ABList. It does nothing when the old name is missing or the new one taken. If
    ''' the old name has no credential, the indexer throws, the inner Catch swallows it, ABList and
    ''' ABListID stay as they were, and the user is still re-added under the new name.
    ''' </summary>
    Public Sub ChangeUserName(ByVal OldUserName As String, _
                              ByVal NewUserName As String)
        Try
            Dim localOldUserName As ClassUser
            Dim localPassword As String

            SyncLock colUser
                If Not colUser.ContainsKey(OldUserName) Then Exit Sub
                If colUser.ContainsKey(NewUserName) Then Exit Sub
                localOldUserName = CType(colUser(OldUserName), ClassUser)

                localOldUserName.UserName = NewUserName
                Try
                    colUser.Remove(OldUserName)
                    SyncLock colEncryptedPasswords
                        localPassword = colEncryptedPasswords(OldUserName)
                        colEncryptedPasswords.Remove(OldUserName)
                        colEncryptedPasswords.Add(NewUserName, localPassword)
                        SyncLock ABList
                            Dim localUserName As String
                            Dim localPasswordEncrypted As String
                            ABList.Clear()
                            For Each LocalKV As KeyValuePair(Of String, Object) In colEncryptedPasswords
                                localUserName = LocalKV.Key.ToString
                                localPasswordEncrypted = LocalKV.Value.ToString
                                ABList.Add(localPasswordEncrypted, New ABHashed(localUserName, localPasswordEncrypted))
                            Next
                        End SyncLock
                    End SyncLock
                    ABListID = Guid.NewGuid.ToString
                Catch Ex As Exception
                End Try
                Try
                    colUser.Add(NewUserName, localOldUserName)
                Catch Ex As Exception
                End Try
            End SyncLock
            OASSecurity.ReadAccessChanged()
        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: ChangeUserName: Main Exception: " & Ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Removes several groups at once. "Default" is skipped silently; a missing name or failed
    ''' removal sets the Error result while the other names are still removed. Unlike RemoveSecurity
    ''' it consults neither CheckToRemoveGroup nor the group count. Example: {"Default", "Ops",
    ''' "Nope"} removes Ops and returns Error because Nope is absent.
    ''' </summary>
    Public Function RemoveSecurities(ByVal GroupNames() As String) As String()
        Dim localReturn(1) As String
        Try
            ' A Nothing array throws here and is reported through the outer Catch as the Error
            ' result.
            If GroupNames.GetLength(0) < 1 Then
                localReturn(0) = "Error"
                localReturn(1) = "Cannot Remove Securities, No GroupNames were Specified"

                Return localReturn
            End If

            Dim LocalName As String
            Dim LocalResult As Boolean = True

            SyncLock colSecurity
                For Each LocalName In GroupNames
                    If LocalName <> "Default" Then
                        If colSecurity.ContainsKey(LocalName) Then
                            Try
                                colSecurity.Remove(LocalName)
                            Catch Ex As Exception
                                LocalResult = False
                            End Try
                        Else
                            LocalResult = False
                        End If
                    End If
                Next
            End SyncLock

            OASSecurity.ReadAccessChanged()

            If LocalResult Then
                ReDim localReturn(0)
                localReturn(0) = "Success"

                Return localReturn
            Else
                localReturn(0) = "Error"
                localReturn(1) = "One or more of the Security Groups could not be removed."

                Return localReturn
            End If

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveSecurities: Main Exception: " & Ex.Message)

            localReturn(0) = "Error"
            localReturn(1) = "One or more of the Security Groups could not be removed."
            Return localReturn
        End Try
    End Function

    ''' <summary>
    ''' The removed users' stored passwords are removed as well, and the reverse map is rebuilt. A
    ''' Nothing array throws in GetLength and returns the Error result.
    ''' </summary>
    Public Function RemoveUsers(ByVal UserNames() As String) As String()
        Dim localReturn(1) As String
        Try
            If UserNames.GetLength(0) < 1 Then
                localReturn(0) = "Error"
                localReturn(1) = "Cannot Remove Users, No UserNames were Specified"

                Return localReturn
            End If

            Dim LocalName As String
            Dim LocalResult As Boolean = True

            SyncLock colUser
                For Each LocalName In UserNames
                    ' A name that is not present marks the result as Error but does not stop the
                    ' loop.
                    If colUser.ContainsKey(LocalName) Then
                        Try
                            colUser.Remove(LocalName)
                            SyncLock colEncryptedPasswords
                                colEncryptedPasswords.Remove(LocalName)
                            End SyncLock
                        Catch Ex As Exception
                            LocalResult = False
                        End Try
                    Else
                        LocalResult = False
                    End If
                Next
                ' The reverse map is refilled once after the loop rather than per user, while
                ' colUser is still locked.
                SyncLock colEncryptedPasswords
                    SyncLock ABList
                        ABList.Clear()
                        For Each LocalKV As KeyValuePair(Of String, Object) In colEncryptedPasswords
                            ABList.Add(LocalKV.Value.ToString, New ABHashed(LocalKV.Key.ToString, LocalKV.Value.ToString))
                        Next
                    End SyncLock
                End SyncLock
                ABListID = Guid.NewGuid.ToString
            End SyncLock

            OASSecurity.ReadAccessChanged()

            If LocalResult Then
                ReDim localReturn(0)
                localReturn(0) = "Success"

                Return localReturn
            Else
                localReturn(0) = "Error"
                localReturn(1) = "One or more of the Security Users could not be removed."

                Return localReturn
            End If

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: RemoveUsers: Main Exception: " & Ex.Message)

            localReturn(0) = "Error"
            localReturn(1) = "One or more of the Security Users could not be removed."
            Return localReturn
        End Try
    End Function

    ''' <summary>
    ''' Returns the live dictionary, not a copy; code that enumerates it should SyncLock the
    ''' returned object, which is the lock these methods use.
    ''' </summary>
    Public Function GetSecurities() As Dictionary(Of String, Object)
        Return colSecurity
    End Function

    ''' <summary>
    ''' Returns the live user dictionary under the same terms as GetSecurities.
    ''' </summary>
    Public Function GetUsers() As Dictionary(Of String, Object)
        Return colUser
    End Function

    ''' <summary>
    ''' Returns the group, or Nothing when the name is absent; TryCast also yields Nothing if the
    ''' stored value is not a ClassSecurity.
    ''' </summary>
    Public Function GetSecurity(ByVal GroupName As String) As ClassSecurity
        Dim localPointer As Object = Nothing

        SyncLock colSecurity
            colSecurity.TryGetValue(GroupName, localPointer)
        End SyncLock

        Return TryCast(localPointer, ClassSecurity)

    End Function

    ''' <summary>
    ''' The same lookup for users, returning Nothing when the name is absent.
    ''' </summary>
    Public Function GetUser(ByVal UserName As String) As ClassUser
        Dim localPointer As Object = Nothing

        SyncLock colUser
            colUser.TryGetValue(UserName, localPointer)
        End SyncLock

        Return TryCast(localPointer, ClassUser)
    End Function

    ''' <summary>
    ''' Returns "Default" first, then the other group names sorted with List.Sort's default
    ''' comparer. Example: groups Default, Ops and Admin give {"Default", "Admin", "Ops"}.
    ''' colSecurity is enumerated without its lock, and an exception during that loop is swallowed,
    ''' returning whatever names were collected.
    ''' </summary>
    Public Function GetSecurityGroupNames() As String()
        Try
            Dim LocalSecurity As ClassSecurity
            Dim LocalList As New List(Of String)

            Try
                For Each LocalSecurity In colSecurity.Values
                    If LocalSecurity.GroupName <> "Default" Then
                        LocalList.Add(LocalSecurity.GroupName)
                    End If
                Next
            Catch Ex As Exception
            End Try

            ' VB array bounds are inclusive, so this has Count + 1 slots: slot 0 for Default and
            ' the rest for the sorted list.
            Dim LocalStringArray(LocalList.Count) As String
            LocalStringArray(0) = "Default"
            If LocalList.Count > 0 Then
                LocalList.Sort()
                LocalList.CopyTo(LocalStringArray, 1)
            End If

            Return LocalStringArray

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: GetSecurityGroupNames: Main Exception: " & Ex.Message)

            Return New String() {}
        End Try
    End Function

    ''' <summary>
    ''' Returns all user names sorted; the enumeration is unlocked and its exceptions are swallowed
    ''' as in GetSecurityGroupNames.
    ''' </summary>
    Public Function GetUserNames() As String()
        Try
            Dim LocalUser As ClassUser
            Dim LocalList As New List(Of String)

            Try
                For Each LocalUser In colUser.Values
                    LocalList.Add(LocalUser.UserName)
                Next
            Catch Ex As Exception
            End Try

            ' An upper bound of Count - 1 gives exactly Count slots, and with no users the bound
            ' is -1, which yields an empty array.
            Dim LocalStringArray(LocalList.Count - 1) As String
            If LocalList.Count > 0 Then
                LocalList.Sort()
                LocalList.CopyTo(LocalStringArray, 0)
            End If

            Return LocalStringArray

        Catch Ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassSecurities: GetUserNames: Main Exception: " & Ex.Message)

            Return New String() {}
        End Try
    End Function

End Class
