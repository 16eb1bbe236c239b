' Reads hardware identifiers through WMI, checks the license expiration date against the
' maintenance check date, and writes the license state to a binary file. The WMI helpers record
' failures in shared error lists and in the m_SystemErrorLicenseError01/02 flags, then call
' checkLicenseErrors so that shared state is re-evaluated after each probe. SaveLicenseFile
' collects the hardware values at save time and serializes them with a per-feature bit string, the
' expiration fields and encrypted dates, in a fixed order that any reader must follow item by
' item. ScanLicense drives LoadLicenseFile, and SaveLicenseFile uses m_InSaveLicenseFile as a busy
' marker so saves run one after another.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Management
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports BrateRa.OASProjectFile
Imports Microsoft.VisualBasic.CallType


Partial Friend Class OASLicense

    ''' <summary>
    ''' Returns the WMI Win32_Processor ProcessorId on Windows and an empty string on any other OS.
    ''' With GetFullSerialNumberAsHex set, the ID goes through ExtractCharsAndDigits and is capped
    ''' at 255 characters. Otherwise each character that CheckIfLong accepts is kept as is, and any
    ''' other character whose code lies in 65..122 is replaced by its decimal code. For example, a
    ''' 'B' becomes "66", so the result can be longer than the raw ID.
    ''' </summary>
    Friend Shared Function GetProcessorID(ByVal GetFullSerialNumberAsHex As Boolean) As String
        ' Cleared on every call, so the list only holds errors from this call.
        GetProcessorIDErrors.Clear()

        If OASSystem.WinOS Then
            Dim _retval As String
            Dim sSN As String
            Try
                sSN = identifier("Win32_Processor", "ProcessorId")
                If GetFullSerialNumberAsHex Then
                    _retval = ExtractCharsAndDigits(sSN)
                    If _retval.Length > 255 Then _retval = _retval.Substring(0, 255)
                Else
                    Dim ExtractedDigits() As Char
                    Dim oChar As Char
                    Dim iChar As Integer

                    _retval = ""
                    If sSN <> "" Then
                        ReDim ExtractedDigits(sSN.Length - 1)
                        For Each oChar In sSN.ToCharArray
                            ' A failure on one character is swallowed and that character is
                            ' dropped, so the rest of the ID is still processed.
                            Try
                                If CheckIfLong(CStr(oChar)) Then
                                    _retval &= oChar.ToString
                                Else
                                    If CStr(oChar) <> "" Then
                                        iChar = Convert.ToInt32(oChar)
                                        If iChar >= 65 And iChar <= 122 Then _retval &= iChar.ToString
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
            Catch ex As Exception
                GetProcessorIDErrors.Add("Main Exception: " & ex.Message)
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: GetLicense03: Main Exception: " & ex.Message)
                ' Any failure reading or converting the ID yields an empty string, the same value
                ' returned on a non-Windows OS.
                _retval = ""
            End Try
            Return _retval
        Else
            Return ""
        End If
    End Function 'GetProcessorID

    ''' <summary>
    ''' Collects the volume serial numbers of every Win32_Volume that has a non-empty drive letter
    ''' and a DriveType of 3, in WMI enumeration order. It returns an empty array when none match or
    ''' when the query itself fails. The m_SystemErrorLicenseError02 flag is set when no such volume
    ''' is found and cleared when at least one is.
    ''' </summary>
    Private Shared Function identifierForDrives() As UInteger()
        GetDiskDriveIDErrors.Clear()
        Dim txtList As New List(Of Object)
        Dim retVal As String = ""
        Try

            Dim HasHDDrives As Boolean = False

            Dim moc As ManagementObjectCollection = New ManagementClass("Win32_Volume").GetInstances
            For Each o As ManagementObject In moc
                If Not o Is Nothing Then
                    Try
                        ' AndAlso checks for a missing DriveLetter before ToString is called on
                        ' it. A missing DriveType or SerialNumber makes the conversion throw, and
                        ' the catch below skips that volume.
                        If Not o("DriveLetter") Is Nothing AndAlso o("DriveLetter").ToString <> "" AndAlso CInt(o("DriveType")) = 3 Then

                            HasHDDrives = True
                            Dim SerialNumber1 As UInteger
                            SerialNumber1 = CUInt(o("SerialNumber"))
                            txtList.Add(SerialNumber1)

                        End If
                    Catch ex2 As Exception
                        ' Only the last per-volume error message is kept, and it is reported only
                        ' if no qualifying volume was found at all.
                        retVal = ex2.Message
                    End Try

                End If
            Next

            If Not HasHDDrives Then
                If Not retVal = "" Then
                    GetDiskDriveIDErrors.Add("Exception: " & retVal)
                    m_SystemErrorLicenseError02 = True
                    m_SystemErrorLicenseError02_msg = "Exception: " & retVal
                Else
                    GetDiskDriveIDErrors.Add("No fixed drives were found.")
                    m_SystemErrorLicenseError02 = True
                    m_SystemErrorLicenseError02_msg = "No fixed drives were found."
                End If
            Else
                ' The flag is cleared only on success, so an error from an earlier call stays
                ' visible until a later call finds a fixed drive.
                If m_SystemErrorLicenseError02 Then m_SystemErrorLicenseError02 = False
            End If
            ' Runs after the flag update so checkLicenseErrors sees this call's outcome.
            checkLicenseErrors()
            ' An upper bound of Count - 1 gives an empty array when Count is 0. For example, two
            ' matching volumes produce indexes 0 and 1.
            Dim retArray((txtList.Count) - 1) As UInteger
            For i As Integer = 0 To txtList.Count - 1
                retArray(i) = CUInt(txtList(i))
            Next
            Return retArray

        Catch ex As Exception
            GetDiskDriveIDErrors.Add("Main Exception: " & ex.Message)
            m_SystemErrorLicenseError02 = True
            m_SystemErrorLicenseError02_msg = "Main Exception: " & ex.Message
            checkLicenseErrors()
            ' Returns an empty array so callers can still use GetLength(0) without a null check.
            Return {}
        End Try

    End Function

    ''' <summary>
    ''' Returns the string value of wmiProperty from the first non-null instance of wmiClass that
    ''' yields one. Instances are skipped once result is non-empty. Errors and the
    ''' m_SystemErrorLicenseError01 flag are tracked only when wmiClass is Win32_BaseBoard. Every
    ''' other class fails silently with an empty string.
    ''' </summary>
    Private Shared Function identifier(ByVal wmiClass As String, ByVal wmiProperty As String) As String
        Try
            Dim HasBaseBoard As Boolean = False
            Dim result As String = ""

            Dim moc As ManagementObjectCollection = New ManagementClass(wmiClass).GetInstances

            For Each o As ManagementObject In moc

                If Not o Is Nothing Then

                    ' Set for any non-null instance of whatever class was queried. It is only read
                    ' in the Win32_BaseBoard branch below.
                    HasBaseBoard = True

                    If result = "" Then
                        Try

                            ' A property that is Nothing throws here on ToString. The loop then
                            ' tries the next instance, so a later instance can still supply the
                            ' value.
                            result = o(wmiProperty).ToString

                        Catch ex1 As Exception
                            If wmiClass = "Win32_BaseBoard" Then
                                GetMotherBoardSerialNumberErrors.Add(wmiProperty & " access Exception: " & ex1.Message)
                                m_SystemErrorLicenseError01 = True
                                m_SystemErrorLicenseError01_msg = wmiProperty & " access Exception: " & ex1.Message
                            End If
                        End Try
                    End If

                End If

            Next

            If wmiClass = "Win32_BaseBoard" Then
                If Not HasBaseBoard Then
                    GetMotherBoardSerialNumberErrors.Add("System Management Object not found")
                    m_SystemErrorLicenseError01 = True
                    m_SystemErrorLicenseError01_msg = "System Management Object not found"

                ElseIf m_SystemErrorLicenseError01 Then
                    If Not result = "" Then
                        m_SystemErrorLicenseError01 = False
                    End If
                End If
            End If
            ' Called for every class, including Win32_Processor, even though only Win32_BaseBoard
            ' changes the flag here.
            checkLicenseErrors()
            Return result
        Catch ex As Exception
            If wmiClass = "Win32_BaseBoard" Then
                GetMotherBoardSerialNumberErrors.Add(wmiProperty & " Main Exception: " & ex.Message)
                m_SystemErrorLicenseError01 = True
                m_SystemErrorLicenseError01_msg = wmiProperty & " Main Exception: " & ex.Message
            End If
            checkLicenseErrors()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Loads the license file and calls LoadLicenseFile a second time when StartInDemoMode is True
    ''' after the first call. LicenseScanned is set only when the result is not fully licensed or an
    ''' exception occurred, because the licensed path leaves through Exit Sub first.
    ''' </summary>
    Friend Shared Sub ScanLicense()

        Try
            Dim HasLicense As Boolean
            Dim StartInDemoMode As Boolean = False

            HasLicense = LoadLicenseFile(StartInDemoMode)
            If StartInDemoMode Then
                'Try again
                HasLicense = LoadLicenseFile(StartInDemoMode)

            End If

            If HasLicense Then
                'Software has been fully licensed.
                Exit Sub
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ScanLicense: Main Exception: " & ex.Message)
        End Try
        ' Skipped on the fully licensed path above.
        LicenseScanned = True
    End Sub

    ''' <summary>
    ''' Returns True only when the expiration date is on or after MaintenanceCheckYear/Month/Day,
    ''' once the special cases above that comparison have been rejected. Each rejection uses its own
    ''' suffix (- 1 to - 5) in VerifySerialNumberErrors, while the system log always gets the same
    ''' text.
    ''' </summary>
    Private Shared Function VerifyValidSerialNumber() As Boolean
        VerifySerialNumberErrors.Clear()
        Try


            ' A year above 2100 is rejected unless the date is exactly 2999-01-01. That date goes
            ' on to the comparisons below and passes whenever MaintenanceCheckYear is below 2999.
            If ExpirationYear > 2100 AndAlso Not (ExpirationYear = 2999 And ExpirationMonth = 1 And ExpirationDay = 1) Then 'added for permanent license
                SerialNumberExpired = True
                OASLogs.LogSystemErrorWithStack(0, True, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "", New StackFrame(0, True))
                VerifySerialNumberErrors.Add("The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email)
                m_SystemErrorMaintenanceExpired = True
                Return False
            ElseIf ExpirationYear = 2999 And ExpirationMonth = 12 Then
                SerialNumberExpired = True
                OASLogs.LogSystemErrorWithStack(0, True, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "", New StackFrame(0, True))
                VerifySerialNumberErrors.Add("The Maintenance on the Serial Number has expired - 1.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email)
                m_SystemErrorMaintenanceExpired = True
                Return False
            ElseIf ExpirationYear < 2000 Then
                SerialNumberExpired = True
                OASLogs.LogSystemErrorWithStack(0, True, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "", New StackFrame(0, True))
                VerifySerialNumberErrors.Add("The Maintenance on the Serial Number has expired - 2.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email)
                m_SystemErrorMaintenanceExpired = True
                Return False
            ElseIf LicenseSerialNumber = "" Then
                SerialNumberExpired = True
                OASLogs.LogSystemErrorWithStack(0, True, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "", New StackFrame(0, True))
                VerifySerialNumberErrors.Add("The Maintenance on the Serial Number has expired - 3.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email)
                m_SystemErrorMaintenanceExpired = True
                Return False
            ElseIf Date.UtcNow.Year < 2020 Then
                SerialNumberExpired = True
                OASLogs.LogSystemErrorWithStack(0, True, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "", New StackFrame(0, True))
                VerifySerialNumberErrors.Add("The Maintenance on the Serial Number has expired - 4.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email)
                m_SystemErrorMaintenanceExpired = True
                Return False


            ElseIf ExpirationYear > MaintenanceCheckYear Then
                SerialNumberExpired = False
                ' When the expired flag was previously raised, it is cleared here. The same log
                ' entry is written with False as the second argument, the counterpart of the True
                ' used where expiry is reported.
                If m_SystemErrorMaintenanceExpired Then
                    m_SystemErrorMaintenanceExpired = False
                    OASLogs.LogSystemError(0, False, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "")
                End If
                Return True
            ElseIf ExpirationYear = MaintenanceCheckYear Then
                If ExpirationMonth > MaintenanceCheckMonth Then
                    SerialNumberExpired = False
                    If m_SystemErrorMaintenanceExpired Then
                        m_SystemErrorMaintenanceExpired = False
                        OASLogs.LogSystemError(0, False, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "")
                    End If
                    Return True
                ElseIf ExpirationMonth = MaintenanceCheckMonth Then
                    ' The check passes on the exact check day. For example, with a check date of
                    ' 2024-06-15, expiration 2024-06-15 returns True, while 2024-06-14 falls
                    ' through to the expiry block below.
                    If ExpirationDay >= MaintenanceCheckDay Then
                        SerialNumberExpired = False
                        If m_SystemErrorMaintenanceExpired Then
                            m_SystemErrorMaintenanceExpired = False
                            OASLogs.LogSystemError(0, False, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "")
                        End If
                        Return True
                    End If
                End If
            End If

        Catch ex As Exception
            VerifySerialNumberErrors.Add("Main Exception: " & ex.Message)
            If OASLogs.m_LogErrors Then OASLogs.LogError("VerifyValidSerialNumber: Main Exception: " & ex.Message)
        End Try

        ' Reached both by a date earlier than the check date and after an exception above, so
        ' either case reports as expired. LicenseString is set only on this path, not by the early
        ' rejections.
        LicenseString = "Software Maintenance for Serial Number " & LicenseSerialNumber & " has expired."
        SerialNumberExpired = True
        OASLogs.LogSystemErrorWithStack(0, True, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "", New StackFrame(0, True))
        VerifySerialNumberErrors.Add("The Maintenance on the Serial Number has expired - 5.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email)

        m_SystemErrorMaintenanceExpired = True

        Return False
    End Function 'VerifyValidSerialNumber

    ''' <summary>
    ''' Polls every 100 ms until no other save is marked in progress, then marks this one. Every
    ''' exit path resets m_InSaveLicenseFile, because every exception is caught inside the method.
    ''' </summary>
    Friend Shared Sub SaveLicenseFile(ByVal OverrideSerialNumberExpired As Boolean, ByVal ForceNewRandomNumber As Boolean)

        While m_InSaveLicenseFile
            Thread.Sleep(100)
        End While
        SaveErrors.Clear()
        m_InSaveLicenseFile = True

        Dim OutStream As FileStream = Nothing
        Try


            ' Once the serial number is marked expired, saving is refused unless the caller
            ' overrides it. The busy marker is reset before this early exit.
            If SerialNumberExpired And Not OverrideSerialNumberExpired Then
                SaveErrors.Add("Serial Number Expired")
                If OASLogs.m_LogErrors Then OASLogs.LogError("SaveLicenseFile: SerialNumberExpired")
                m_InSaveLicenseFile = False
                Exit Sub
            End If

            ' With ForceNewRandomNumber, the registry helper is called with True before the file
            ' is written. The value actually stored is read later with False.
            If ForceNewRandomNumber Then LastUsedRandomLicenseNumberFromReg(True)

            Try
                Try
                    ' A failure here is only recorded, and the save continues. Opening the
                    ' FileStream then fails and ends up in "Exception 1".
                    If Not Directory.Exists(OASSystem.configFilesDir) Then Directory.CreateDirectory(OASSystem.configFilesDir)
                Catch ex As Exception
                    SaveErrors.Add("Unable to create directory.")
                    If OASLogs.m_LogErrors Then OASLogs.LogError("License Tracking: Error 180")
                End Try

                Dim formatter As New BinaryFormatter With {
                    .Binder = TypeOnlyBinder.Default
                }

                Dim iVersion As Integer
                ' The format number is written as the first item in the file.
                iVersion = 38

                'Ray number for encryption
                Dim RayNumForLicense As String = ""
                Dim nMotherBoardSerialNumber As String
                ' Stored unencrypted as the third item, separate from the encrypted variant
                ' fetched later with different arguments.
                nMotherBoardSerialNumber = GetMotherBoardSerialNumber(False, False)

                ' RayNumForLicense gets one character per flag, in a fixed order: 36 characters,
                ' "1" for enabled and "0" otherwise. Position carries the meaning, so new flags
                ' must be appended and existing ones never reordered. For example, with only the
                ' first two features enabled and no demo, the string is "11" followed by 34 zeros.
                If AlarmNET_License And Not Demo2Hour Then
                    RayNumForLicense = "1"
                Else
                    RayNumForLicense = "0"
                End If


                If TrendNET_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If DataLog_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If


                If Report_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If WinFormHMI_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If WebHMI_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If DataRoute_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If Recipe_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If NETDataConnector_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If WebAlarm_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If WebTrend_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If OPCClient_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If OPCGauge_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If


                If WPFHMI_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If Excel_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                ' Positions 16 to 18 (DeveloperLicense, LicenseDemoMode, FullyLicensed) are
                ' written as they stand. Demo2Hour masks only the feature positions.
                If DeveloperLicense Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If LicenseDemoMode Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If FullyLicensed Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                ' Feature positions resume at 19 after the three status flags.
                If Modbus_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If ABLogix_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If ABClassic_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If Siemens_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If MQTT_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If AWSIoTGateway_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If REST_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                If PCL_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If Azure_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If MTConnect_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If Kafka_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If UIEngine_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If ABSmart_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If MCP_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If Snowflake_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If SNMP_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                If m_oBIX_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If
                ' The 36th and last character.
                If BACnet_License And Not Demo2Hour Then
                    RayNumForLicense &= "1"
                Else
                    RayNumForLicense &= "0"
                End If

                Try

                    ' FileMode.Create replaces any existing license file, so a failure partway
                    ' through leaves only the items written so far.
                    OutStream = New FileStream(OASSystem.configFilesDir & Path.DirectorySeparatorChar & OEMSettings.OEM_LicenseFile, System.IO.FileMode.Create)
                    ' The items that follow are, in order: the version, the encrypted feature
                    ' string, the plain motherboard value, two empty strings, the serial number,
                    ' the tag and client limits, seven zeros, month, day, year, LicenseKey,
                    ' DeveloperLicenseLimit, the random number, the encrypted expiration date, the
                    ' encrypted save time, the encrypted motherboard value, the drive count
                    ' followed by each drive serial, and the encrypted BIOS UUID. Inserting or
                    ' removing any item shifts everything after it for a reader.
                    formatter.Serialize(OutStream, iVersion)
                    Dim EncryptRayNumForLicense As New ClassSecEncrypt("h32DGgwhewtr257gsDGhwet2y5Dewht")
                    ' The feature string is passed through EncryptLicenseString and then through
                    ' ClassSecEncrypt with a key used only for this item.
                    formatter.Serialize(OutStream, EncryptRayNumForLicense.EncryptData(EncryptLicenseString(RayNumForLicense)))
                    formatter.Serialize(OutStream, nMotherBoardSerialNumber)
                    ' The empty strings and the zeros below hold their positions so later items
                    ' stay where a reader expects them.
                    formatter.Serialize(OutStream, "")
                    formatter.Serialize(OutStream, "")
                    formatter.Serialize(OutStream, LicenseSerialNumber)
                    formatter.Serialize(OutStream, RestrictedNumberOfTags)
                    formatter.Serialize(OutStream, RestrictedNumberOfClients)
                    formatter.Serialize(OutStream, 0) 'Not longer used
                    formatter.Serialize(OutStream, 0) 'Not longer used
                    formatter.Serialize(OutStream, 0) 'Not longer used
                    formatter.Serialize(OutStream, 0) 'Not longer used
                    formatter.Serialize(OutStream, 0) 'Not longer used
                    formatter.Serialize(OutStream, 0) 'Not longer used
                    formatter.Serialize(OutStream, 0) 'Not longer used

                    formatter.Serialize(OutStream, ExpirationMonth)
                    formatter.Serialize(OutStream, ExpirationDay)
                    formatter.Serialize(OutStream, ExpirationYear)
                    formatter.Serialize(OutStream, LicenseKey)
                    formatter.Serialize(OutStream, DeveloperLicenseLimit) 'Not longer used
                    formatter.Serialize(OutStream, LastUsedRandomLicenseNumberFromReg(False))
                    ' Zero-padded to yyyyMMdd, so year 2999, month 1, day 1 becomes "29990101".
                    Dim DateNow As String = ExpirationYear.ToString("0000")
                    DateNow &= ExpirationMonth.ToString("00")
                    DateNow &= ExpirationDay.ToString("00")

                    Dim EncryptDate As New ClassSecEncrypt("CDSFhtehah3258hsaDFHkhw")
                    formatter.Serialize(OutStream, EncryptDate.EncryptData(EncryptLicenseString(DateNow)))

                    ' Uses local time to the minute, 12 characters, unlike the UTC year check in
                    ' VerifyValidSerialNumber.
                    DateNow = System.DateTime.Now().ToString("yyyyMMddHHmm")
                    Dim EncryptDateToday As New ClassSecEncrypt("sNe346Nd46ds523Jdew3Nt3")
                    formatter.Serialize(OutStream, EncryptDateToday.EncryptData(EncryptLicenseString(DateNow)))

                    Dim nMotherBoardSerialNumberValue As String = GetMotherBoardSerialNumber(True, False)
                    Dim EncryptNClientEquip As New ClassSecEncrypt("agn4thhghngKWLjjqrtn")
                    formatter.Serialize(OutStream, EncryptNClientEquip.EncryptData(nMotherBoardSerialNumberValue))

                    ' Filled from identifierForDrives, so it holds volume serial numbers. It stays
                    ' empty off Windows, which writes a count of 0 and no values.
                    Dim nProcessorSerialNumber As UInteger()
                    nProcessorSerialNumber = {}
                    If OASSystem.WinOS Then
                        nProcessorSerialNumber = identifierForDrives()
                    End If

                    ' The count goes first so a reader knows how many UInteger items follow. For
                    ' example, two fixed volumes give 2 and then two values.
                    formatter.Serialize(OutStream, nProcessorSerialNumber.GetLength(0))
                    For i As Integer = 0 To nProcessorSerialNumber.GetLength(0) - 1
                        formatter.Serialize(OutStream, nProcessorSerialNumber(i))
                    Next

                    Dim BiosUUID As String = GetBiosUUID(True)
                    Dim EncryptSysInfo01 As New ClassSecEncrypt("ah42ihgha84t83h3324hgqh4")
                    formatter.Serialize(OutStream, EncryptSysInfo01.EncryptData(BiosUUID))

                    OutStream.Close()

                Catch ex As Exception
                    ' Covers failures opening the file or serializing. The stream is closed, and
                    ' any close error is ignored.
                    SaveErrors.Add("Exception 1: " & ex.Message)
                    Try
                        If OutStream IsNot Nothing Then OutStream.Close()
                    Catch
                    End Try
                End Try

            Catch ex As Exception
                ' Covers failures before the file is opened, such as building the feature string
                ' or reading the motherboard value.
                SaveErrors.Add("Exception 2: " & ex.Message)
                If OASLogs.m_LogErrors Then OASLogs.LogError("SaveLicenseFile: Exception")
                Try
                    If OutStream IsNot Nothing Then OutStream.Close()
                Catch
                End Try
            End Try
        Catch ex As Exception
            SaveErrors.Add("Main Exception : " & ex.Message)
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: SaveLicenseFile: Main Exception")
        End Try
        ' Clears the busy marker after every path except the expired early exit, which clears it
        ' itself.
        m_InSaveLicenseFile = False
    End Sub


End Class 'OASLicense
