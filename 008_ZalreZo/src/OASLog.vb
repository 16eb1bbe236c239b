' Keeps an eight-digit random license number in the local machine registry, scrambled with a
' digit-wise XOR routine and then encrypted. It also reports hardware license check failures to
' the system error log and turns the per-product license flags into a summary flag and a readable
' license string. LastUsedRandomLicenseNumberFromReg writes through EncryptLicenseString and reads
' back through DecryptLicenseString, so the two routines and the stored record layout must change
' together. ClassSystemError holds one error source's current state plus a locked, keyed history
' of ClassSystemMessage entries, and ClassSystemErrorData bundles one log call's arguments with a
' timestamp.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports System.Text
Partial Class OASLicense

    ''' <summary>
    ''' Slides an 8-character window along str1 and reports whether any window appears anywhere in
    ''' str2. If str1 is shorter than 8 characters the loop bound is negative, the body never runs
    ''' and the result is False. For example, "ABCDEFGHIJ" against "xxCDEFGHIJxx" matches at i = 2.
    ''' </summary>
    Friend Shared Function HasCommonSubstring(ByVal str1 As String, ByVal str2 As String) As Boolean
        Dim i As Integer
        ' The last start index is Length - 8, so every window is a full 8 characters and Substring
        ' never runs past the end.
        For i = 0 To str1.Length - 8
            Dim SubstringToCheck As String = str1.Substring(i, 8)
            If str2.Contains(SubstringToCheck) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Logs the hardware license check result each time it is called, using flags and messages set
    ''' elsewhere in the class.
    ''' </summary>
    Friend Shared Sub checkLicenseErrors()
        ' On Windows both checks, motherboard and hard drives, are tracked together. On other
        ' systems only the motherboard flag is looked at.
        If OASSystem.WinOS Then
            ' Errors are logged only when both checks failed. A single failure on Windows is
            ' treated like success here.
            If m_SystemErrorLicenseError01 And m_SystemErrorLicenseError02 Then
                ' The master flag remembers that a combined failure was reported, so recovery is
                ' logged once rather than on every pass.
                m_SystemErrorLicenseMaster = True
                LogSystemErrorWithStack(0, True, "License", "System", "Motherboard", 1, m_SystemErrorLicenseError01_msg, False, False, "", New StackFrame(0, True))
                LogSystemErrorWithStack(0, True, "License", "System", "Hard Drives", 1, m_SystemErrorLicenseError02_msg, False, False, "", New StackFrame(0, True))
            Else
                ' Only a transition from the failed state produces the "Accessed" entries.
                ' Repeated successful calls log nothing more.
                If m_SystemErrorLicenseMaster Then
                    m_SystemErrorLicenseMaster = False
                    LogSystemError(0, False, "License", "System", "Motherboard", 1, "Accessed", False, False, "")
                    LogSystemError(0, False, "License", "System", "Hard Drives", 1, "Accessed", False, False, "")
                End If
            End If
        Else
            ' The non-Windows branch has no master flag, so it logs either the error or "Accessed"
            ' on every call.
            If m_SystemErrorLicenseError01 Then
                LogSystemErrorWithStack(0, True, "License", "System", "Motherboard", 1, m_SystemErrorLicenseError01_msg, False, False, "", New StackFrame(0, True))
            Else
                LogSystemError(0, False, "License", "System", "Motherboard", 1, "Accessed", False, False, "")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns the last randomly generated license number stored in HKEY_LOCAL_Machine registry.  If number is not found or if forced, generates a new random number
    ''' </summary>
    ''' <param name="ForceNewNumber">True to always generate and store a new number.</param>
    ''' <returns>The license number, or 0 if it could not be read or stored.</returns>
    Friend Shared Function LastUsedRandomLicenseNumberFromReg(ByVal ForceNewNumber As Boolean) As Integer
        Dim RegKey1 As RegistryKey
        Dim NewRandomNum As Integer
        Dim Random As System.Random
        Dim RegSubKey As Microsoft.Win32.RegistryKey
        Dim FirstTime As Boolean = False
        Dim RegExists As Boolean = False
        Dim NeedNewNumber As Boolean = False
        Dim LicInfo As String
        Dim LicVer As String
        Try
            ' Opened read-only. A missing key returns Nothing and an exception is caught, and both
            ' cases end up as FirstTime, which later creates the key.
            RegKey1 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\AppID\{CE696006-B20D-4904-A0EB-1CBDEFC95FE1}", False)
        Catch
            FirstTime = True
            NeedNewNumber = True
        End Try
        Dim Encryptor As ClassSecEncrypt
        Try
            If RegKey1 Is Nothing Then
                FirstTime = True
                NeedNewNumber = True
            Else
                'Reg location exists, read the key Value -- if empty then a new number is generated
                LicInfo = CStr(RegKey1.GetValue("hdgre8346hfa"))
                ' The key is closed as soon as the value is read. The write section opens its own
                ' writable handle.
                RegKey1.Close()
                ' A missing value comes back as Nothing, which CStr and the comparison treat as an
                ' empty string, so it also triggers a new number.
                If LicInfo = "" Then
                    NeedNewNumber = True
                Else
                    Encryptor = New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                    ' The decrypted record is "0001", then a 14-digit yyyyMMddHHmmss stamp, then
                    ' the scrambled number, which is why the number is read from offset 18.
                    Dim DataString As String = Encryptor.DecryptData(LicInfo)
                    LicVer = DataString.Substring(0, 4)
                    ' Exactly 8 scrambled digits are taken. A record that is shorter throws here,
                    ' and the catch asks for a new number.
                    DataString = DataString.Substring(18, 8)
                    ' Any decode or conversion failure lands in the catch below. An out-of-range
                    ' result is rejected by the final range check.
                    NewRandomNum = System.Convert.ToInt32(DecryptLicenseString(DataString))
                End If
            End If
        Catch ex As Exception
            NeedNewNumber = True
        End Try

        If FirstTime Then NeedNewNumber = True
        If ForceNewNumber Then NeedNewNumber = True

        'Write to the Windows Registry HKEY_LOCAL_MACHINE\SOFTWARE\Classes\AppID
        Try
            ' When the key did not exist it is created under AppID first. Otherwise the existing
            ' key is reopened for writing.
            If FirstTime Then
                'First create the local machine Windows registry path
                RegKey1 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\AppID", True)
                RegSubKey = RegKey1.CreateSubKey("{CE696006-B20D-4904-A0EB-1CBDEFC95FE1}")
            Else
                ' This writable open happens even when no new number is needed. If it throws, the
                ' catch sets the result to 0 and the number just read is discarded.
                RegSubKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\AppID\{CE696006-B20D-4904-A0EB-1CBDEFC95FE1}", True)
            End If


            If NeedNewNumber Then
                'Random.Next is non-inclusive of highest number, so for a maximum value of 9 insert a value 10
                Random = New System.Random
                ' The upper bound is exclusive, so values run from 10000000 to 99999998, always 8
                ' digits, which keeps them inside the final range check.
                NewRandomNum = Random.Next(10000000, 99999999)
                Dim sNewRandomNum As String
                sNewRandomNum = System.Convert.ToString(NewRandomNum)

                Dim strLicVer As String = "0001" '0001 = a simple encryption and String placement descrambler length vary. 

                Dim dtNow As DateTime = DateTime.Now
                ' Each part is zero-padded so the prefix is always 18 characters, matching the
                ' fixed offset 18 used when reading.
                strLicVer = strLicVer & dtNow.Year.ToString("0000") & dtNow.Month.ToString("00") & dtNow.Day.ToString("00") & dtNow.Hour.ToString("00") & dtNow.Minute.ToString("00") & dtNow.Second.ToString("00") 'add date time

                strLicVer = strLicVer & EncryptLicenseString(sNewRandomNum)
                Encryptor = New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                Dim EncryptedString As String = Encryptor.EncryptData(strLicVer)

                ' The value name and key path must match the read at the top of this function, or
                ' the number is regenerated on every call.
                RegSubKey.SetValue("hdgre8346hfa", EncryptedString)
                RegSubKey.Close()
                RegKey1.Close()
            End If

        Catch ex As Exception
            ' Any failure while creating, opening or writing the key makes the function report 0
            ' rather than an unsaved number.
            NewRandomNum = 0
        End Try


        ' Only 8-digit values are returned. Anything else, including a failed decode or the 0 set
        ' above, gives 0.
        If NewRandomNum >= 10000000 And NewRandomNum <= 99999999 Then
            LastUsedRandomLicenseNumberFromReg = NewRandomNum
        Else
            LastUsedRandomLicenseNumberFromReg = 0
        End If
    End Function


    ''' <summary>
    ''' Splits the digit string into blocks of up to 17 digits and prefixes each with "1" so leading
    ''' zeros survive conversion to Long. Each block is XORed with a constant whose length follows
    ''' the block's digit count, and the resulting decimal strings are concatenated.
    ''' </summary>
    Friend Shared Function EncryptLicenseString(ByVal InputString As String) As String
        'LICENSE ENCRYPTION/DECRYPTION REOUTINES---

        'This encryption is designed to be crackable.  We want all software to be
        'fully exposed as being 100% in house codeable.  We then secure the software by
        'removing advertisement about the algorithms.

        Dim Input As String
        Input = InputString

        Dim EncryptionNumber As Long
        EncryptionNumber = 735925769315135742

        Dim EncryptedString As String
        EncryptedString = ""

        Dim RemainingNumberOfDigits As Integer
        Dim NumberToEncrypt As String
        Dim NumberToEncryptLong As Long
        Dim EncryptedNumber As Long
        Dim EncryptedNumberString As String
        Dim EncryptionNumberLength As Integer

        While Input <> ""
            If Input.Length > 17 Then
                RemainingNumberOfDigits = 18
                ' The "1" makes the block 18 digits, which still fits in a Long.
                NumberToEncrypt = "1" & Input.Substring(0, 17)
                Input = Input.Remove(0, 17)
            Else
                RemainingNumberOfDigits = Input.Length
                NumberToEncrypt = "1" & Input
                Input = ""
            End If

            ' The first constant is picked by the count of digits taken from the input, not
            ' counting the added "1".
            EncryptionNumberLength = RemainingNumberOfDigits
            NumberToEncryptLong = System.Convert.ToInt64(NumberToEncrypt)

            ' Each pass XORs the original block again, not the previous result, with a constant
            ' sized to the previous result's length. The loop stops once the result's length
            ' equals the length used to pick the constant.
            While RemainingNumberOfDigits > 0


                ' Every case uses the leading digits of the same 18-digit constant, as many digits
                ' as the chosen length.
                Select Case EncryptionNumberLength
                    Case 18
                        EncryptionNumber = 735925769315135742
                    Case 17
                        EncryptionNumber = 73592576931513574
                    Case 16
                        EncryptionNumber = 7359257693151357
                    Case 15
                        EncryptionNumber = 735925769315135
                    Case 14
                        EncryptionNumber = 73592576931513
                    Case 13
                        EncryptionNumber = 7359257693151
                    Case 12
                        EncryptionNumber = 735925769315
                    Case 11
                        EncryptionNumber = 73592576931
                    Case 10
                        EncryptionNumber = 7359257693
                    Case 9
                        EncryptionNumber = 735925769
                    Case 8
                        EncryptionNumber = 73592576
                    Case 7
                        EncryptionNumber = 7359257
                    Case 6
                        EncryptionNumber = 735925
                    Case 5
                        EncryptionNumber = 73592
                    Case 4
                        EncryptionNumber = 7359
                    Case 3
                        EncryptionNumber = 735
                    Case 2
                        EncryptionNumber = 73
                    Case 1
                        EncryptionNumber = 7
                    Case 0
                        EncryptionNumber = 0
                    Case Else
                        EncryptionNumber = 0
                End Select

                EncryptedNumber = NumberToEncryptLong Xor EncryptionNumber

                Dim tmpstr As String = EncryptedNumber.ToString
                'determine if we need to start re-starting the encryption number round robin
                If EncryptionNumberLength = tmpstr.Length Then RemainingNumberOfDigits = 0

                EncryptionNumberLength = tmpstr.Length

            End While

            EncryptedNumberString = EncryptedNumber.ToString
            ' Only blocks followed by more input are right-padded with zeros to 18 characters. The
            ' last block keeps its natural length.
            If Input <> "" Then
                While EncryptedNumberString.Length < 18
                    EncryptedNumberString = EncryptedNumberString & "0"
                End While
            End If

            EncryptedString = EncryptedString & EncryptedNumberString
        End While
        Return EncryptedString
    End Function

    ''' <summary>
    ''' Reverses the block layout by reading 18-digit blocks, or the whole remainder. Each block
    ''' gets one XOR with the constant chosen by its length, then the first digit is dropped to
    ''' remove the artificial leading digit.
    ''' </summary>
    Friend Shared Function DecryptLicenseString(ByVal InputString As String) As String
        'LICENSE ENCRYPTION/DECRYPTION REOUTINES---

        'This encryption is designed to be crackable.  We want all software to be
        'fully exposed as being 100% in house codeable.  We then secure the software by
        'removing advertisement about the algorithms.

        Dim EncryptionNumber As Long
        EncryptionNumber = 735925769315135742

        Dim Input As String
        Input = InputString

        Dim DecryptedString As String
        DecryptedString = ""

        Dim RemainingNumberOfDigits As Integer
        Dim NumberToDecrypt As String
        Dim NumberToDecryptLong As Long
        Dim DecryptedNumber As Long
        Dim DecryptedNumberString As String
        Dim EncryptionNumberLength As Integer

        While Input <> ""
            ' A string of exactly 18 digits is handled in the Else branch as a single final block.
            If Input.Length > 18 Then
                RemainingNumberOfDigits = 18
                NumberToDecrypt = Input.Substring(0, 18)
                Input = Input.Remove(0, 18)
            Else
                RemainingNumberOfDigits = Input.Length
                NumberToDecrypt = Input
                Input = ""
            End If

            EncryptionNumberLength = RemainingNumberOfDigits
            ' A non-numeric block throws here. The registry reader relies on that exception to
            ' fall back to a new number.
            NumberToDecryptLong = System.Convert.ToInt64(NumberToDecrypt)

            Select Case EncryptionNumberLength
                Case 18
                    EncryptionNumber = 735925769315135742
                Case 17
                    EncryptionNumber = 73592576931513574
                Case 16
                    EncryptionNumber = 7359257693151357
                Case 15
                    EncryptionNumber = 735925769315135
                Case 14
                    EncryptionNumber = 73592576931513
                Case 13
                    EncryptionNumber = 7359257693151
                Case 12
                    EncryptionNumber = 735925769315
                Case 11
                    EncryptionNumber = 73592576931
                Case 10
                    EncryptionNumber = 7359257693
                Case 9
                    EncryptionNumber = 735925769
                Case 8
                    EncryptionNumber = 73592576
                Case 7
                    EncryptionNumber = 7359257
                Case 6
                    EncryptionNumber = 735925
                Case 5
                    EncryptionNumber = 73592
                Case 4
                    EncryptionNumber = 7359
                Case 3
                    EncryptionNumber = 735
                Case 2
                    EncryptionNumber = 73
                Case 1
                    EncryptionNumber = 7
                Case 0
                    EncryptionNumber = 0
                Case Else
                    EncryptionNumber = 0
            End Select

            DecryptedNumber = NumberToDecryptLong Xor EncryptionNumber
            ' Removing one character assumes the XOR result kept a leading digit of 1 standing for
            ' the prefix added during encryption.
            DecryptedNumberString = DecryptedNumber.ToString.Remove(0, 1) 'strips off artifical digit
            DecryptedString = DecryptedString & DecryptedNumberString
        End While

        Return DecryptedString
    End Function

    ''' <summary>
    ''' Recomputes two derived flags from the current license state. It is meant to run after the
    ''' license flags have been set.
    ''' </summary>
    Friend Shared Sub SummarizeLicense()
        'At least one license summary
        If AlarmNET_License _
            OrElse TrendNET_License _
            OrElse DataLog_License _
            OrElse Report_License _
            OrElse WinFormHMI_License _
            OrElse DataRoute_License _
            OrElse WebHMI_License _
            OrElse Recipe_License _
            OrElse WebAlarm_License _
            OrElse WebTrend_License _
            OrElse OPCClient_License _
            OrElse OPCGauge_License _
            OrElse NETDataConnector_License _
            OrElse WPFHMI_License _
            OrElse Excel_License _
            OrElse MQTT_License _
            OrElse AWSIoTGateway_License _
            OrElse REST_License _
            OrElse PCL_License _
            OrElse Azure_License _
            OrElse MCP_License _
            OrElse Snowflake_License _
            OrElse m_oBIX_License Then
            ' True when any one of the listed product flags is set.
            AtLeastOneProductLicensed = True
        Else
            AtLeastOneProductLicensed = False
        End If

        'Restricted tag count summary
        If RestrictedNumberOfTagsExceeded Then
            'never exceed tags if not found in License
            If RestrictedNumberOfTags = 0 Then
                ' A limit of 0 means no limit was found, so the exceeded flag is cleared.
                RestrictedNumberOfTagsExceeded = False
            ElseIf OASTags.GetTagCount() < RestrictedNumberOfTags Then
                ' The flag is only ever cleared here, never set. It clears once the live tag count
                ' falls below the limit.
                RestrictedNumberOfTagsExceeded = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds LicenseString from the product and driver flags, adding a demo or LicenseHub expiry
    ''' prefix.
    ''' </summary>
    Friend Shared Sub GenOptionsString()
        Dim Str As String
        Str = "Valid License for "
        ' The first product is appended directly after the prefix and later ones get " | ". For
        ' example, WPF HMI and PCL alone give "Valid License for WPF HMI | PCL".
        If UIEngine_License Then If Str = "Valid License for " Then Str = Str & "UIEngine" Else Str = Str & " | UIEngine"
        If WPFHMI_License Then If Str = "Valid License for " Then Str = Str & "WPF HMI" Else Str = Str & " | WPF HMI"
        If PCL_License Then If Str = "Valid License for " Then Str = Str & "PCL" Else Str = Str & " | PCL"
        If WinFormHMI_License Then If Str = "Valid License for " Then Str = Str & "WinForm HMI" Else Str = Str & " | WinForm HMI"
        If NETDataConnector_License Then If Str = "Valid License for " Then Str = Str & ".NET Data Connector" Else Str = Str & " | .NET Data Connector"

        If AlarmNET_License Then If Str = "Valid License for " Then Str = Str & "Alarm.NET" Else Str = Str & " | Alarm.NET"
        If TrendNET_License Then If Str = "Valid License for " Then Str = Str & "Trend.NET" Else Str = Str & " | Trend.NET"
        If WebHMI_License Then If Str = "Valid License for " Then Str = Str & "Web HMI" Else Str = Str & " | Web HMI"
        If WebAlarm_License Then If Str = "Valid License for " Then Str = Str & "Web Alarm" Else Str = Str & " | Web Alarm"
        If WebTrend_License Then If Str = "Valid License for " Then Str = Str & "Web Trend" Else Str = Str & " | Web Trend"
        If DataLog_License Then If Str = "Valid License for " Then Str = Str & "Data Log" Else Str = Str & " | Data Log"
        If Report_License Then If Str = "Valid License for " Then Str = Str & "Report" Else Str = Str & " | Report"
        If Recipe_License Then If Str = "Valid License for " Then Str = Str & "Recipe" Else Str = Str & " | Recipe"
        If Excel_License Then If Str = "Valid License for " Then Str = Str & "Excel" Else Str = Str & " | Excel"
        If DataRoute_License Then If Str = "Valid License for " Then Str = Str & "Data Route" Else Str = Str & " | Data Route"

        If Azure_License Then If Str = "Valid License for " Then Str = Str & "Azure" Else Str = Str & " | Azure"
        If MCP_License Then If Str = "Valid License for " Then Str = Str & "MCP Service" Else Str = Str & " | MCP Service"
        If m_oBIX_License Then If Str = "Valid License for " Then Str = Str & "oBIX" Else Str = Str & " | oBIX"

        If OPCClient_License Then If Str = "Valid License for " Then Str = Str & "OPC Client Connector" Else Str = Str & " | OPC Client Connector"
        If AWSIoTGateway_License Then If Str = "Valid License for " Then Str = Str & "AWS" Else Str = Str & " | AWS"
        If REST_License Then If Str = "Valid License for " Then Str = Str & "REST" Else Str = Str & " | REST"
        If MQTT_License Then If Str = "Valid License for " Then Str = Str & "MQTT" Else Str = Str & " | MQTT"
        If Kafka_License Then If Str = "Valid License for " Then Str = Str & "Kafka" Else Str = Str & " | Kafka"
        If Snowflake_License Then If Str = "Valid License for " Then Str = Str & "Snowflake" Else Str = Str & " | Snowflake"

        'if super license replace with concise sentence
        If (AlarmNET_License And TrendNET_License And DataLog_License And Report_License And WinFormHMI_License And WebHMI_License And DataRoute_License And Recipe_License And WebAlarm_License And WebTrend_License And OPCClient_License And OPCGauge_License And WPFHMI_License And Excel_License) Then Str = "Valid License for Full " & OEMSettings.OEM_Short_Product_Name & " Suite"

        'Driver summary strings
        Str = Str & " - Drivers: OPC"
        ' OPC, OPC UA and UDI are always listed. The other drivers depend on their flags.
        Str = Str & " | OPC UA"
        If Modbus_License Then Str = Str & " | Modbus"
        If ABLogix_License Then Str = Str & " | ABLogix"
        If ABClassic_License Then Str = Str & " | ABClassic"
        ' ABSmart is shown for either the ABSmart or the ABLogix license.
        If (ABSmart_License Or ABLogix_License) Then Str = Str & " | ABSmart"
        If Siemens_License Then Str = Str & " | Siemens"
        If MTConnect_License Then Str = Str & " | MTConnect"
        If SNMP_License Then Str = Str & " | SNMP"
        If BACnet_License Then Str = Str & " | BACnet"
        Str = Str & " | UDI"

        If LicenseDemoMode Then
            Dim TimeDiff As TimeSpan
            ' TimeSpan.Days truncates toward zero, so 36 hours left shows as 1 day and a passed
            ' date gives 0 or a negative count.
            TimeDiff = LicenseDemoDate.Subtract(DateTime.UtcNow)
            LicenseString = "Demo " & TimeDiff.Days.ToString & " days remaining. " & Str
        ElseIf RunningUnderLicenseHub Then
            ' The expiry date has an unspecified kind and is compared with UtcNow, so the day
            ' count is measured against UTC.
            Dim dtExpdate As DateTime = New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay)
            Dim TimeDiff As TimeSpan
            TimeDiff = dtExpdate.Subtract(DateTime.UtcNow)
            Dim strLHMessage As String = ""
            ' Expiry on the current day, or less than a full day ahead, already reads as expired.
            If TimeDiff.Days <= 0 Then
                ' Month and day are printed without zero padding, so March shows as 3.
                strLHMessage = "LicenseHub Expired " & ExpirationYear.ToString & "-" & ExpirationMonth.ToString & "-" & ExpirationDay.ToString & " "
            Else
                strLHMessage = "LicenseHub Expires on " & ExpirationYear.ToString & "-" & ExpirationMonth.ToString & "-" & ExpirationDay.ToString & " (" & TimeDiff.Days.ToString & " days remaining) "
            End If
            LicenseString = strLHMessage & Str
        ElseIf FullyLicensed Then
            ' If none of the three states applies, LicenseString is left unchanged.
            LicenseString = Str
        End If

        'if we stopped on tag limit we need to restart
        If m_StoppedOnTagLimit Then
            m_StoppedOnTagLimit = False

            'start runtime is license restricts if not running
            If OASRuntime.m_Stopped Then
                ' Resetting the counter and setting the flag asks the runtime to start again, but
                ' only when it is currently stopped.
                OASRuntime.m_StartRuntimeCount = 0
                OASRuntime.m_StartRuntimeRoutine = True
            End If

        End If
    End Sub

End Class


''' <summary>
''' Tracks the latest status of one error source. It also keeps a history of error messages keyed by
''' message ID or instance ID, whose dictionary is only touched under m_PreviousMessagesLock.
''' </summary>
Public Class ClassSystemError
    Friend IsError As Boolean
    Friend ErrorTime As DateTime
    Friend SystemType As String
    Friend Group As String
    Friend Category As String
    Friend Message As String
    Private ReadOnly m_PreviousMessagesLock As New Object
    Friend PreviousMessages As New Dictionary(Of String, ClassSystemMessage)

    ''' <summary>
    ''' Key of the most recently stored history entry. GetPreviousMessages uses it to leave out the
    ''' current error.
    ''' </summary>
    Private LastID As String = ""

    Public Sub New(ByVal NewIsError As Boolean, ByVal NewErrorTime As DateTime, ByVal NewSystemType As String, ByVal NewGroup As String, ByVal NewCategory As String, ByVal NewMessage As String, ByVal NewMessageID As Integer, ByVal ForcePrevMessage As Boolean, ByVal KeepInstance As Boolean, ByVal KeepInstanceID As String)
        ErrorTime = NewErrorTime
        IsError = NewIsError
        SystemType = NewSystemType
        Group = NewGroup
        Category = NewCategory
        Message = NewMessage
        ' History is kept only for errors, or when forced. A forced non-error is still labelled
        ' "Previous Error: ".
        If IsError Or ForcePrevMessage Then
            SyncLock m_PreviousMessagesLock
                'memvars need to be correct for a "previous message" - new memvar instance
                If KeepInstance Then
                    ' A fresh instance has an empty dictionary, so Add cannot hit a duplicate key
                    ' here.
                    PreviousMessages.Add(KeepInstanceID, New ClassSystemMessage(ErrorTime, "Previous Error: " & Message))
                    LastID = KeepInstanceID
                Else
                    ' With no instance ID, a message ID below 0 means nothing is stored and LastID
                    ' stays empty.
                    If NewMessageID > -1 Then
                        PreviousMessages.Add(NewMessageID.ToString, New ClassSystemMessage(ErrorTime, "Previous Error: " & Message))
                        ' The integer is converted to its string form, which matches the
                        ' dictionary key it was stored under.
                        LastID = NewMessageID
                    End If
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Updates the current status in place. A repeated ID overwrites its history entry, so each key
    ''' holds only its latest error text and time.
    ''' </summary>
    Friend Sub NewMessage(ByVal NewIsError As Boolean, ByVal NewErrorTime As DateTime, ByVal NewMessage As String, ByVal NewMessageID As Integer, ByVal ForcePrevMessage As Boolean, ByVal KeepInstance As Boolean, ByVal KeepInstanceID As String)
        ErrorTime = NewErrorTime
        IsError = NewIsError
        Message = NewMessage
        ' Non-error calls that are not forced leave the history and LastID unchanged.
        If IsError Or ForcePrevMessage Then
            SyncLock m_PreviousMessagesLock
                'memvars need to be correct for a "previous message" - new memvar instance
                If KeepInstance Then
                    LastID = KeepInstanceID
                    If PreviousMessages.ContainsKey(KeepInstanceID) Then
                        PreviousMessages(KeepInstanceID) = New ClassSystemMessage(ErrorTime, "Previous Error: " & Message)
                    Else
                        PreviousMessages.Add(KeepInstanceID, New ClassSystemMessage(ErrorTime, "Previous Error: " & Message))
                    End If
                Else
                    If NewMessageID > -1 Then
                        LastID = NewMessageID
                        If PreviousMessages.ContainsKey(NewMessageID.ToString) Then
                            PreviousMessages(NewMessageID.ToString) = New ClassSystemMessage(ErrorTime, "Previous Error: " & Message)
                        Else
                            PreviousMessages.Add(NewMessageID.ToString, New ClassSystemMessage(ErrorTime, "Previous Error: " & Message))
                        End If
                    End If
                End If
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Returns a flat Object array alternating time and message, such as {time0, msg0, time1,
    ''' msg1}. When InError is True the entry under LastID is skipped, so three stored entries yield
    ''' four elements.
    ''' </summary>
    Friend Function GetPreviousMessages(ByVal InError As Boolean)
        Dim Times As New List(Of DateTime)
        Dim Messages As New List(Of String)
        Dim er As Dictionary(Of String, ClassSystemMessage).Enumerator
        Dim CrLastValue As ClassSystemMessage
        Dim Liste As New List(Of Object)
        SyncLock m_PreviousMessagesLock
            Try
                er = PreviousMessages.GetEnumerator
                While er.MoveNext
                    With er.Current
                        ' LastID is compared against the string keys, so the current error is
                        ' excluded only while the source is still in error.
                        If InError = False OrElse .Key <> LastID Then
                            CrLastValue = .Value
                            Times.Add(CrLastValue.ErrorTime)
                            Messages.Add(CrLastValue.Message)
                        End If
                    End With
                End While
            Finally
                ' The enumerator is disposed in Finally so the lock is released cleanly even if
                ' reading an entry throws.
                er.Dispose()
            End Try
        End SyncLock
        ' With no entries the upper bound is -1, which gives an empty array rather than an error.
        Dim ReturnArray(((Times.Count * 2) - 1)) As Object
        For i = 0 To Times.Count - 1
            ReturnArray((i * 2)) = Times(i)
            ReturnArray((i * 2) + 1) = Messages(i)
        Next
        Return ReturnArray
    End Function
End Class


''' <summary>
''' Bundles the arguments of one system error log call with a timestamp taken when the object is
''' created.
''' </summary>
Public Class ClassSystemErrorData
    Friend IsError As Boolean
    Friend LogType As Integer
    Friend ErrorTime As DateTime
    Friend SystemType As String
    Friend Group As String
    Friend Category As String
    Friend Message As String
    Friend MessageID As Integer
    Friend ForcePrevMessage As Boolean
    Friend KeepInstance As Boolean
    Friend KeepInstanceID As String

    Public Sub New(ByVal NewLogType As Integer, ByVal NewIsError As Boolean, ByVal NewSystemType As String, ByVal NewGroup As String, ByVal NewCategory As String, ByVal NewMessage As String, ByVal NewMessageID As Integer, ByVal NewForcePrevMessage As Boolean, ByVal NewKeepInstance As Boolean, ByVal NewKeepInstanceID As String)
        ' TimeStampIsUTC picks UTC or local time for every entry created after it is set.
        If TimeStampIsUTC Then ErrorTime = DateTime.UtcNow Else ErrorTime = DateTime.Now
        LogType = NewLogType
        IsError = NewIsError
        SystemType = NewSystemType
        Group = NewGroup
        Category = NewCategory
        Message = NewMessage
        MessageID = NewMessageID
        ForcePrevMessage = NewForcePrevMessage
        KeepInstance = NewKeepInstance
        KeepInstanceID = NewKeepInstanceID
    End Sub
End Class

''' <summary>
''' One timestamped history line kept in ClassSystemError.PreviousMessages.
''' </summary>
Public Class ClassSystemMessage 'system error message log/display
    Friend ErrorTime As DateTime
    Friend Message As String
    Public Sub New(ByVal NewErrorTime As DateTime, ByVal NewMessage As String)
        ErrorTime = NewErrorTime
        Message = NewMessage
    End Sub
End Class
