' Validates a submitted license and, if every check passes, applies its feature flags, limits and
' expiry to the shared license state and saves it. The one method first checks a lockout counter,
' the caller's right to change the license and the shape of the submitted array. It then either
' accepts a built-in key or reads a scrambled key field by field, comparing the hardware
' identifiers and the per-run session value it carries against this machine. Each check pairs a
' shared error flag with a log call, so a failure is logged as an error and the first later
' success is logged once as a recovery. Feature flags are collected in locals and copied to the
' shared fields only at the end, after which the license is summarized, saved, loaded and its
' serial number verified.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ToolboxVB
Imports System.Xml.XPath
Imports System.Security.Cryptography

Partial Friend Class OASLicense

    ''' <summary>
    ''' Returns a one-element array holding "Success", or a two-element array of "Error" and a
    ''' message. SetErrors also gets a text for each failure, usually with a numbered suffix naming
    ''' the check, so the log, SetErrors and the returned message can each word the same failure
    ''' differently. Value must be an Object array laid out as version, marker string and key
    ''' string. SecPasswordEncrypted is passed unchanged to FENREVELUsers.ValidUserID.
    ''' </summary>
    Friend Shared Function localSetLicenseInfo2(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Value As Object) As String()

        Try
            ' SetErrors is cleared first so it describes only this submission. The host and hub
            ' flags are reset before any check runs, so they end up False even when the call fails
            ' at the first test.
            SetErrors.Clear()
            RunningUnderLicenseHost = False
            RunningUnderLicenseHub = False

            ' m_NumberOfInvalidCPUCodes is shared and this method never resets it. Once more than
            ' five counted failures have built up, every later call returns here, before the user
            ' check. For example, after the counter reaches 6 the next submission is refused
            ' whatever it contains. Only the key-decoding failures further down add to it.
            If m_NumberOfInvalidCPUCodes > 5 Then
                SetErrors.Add("Number of tries execeeded with Invalid License Key, restart " & OEMSettings.OEM_Short_Product_Name & " Services to try again after saving all configurations.")
                FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "Number Of Tries", 1, "Number of tries execeeded with Invalid License Key, restart " & OEMSettings.OEM_Short_Product_Name & " Services to try again after saving all configurations.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                ' Every early exit builds the same two-element shape, with "Error" first and the
                ' message second, so callers can branch on element 0 alone.
                Dim errors02(1) As String
                errors02(0) = "Error"
                errors02(1) = "Number of tries execeeded with Invalid License Key, restart " & OEMSettings.OEM_Short_Product_Name & " Services to try again after saving all configurations."
                Return errors02
            End If

            Dim ErrMsg As String = ""
            ' The user must hold the KillLicense right. ValidUserID fills ErrMsg, and that text is
            ' appended to both the SetErrors entry and the returned message so the caller can see
            ' why access was refused.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "KillLicense", ErrMsg, True) Then
                FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "Security", 1, "Invalid Security Access for Killing License", False, False, "", New System.Diagnostics.StackFrame(0, True))
                SetErrors.Add("Invalid Security Access for Killing License" & vbNewLine & ErrMsg)
                ' The flag records that this check failed, so the next call that passes it writes
                ' a single recovery line.
                m_SystemErrorLicense01 = True
                Dim errors03(1) As String
                errors03(0) = "Error"
                errors03(1) = "Invalid Security Access for Killing License" & vbNewLine & vbNewLine & ErrMsg
                Return errors03
            Else
                ' Every check below follows this pattern. An m_SystemErrorLicense flag remembers a
                ' failure from an earlier call, and the recovery line is logged only on the first
                ' later call that passes the same check, not on every successful call.
                If m_SystemErrorLicense01 Then
                    m_SystemErrorLicense01 = False
                    FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "Security", 1, "Valid User Login", False, False, "")
                End If
            End If

            ' A Nothing Value is rejected by name here. Otherwise DirectCast would pass Nothing on
            ' and GetLength would throw, which would only show up as a generic exception from the
            ' outer handler.
            If Value Is Nothing Then
                FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Info 2", 2, "Error Saving License, License Information was Blank", False, False, "", New System.Diagnostics.StackFrame(0, True))
                SetErrors.Add("Error Saving License, License Information was Blank")
                m_SystemErrorLicense02 = True
                Dim errors04(1) As String
                errors04(0) = "Error"
                errors04(1) = "Error Saving License, License Information was Blank"
                Return errors04
            Else
                If m_SystemErrorLicense02 Then
                    m_SystemErrorLicense02 = False
                    FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Info 2", 2, "License information OK", False, False, "")
                End If
            End If

            ' DirectCast needs Value to already be an Object array. Any other runtime type throws
            ' InvalidCastException into the outer Catch, which returns the exception text instead
            ' of a numbered error. Indexes 0 to 2 are read below, hence the minimum of three
            ' elements; extra elements are ignored.
            Dim ServerContents As Object() = DirectCast(Value, Object())
            If ServerContents.GetLength(0) < 3 Then
                FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Info 3", 3, "Error Saving License, License Information was invalid", False, False, "", New System.Diagnostics.StackFrame(0, True))
                SetErrors.Add("Error Saving License, License Information was invalid. - 1")
                m_SystemErrorLicense03 = True
                Dim errors05(1) As String
                errors05(0) = "Error"
                errors05(1) = "Error Saving License, License Information was Blank"
                Return errors05
            Else
                If m_SystemErrorLicense03 Then
                    m_SystemErrorLicense03 = False
                    FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Info 3", 3, "License information OK", False, False, "")
                End If
            End If

            ' Element 1 must equal a fixed marker string. CType turns a non-string element into
            ' its string form, and a value it cannot convert throws into the outer Catch.
            If CType(ServerContents(1), String) <> "HEKWN37813" Then
                FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Info 4", 4, "Error Saving License, License Information was invalid", False, False, "", New System.Diagnostics.StackFrame(0, True))
                SetErrors.Add("Error Saving License, License Information was invalid. - 2")
                m_SystemErrorLicense04 = True
                Dim errors06(1) As String
                errors06(0) = "Error"
                errors06(1) = "Error Saving License, License Information was Blank"
                Return errors06
            Else
                If m_SystemErrorLicense04 Then
                    m_SystemErrorLicense04 = False
                    FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Info 4", 4, "License information OK", False, False, "")
                End If
            End If


            ' Element 0 is the key format version. CType accepts numbers or numeric text, so both
            ' 3 and "3" pass, while non-numeric text throws into the outer Catch. Versions 0 and 1
            ' are rejected here, so only version 2 and above reach the key parsing.
            Dim Version As Integer = CType(ServerContents(0), Integer)
            If Version < 2 Then
                FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Version", 1, "Error Saving License, License Key version is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                SetErrors.Add("Error Saving License, License Key version is invalid. - 3")
                m_SystemErrorLicense05 = True
                Dim errors07(1) As String
                errors07(0) = "Error"
                errors07(1) = "Error Saving License, License Key version is invalid."
                Return errors07
            Else
                If m_SystemErrorLicense05 Then
                    m_SystemErrorLicense05 = False
                    FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Version", 1, "Version OK", False, False, "")
                End If
            End If


            Dim localLicKey As String
            If Version >= 1 Then
                ' Element 2 is the key text. Surrounding whitespace and every inner space are
                ' removed, so "LIC AB CD" is read as "LICABCD". The untouched element is used
                ' again later as the stored LicenseKey for decoded keys.
                localLicKey = CType(ServerContents(2), String)
                localLicKey = localLicKey.Trim
                localLicKey = localLicKey.Replace(" ", "")

                ' StartsWith is case-sensitive, so a key beginning with lower-case letters is
                ' rejected. This failure does not add to the lockout counter.
                If Not localLicKey.StartsWith("LIC") Then
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key", 1, "Error Saving License, License Key version is invalid.  The License Key should begin with LIC.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                    SetErrors.Add("Error Saving License, License Key version is invalid.  The License Key should begin with LIC.")
                    m_SystemErrorLicense06 = True
                    Dim errors08(1) As String
                    errors08(0) = "Error"
                    errors08(1) = "Error Saving License, License Key version is invalid.  The License Key should begin with LIC."
                    Return errors08
                Else
                    If m_SystemErrorLicense06 Then
                        m_SystemErrorLicense06 = False
                        FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key", 1, "License Key OK", False, False, "")
                    End If
                End If

                ' The three-character prefix is dropped so that every offset below counts from the
                ' first character after it.
                localLicKey = localLicKey.Remove(0, 3)

                ' Every feature flag starts False and is set only by the branch that recognizes
                ' the key. They stay local, so a key that fails a later check leaves the shared
                ' feature fields as they were.
                Dim My_AlarmNET_License As Boolean = False
                Dim My_TrendNET_License As Boolean = False
                Dim My_DataLog_License As Boolean = False
                Dim My_Report_License As Boolean = False
                Dim My_WinFormHMI_License As Boolean = False
                Dim My_DataRoute_License As Boolean = False
                Dim My_WebHMI_License As Boolean = False
                Dim My_UIEngine_License As Boolean = False
                Dim My_Recipe_License As Boolean = False
                Dim My_WebAlarm_License As Boolean = False
                Dim My_WebTrend_License As Boolean = False
                Dim My_OPCClient_License As Boolean = False
                Dim My_OPCGauge_License As Boolean = False
                Dim My_NETDataConnector_License As Boolean = False
                Dim My_WPFHMI_License As Boolean = False
                Dim My_Excel_License As Boolean = False
                Dim My_MTConnect_License As Boolean = False
                Dim My_DeveloperLicense As Boolean = False

                Dim My_Modbus_License As Boolean = False
                Dim My_ABLogix_License As Boolean = False
                Dim My_ABClassic_License As Boolean = False
                Dim My_ABSmart_License As Boolean = False
                Dim My_Siemens_License As Boolean = False
                Dim My_MQTT_License As Boolean = False
                Dim My_Kafka_License As Boolean = False
                Dim My_AWSIoTGateway_License As Boolean = False
                Dim My_REST_License As Boolean = False
                Dim My_PCL_License As Boolean = False
                Dim My_Azure_License As Boolean = False
                Dim My_MCP_License As Boolean = False
                Dim My_Snowflake_License As Boolean = False
                Dim My_SNMP_License As Boolean = False
                Dim My_oBIX_License As Boolean = False
                Dim My_BACnet_License As Boolean = False

                ' Set only by bit 65536 of the decoded feature mask. It decides whether the
                ' expiration date is enforced as a demo limit further down.
                Dim My_Demo2Hour As Boolean = False

                ' Serial text later published as LicenseSerialNumber. It is filled either by the
                ' built-in key branch or by the leading serial field of a decoded key.
                Dim localLicenseSerialNumber As String = ""

                ' True when the key matched the built-in branch. At the end it decides whether
                ' LicenseKey stores the prefix-stripped key or the raw submitted text.
                Dim localBPMTag As Boolean = False

                ' Built-in keys skip every hardware, session and timestamp check. There are five
                ' exact values, plus any key that has a fixed leading tag and a fixed trailing
                ' tag. Each exact value sets its own serial and a fixed feature set; the tagged
                ' form reads its serial and tag limit from the key itself.
                If localLicKey = "BEC_110916_1_2141" Or localLicKey = "BEC_110916_3_2141" Or localLicKey = "BEC_121107_1_2602" Or localLicKey = "BEC_121107_2_2602" Or localLicKey = "BEC_121107_3_2602" Or (localLicKey.StartsWith("BPM_") And localLicKey.EndsWith("_5514")) Then
                    localBPMTag = True
                    ' Default tag limit for built-in keys. One fixed key raises it to 30000, and
                    ' the tagged form replaces it with the number carried in the key when that
                    ' number parses.
                    RestrictedNumberOfTags = 10000
                    ' Each fixed key publishes a fixed serial and grants a set of flags. None of
                    ' these keys turns on the demo flag or any of the higher-numbered protocol
                    ' flags.
                    If localLicKey = "BEC_110916_1_2141" Then
                        localLicenseSerialNumber = "11091612141"
                        My_WinFormHMI_License = True
                        My_NETDataConnector_License = True

                    ElseIf localLicKey = "BEC_110916_3_2141" Then
                        localLicenseSerialNumber = "11091632141"
                        My_DataLog_License = True
                        My_OPCClient_License = True
                        My_WinFormHMI_License = True
                        My_NETDataConnector_License = True
                    ElseIf localLicKey = "BEC_121107_1_2602" Then
                        localLicenseSerialNumber = "12110712602"
                        My_WinFormHMI_License = True
                        My_NETDataConnector_License = True
                    ElseIf localLicKey = "BEC_121107_2_2602" Then
                        localLicenseSerialNumber = "12110722602"
                        My_DataLog_License = True
                        My_OPCClient_License = True
                        My_WinFormHMI_License = True
                        My_NETDataConnector_License = True
                    ElseIf localLicKey = "BEC_121107_3_2602" Then
                        localLicenseSerialNumber = "12110732602"
                        My_DataLog_License = True
                        My_OPCClient_License = True
                        My_WinFormHMI_License = True
                        My_NETDataConnector_License = True
                        RestrictedNumberOfTags = 30000
                    Else
                        ' The AndAlso test repeats the outer condition, because the Else is also
                        ' reached by keys that matched none of the exact values. The serial first
                        ' taken here, the text between the two tags, is later overwritten by
                        ' LicTemp3.
                        If localLicKey.StartsWith("BPM_") AndAlso localLicKey.EndsWith("_5514") Then
                            'BPM_XXXXXX_YYYYY_5514 where XXXXXX is the SN without underscores, YYYYY is the num tags with no underscores
                            localLicenseSerialNumber = localLicKey.Substring(4, localLicKey.Length - 9)
                            My_DataLog_License = True
                            My_OPCClient_License = True
                            My_WinFormHMI_License = True
                            My_NETDataConnector_License = True
                            ' Worked example with a middle part of 123456_500: LicTemp starts as
                            ' 123456_500 followed by the five-character trailing tag, and LicTemp3
                            ' is that same text with every underscore removed.
                            Dim LicTemp As String =
                              localLicKey.Substring(4)

                            Dim LicTemp3 As String =
                                 LicTemp.Replace("_", "")

                            ' Cutting the last five characters removes the trailing tag, including
                            ' its underscore, and leaves 123456_500 in the example.
                            LicTemp = LicTemp.Substring(0, LicTemp.Length - 5)
                            Dim LastUnderScorexLic As Integer

                            ' The tag limit is whatever follows the last remaining underscore, so
                            ' 123456_500 gives 500. With no underscore, LastIndexOf returns -1 and
                            ' the whole remaining text is parsed.
                            LastUnderScorexLic = LicTemp.LastIndexOf("_")
                            Dim TagLimitSTR As String = LicTemp.Substring(LastUnderScorexLic + 1)
                            ' If the text is not a valid Int32, the exception is swallowed and the
                            ' default tag limit set above stays in force.
                            Try
                                RestrictedNumberOfTags = Convert.ToInt32(TagLimitSTR)
                            Catch ex As Exception

                            End Try
                            ' The published serial is therefore the whole key after the leading
                            ' tag with every underscore removed, digits of the trailing tag
                            ' included.
                            localLicenseSerialNumber = LicTemp3
                        End If
                    End If

                    ' Built-in keys never expire. The expiration is pinned to 1 January 2999, and
                    ' the license is marked as a full license, not a demo.
                    ExpirationMonth = 1
                    ExpirationDay = 1
                    ExpirationYear = 2999
                    LicenseDemoMode = False
                    FullyLicensed = True
                    Demo2Hour = False


                Else
                    ' Every other key is a scrambled string, and a Nothing result counts as
                    ' undecodable. From here the key is consumed from the left: each field is read
                    ' from the front and then removed, so each offset is relative to the current
                    ' start and the reads must follow the order in which the fields were packed.
                    localLicKey = DescrambleCode(localLicKey)
                    If localLicKey Is Nothing Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key", 2, "Error Saving License, License Key was Blank.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key was Blank.")
                        m_SystemErrorLicense07 = True
                        ' This and the other decode failures up to the feature mask add to the
                        ' lockout counter checked at the top.
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors09(1) As String
                        errors09(0) = "Error"
                        errors09(1) = "Error Saving License, License Key was Blank"
                        Return errors09
                    Else
                        If m_SystemErrorLicense07 Then
                            m_SystemErrorLicense07 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key", 2, "License Key OK", False, False, "")
                        End If
                    End If


                    Dim lenCode As Integer = localLicKey.Length
                    ' Only an empty decoded string is caught here. The serial length read below
                    ' needs two characters, so a one-character result throws into the outer Catch.
                    If lenCode < 1 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key", 3, "Error Saving License, License Key is invalid length.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid length. - 1")
                        m_SystemErrorLicense08 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors10(1) As String
                        errors10(0) = "Error"
                        errors10(1) = "Error Saving License, License Key was Invalid"
                        Return errors10
                    Else
                        If m_SystemErrorLicense08 Then
                            m_SystemErrorLicense08 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key", 3, "License Key length is OK.", False, False, "")
                        End If
                    End If

                    ' Unlike the later length fields, the serial length is parsed as decimal with
                    ' Convert.ToInt32: "12" means 12 characters here, while the hex lengths below
                    ' would read "12" as 18. Non-digit text throws FormatException into the outer
                    ' Catch, which does not add to the lockout counter.
                    Dim lenCode2 As Integer = Convert.ToInt32(localLicKey.Substring(0, 2))
                    If lenCode2 < 0 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key", 4, "Error Saving License, License Key is invalid length.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid length. - 2")
                        m_SystemErrorLicense09 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors11(1) As String
                        errors11(0) = "Error"
                        errors11(1) = "Error Saving License, License Key was Invalid"
                        Return errors11
                    Else
                        If m_SystemErrorLicense09 Then
                            m_SystemErrorLicense09 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key", 4, "License Key length is OK.", False, False, "")
                        End If
                    End If

                    ' Removing the two length digits leaves the serial number at the front of the
                    ' remaining text.
                    localLicKey = localLicKey.Remove(0, 2)

                    ' The remaining text must be at least as long as the stated serial length, or
                    ' the Substring below would run past its end.
                    If localLicKey.Length < lenCode2 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 10", 10, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 10")
                        m_SystemErrorLicense10 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors12(1) As String
                        errors12(0) = "Error"
                        errors12(1) = "Error Saving License, License Key was Invalid"
                        Return errors12
                    Else
                        If m_SystemErrorLicense10 Then
                            m_SystemErrorLicense10 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 10", 10, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' The serial is taken as plain text, not descrambled. With a length of 05 and
                    ' remaining text ABCDE0A..., the serial is ABCDE and parsing continues at 0A.
                    localLicenseSerialNumber = localLicKey.Substring(0, lenCode2)
                    localLicKey = localLicKey.Remove(0, lenCode2)

                    ' Each one-character guard of this kind only proves that something follows.
                    ' The two-character length read after it still needs a second character, and a
                    ' key that ends too early throws into the outer Catch.
                    If localLicKey.Length < 1 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 11", 11, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 11")
                        m_SystemErrorLicense11 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors13(1) As String
                        errors13(0) = "Error"
                        errors13(1) = "Error Saving License, License Key was Invalid"
                        Return errors13
                    Else
                        If m_SystemErrorLicense11 Then
                            m_SystemErrorLicense11 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 11", 11, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' From here each field is a two-character hex length followed by that many
                    ' characters; for example, 0C announces a 12-character field. This field
                    ' carries the motherboard serial.
                    Dim lengthMBSerial As Integer = ConvertHexToInt32(localLicKey.Substring(0, 2))
                    If lengthMBSerial < 0 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 12", 12, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 12")
                        m_SystemErrorLicense12 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors14(1) As String
                        errors14(0) = "Error"
                        errors14(1) = "Error Saving License, License Key was Invalid"
                        Return errors14
                    Else
                        If m_SystemErrorLicense12 Then
                            m_SystemErrorLicense12 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 12", 12, "License Key is OK.", False, False, "")
                        End If
                    End If
                    localLicKey = localLicKey.Remove(0, 2)

                    ' The length guard is needed because Substring throws when the requested
                    ' length exceeds what remains.
                    If localLicKey.Length < lengthMBSerial Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 13", 13, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 13")
                        m_SystemErrorLicense13 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors15(1) As String
                        errors15(0) = "Error"
                        errors15(1) = "Error Saving License, License Key was Invalid"
                        Return errors15
                    Else
                        If m_SystemErrorLicense13 Then
                            m_SystemErrorLicense13 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 13", 13, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' The motherboard field is descrambled again on its own after being cut out,
                    ' separately from the whole-key descramble above.
                    Dim MBSerialNumber As String = localLicKey.Substring(0, lengthMBSerial)
                    MBSerialNumber = DescrambleCode(MBSerialNumber)
                    localLicKey = localLicKey.Remove(0, lengthMBSerial)

                    ' The local value is fetched with fixed arguments; what those flags select is
                    ' decided inside GetMotherBoardSerialNumber.
                    Dim localMBSerialNumber As String = GetMotherBoardSerialNumber(True, False)

                    Dim foundMB As Boolean = False

                    ' Windows needs an exact match. Other systems use HasCommonSubstring, but only
                    ' when both values are at least eight characters long, so a shorter identifier
                    ' on either side always fails there.
                    If FENREVELSystem.WinOS Then
                        If MBSerialNumber = localMBSerialNumber Then
                            foundMB = True
                        End If
                    Else
                        '2023-05-22:  This allows a license to work for a motherboard id that has a common substring, such as VMWare on ESX Host
                        If MBSerialNumber.Length >= 8 AndAlso localMBSerialNumber.Length >= 8 Then
                            foundMB = HasCommonSubstring(MBSerialNumber, localMBSerialNumber)
                        End If
                    End If

                    If Not foundMB Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 14", 14, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 14")
                        m_SystemErrorLicense14 = True
                        m_NumberOfInvalidCPUCodes += 1
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors16(1) As String
                        errors16(0) = "Error"
                        errors16(1) = "Error Saving License, License Key was Invalid"
                        Return errors16
                    Else
                        If m_SystemErrorLicense14 Then
                            m_SystemErrorLicense14 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 14", 14, "License Key is OK.", False, False, "")
                        End If
                    End If

                    If localLicKey.Length < 1 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 15", 15, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 15")
                        m_SystemErrorLicense15 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors17(1) As String
                        errors17(0) = "Error"
                        errors17(1) = "Error Saving License, License Key was Invalid"
                        Return errors17
                    Else
                        If m_SystemErrorLicense15 Then
                            m_SystemErrorLicense15 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 15", 15, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' BIOS UUID field, with the same hex-length layout as the motherboard field.
                    Dim lengthBiosUUID As Integer = ConvertHexToInt32(localLicKey.Substring(0, 2))

                    If lengthBiosUUID < 0 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 16", 16, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 16")
                        m_SystemErrorLicense16 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors18(1) As String
                        errors18(0) = "Error"
                        errors18(1) = "Error Saving License, License Key was Invalid"
                        Return errors18
                    Else
                        If m_SystemErrorLicense16 Then
                            m_SystemErrorLicense16 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 16", 16, "License Key is OK.", False, False, "")
                        End If
                    End If
                    ' The two length characters are removed only after the sign test, so the field
                    ' text starts at the front for the guard below.
                    localLicKey = localLicKey.Remove(0, 2)

                    If localLicKey.Length < lengthBiosUUID Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 17", 17, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 17")
                        m_SystemErrorLicense17 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors19(1) As String
                        errors19(0) = "Error"
                        errors19(1) = "Error Saving License, License Key was Invalid"
                        Return errors19
                    Else
                        If m_SystemErrorLicense17 Then
                            m_SystemErrorLicense17 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 17", 17, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' The field is descrambled and then removed, leaving the CPU section at the
                    ' front.
                    Dim BiosUUID As String = DescrambleCode(localLicKey.Substring(0, lengthBiosUUID))
                    localLicKey = localLicKey.Remove(0, lengthBiosUUID)

                    Dim localBiosUUID As String = GetBiosUUID(True)


                    ' This is exact string equality on every platform, with no lenient branch like
                    ' the motherboard check has.
                    If BiosUUID <> localBiosUUID Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 18", 18, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 18")
                        m_SystemErrorLicense18 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors20(1) As String
                        errors20(0) = "Error"
                        errors20(1) = "Error Saving License, License Key was Invalid"
                        Return errors20
                    Else
                        If m_SystemErrorLicense18 Then
                            m_SystemErrorLicense18 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 18", 18, "License Key is OK.", False, False, "")
                        End If
                    End If


                    If localLicKey.Length < 1 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 19", 19, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 19")
                        m_SystemErrorLicense19 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors21(1) As String
                        errors21(0) = "Error"
                        errors21(1) = "Error Saving License, License Key was Invalid"
                        Return errors21
                    Else
                        If m_SystemErrorLicense19 Then
                            m_SystemErrorLicense19 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 19", 19, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' CPU identifier field. Same layout, descrambled and compared exactly with
                    ' GetProcessorID(True).
                    Dim lengthCPUID As Integer = ConvertHexToInt32(localLicKey.Substring(0, 2))
                    If lengthCPUID < 0 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 20", 20, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 20")
                        m_SystemErrorLicense20 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors22(1) As String
                        errors22(0) = "Error"
                        errors22(1) = "Error Saving License, License Key was Invalid"
                        Return errors22
                    Else
                        If m_SystemErrorLicense20 Then
                            m_SystemErrorLicense20 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 20", 20, "License Key is OK.", False, False, "")
                        End If
                    End If
                    localLicKey = localLicKey.Remove(0, 2)

                    If localLicKey.Length < lengthCPUID Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 21", 21, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 21")
                        m_SystemErrorLicense21 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors23(1) As String
                        errors23(0) = "Error"
                        errors23(1) = "Error Saving License, License Key was Invalid"
                        Return errors23
                    Else
                        If m_SystemErrorLicense21 Then
                            m_SystemErrorLicense21 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 21", 21, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' As with the BIOS field, the descrambled text must equal the local value
                    ' character for character.
                    Dim CPUID As String = DescrambleCode(localLicKey.Substring(0, lengthCPUID))
                    localLicKey = localLicKey.Remove(0, lengthCPUID)

                    Dim localCPUID As String = GetProcessorID(True)


                    If CPUID <> localCPUID Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 22", 22, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 22")
                        m_SystemErrorLicense22 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors24(1) As String
                        errors24(0) = "Error"
                        errors24(1) = "Error Saving License, License Key was Invalid"
                        Return errors24
                    Else
                        If m_SystemErrorLicense22 Then
                            m_SystemErrorLicense22 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 22", 22, "License Key is OK.", False, False, "")
                        End If
                    End If


                    If localLicKey.Length < 1 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 23", 23, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 23")
                        m_SystemErrorLicense23 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors25(1) As String
                        errors25(0) = "Error"
                        errors25(1) = "Error Saving License, License Key was Invalid"
                        Return errors25
                    Else
                        If m_SystemErrorLicense23 Then
                            m_SystemErrorLicense23 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 23", 23, "License Key is OK.", False, False, "")
                        End If
                    End If


                    ' The MAC section starts with a two-hex-character count of entries. Each entry
                    ' is one hex character giving its length, 0 to 15, followed by that many hex
                    ' digits of a 32-bit value. For example, 02 41A2B 0 reads two entries: 1A2B
                    ' and an empty one.
                    Dim MACCount As Integer = ConvertHexToInt32(localLicKey.Substring(0, 2))
                    Dim MACs() As UInt32

                    ' Only Windows collects local values, through identifierForDrives. Elsewhere
                    ' the list is empty, so no entry can match there.
                    If FENREVELSystem.WinOS Then
                        MACs = identifierForDrives()
                    Else
                        ReDim MACs(-1)
                    End If

                    Dim upperMAC = MACs.GetLength(0)
                    ' The count characters are removed only after the local list is built; the
                    ' first entry's length character is then at the front.
                    localLicKey = localLicKey.Remove(0, 2)

                    Dim foundMAC As Boolean = False

                    ' Every entry is consumed even after a match, because the session field starts
                    ' only once the last entry has been removed. An entry of length 0 uses up just
                    ' its length character.
                    For i = 0 To MACCount - 1
                        Dim lenMAC As Integer = ConvertHexToInt32(localLicKey.Substring(0, 1))
                        localLicKey = localLicKey.Remove(0, 1)
                        If lenMAC > 0 Then
                            ' ConvertHexToUInt32 receives at most 15 hex digits here. Whether more
                            ' than eight fit is decided by that function, and a failure throws
                            ' into the outer Catch.
                            Dim testMAC As UInt32 = ConvertHexToUInt32(localLicKey.Substring(0, lenMAC))
                            For j = 0 To MACs.GetLength(0) - 1
                                ' A zero value never counts as a match, so a key that lists only
                                ' zero entries cannot pass this check on Windows.
                                If MACs(j) = testMAC And testMAC <> 0 Then
                                    foundMAC = True
                                    Exit For
                                End If
                            Next
                            localLicKey = localLicKey.Remove(0, lenMAC)
                        End If
                    Next

                    ' Linux passes this check whatever the entries hold. A system that is neither
                    ' Windows nor Linux has an empty local list and no override, so it is rejected
                    ' here.
                    If FENREVELSystem.LinuxOS Then
                        foundMAC = True
                    End If

                    If Not foundMAC Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 24", 24, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 24")
                        m_SystemErrorLicense24 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors26(1) As String
                        errors26(0) = "Error"
                        errors26(1) = "Error Saving License, License Key was Invalid"
                        Return errors26
                    Else
                        If m_SystemErrorLicense24 Then
                            m_SystemErrorLicense24 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 24", 24, "License Key is OK.", False, False, "")
                        End If
                    End If

                    'Find Session Instance GUID
                    Dim sessionGUIDBytesHex As String = localLicKey.Substring(0, 2)
                    localLicKey = localLicKey.Remove(0, 2)
                    ' The session field has a hex length prefix. Unlike the hardware fields, it is
                    ' neither descrambled nor guarded for length, so a length beyond the remaining
                    ' text throws into the outer Catch.
                    Dim sessionGUIDBytes As Integer = ConvertHexToInt32(sessionGUIDBytesHex)

                    Dim sessionGUID As String = localLicKey.Substring(0, sessionGUIDBytes)
                    localLicKey = localLicKey.Remove(0, sessionGUIDBytes)

                    ' SessionGUIDForLicenseCode is shared state, and the key must carry its
                    ' current value exactly. After a demo key is accepted below, the value is
                    ' replaced, so that same key cannot pass this check again.
                    If sessionGUID <> SessionGUIDForLicenseCode Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Activation", 1, "Error Saving " & vbNewLine & "Do not restart services after requesting a manual activation." & vbNewLine & "Please process manual activation again.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, Do not restart services after requesting a manual activation." & vbNewLine & "Please process manual activation again.")
                        m_SystemErrorLicense25 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors27(1) As String
                        errors27(0) = "Error"
                        errors27(1) = "Error Saving " & vbNewLine & "Do not restart services after requesting a manual activation." & vbNewLine & "Please process manual activation again."
                        Return errors27
                    Else
                        If m_SystemErrorLicense25 Then
                            m_SystemErrorLicense25 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Activation", 1, "License activation instance OK", False, False, "")
                        End If
                    End If

                    ' Two characters are required for the length of the feature mask field that
                    ' follows.
                    If localLicKey.Length < 2 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 26", 26, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 26")
                        m_SystemErrorLicense26 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors28(1) As String
                        errors28(0) = "Error"
                        errors28(1) = "Error Saving License, License Key was Invalid"
                        Return errors28
                    Else
                        If m_SystemErrorLicense26 Then
                            m_SystemErrorLicense26 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 26", 26, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' This field holds the feature bit mask as hex text. It is not descrambled,
                    ' and its value is reused here only to set flags, not as the published serial.
                    Dim lengthSerialNumber As Integer = ConvertHexToInt32(localLicKey.Substring(0, 2))

                    If lengthSerialNumber < 0 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 27", 27, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 27")
                        m_SystemErrorLicense27 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors29(1) As String
                        errors29(0) = "Error"
                        errors29(1) = "Error Saving License, License Key was Invalid"
                        Return errors29
                    Else
                        If m_SystemErrorLicense27 Then
                            m_SystemErrorLicense27 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 27", 27, "License Key is OK.", False, False, "")
                        End If
                    End If
                    localLicKey = localLicKey.Remove(0, 2)

                    If localLicKey.Length < lengthSerialNumber Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 28", 28, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 28")
                        m_SystemErrorLicense28 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors30(1) As String
                        errors30(0) = "Error"
                        errors30(1) = "Error Saving License, License Key was Invalid"
                        Return errors30
                    Else
                        If m_SystemErrorLicense28 Then
                            m_SystemErrorLicense28 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 28", 28, "License Key is OK.", False, False, "")
                        End If
                    End If

                    Dim SerialNumber As String = localLicKey.Substring(0, lengthSerialNumber)
                    localLicKey = localLicKey.Remove(0, lengthSerialNumber)

                    ' Worked example: mask text 30 is 48, which has bits 16 and 32 set. That turns
                    ' on My_WinFormHMI_License and My_OPCGauge_License from bit 16, and
                    ' My_DataRoute_License from bit 32.
                    Dim serialNumberInt64 As Int64 = ConvertHexToInt64(SerialNumber)

                    If serialNumberInt64 < 0 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 29", 29, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 29")
                        m_SystemErrorLicense29 = True
                        m_NumberOfInvalidCPUCodes += 1
                        Dim errors31(1) As String
                        errors31(0) = "Error"
                        errors31(1) = "Error Saving License, License Key was Invalid"
                        Return errors31
                    Else
                        If m_SystemErrorLicense29 Then
                            m_SystemErrorLicense29 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 29", 29, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' Each test ANDs the mask with one power of two, from 1 up to 17179869184.
                    ' Flags are only ever switched on, never off, so a flag reachable from two
                    ' bits, such as My_OPCGauge_License from 16 or 4096, is on if either bit is
                    ' set. Bits above 17179869184 are not tested.
                    Dim checki As Int64 = 1

                    If (serialNumberInt64 And checki) <> 0 Then
                        My_AlarmNET_License = True
                    End If
                    checki = 2
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_TrendNET_License = True
                    End If
                    checki = 4
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_DataLog_License = True
                    End If
                    checki = 8
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_Report_License = True
                    End If
                    checki = 16
                    If (serialNumberInt64 And checki) <> 0 Then
                        ' Bit 16 grants two flags together, and My_OPCGauge_License can also come
                        ' from bit 4096 on its own.
                        My_WinFormHMI_License = True
                        My_OPCGauge_License = True

                    End If
                    checki = 32
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_DataRoute_License = True
                    End If
                    checki = 64
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_WebHMI_License = True
                    End If
                    checki = 128
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_Recipe_License = True
                    End If
                    checki = 256
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_NETDataConnector_License = True
                    End If
                    checki = 512
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_WebAlarm_License = True
                    End If
                    checki = 1024
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_WebTrend_License = True
                    End If
                    checki = 2048
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_OPCClient_License = True
                    End If
                    checki = 4096
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_OPCGauge_License = True
                    End If
                    checki = 8192
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_WPFHMI_License = True
                    End If
                    checki = 16384
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_Excel_License = True
                    End If
                    checki = 32768
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_DeveloperLicense = True
                    End If
                    ' Bit 65536 grants no feature. It switches on the demo handling further down,
                    ' where the expiration date becomes a hard limit.
                    checki = 65536
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_Demo2Hour = True
                    End If

                    checki = 131072
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_Modbus_License = True
                    End If

                    checki = 262144
                    If (serialNumberInt64 And checki) <> 0 Then
                        ' Bit 262144 sets two flags at once, and My_ABSmart_License can also come
                        ' from bit 536870912 alone.
                        My_ABLogix_License = True
                        My_ABSmart_License = True
                    End If

                    checki = 524288
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_ABClassic_License = True
                    End If

                    checki = 1048576
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_Siemens_License = True
                    End If

                    checki = 2097152
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_MQTT_License = True
                    End If
                    checki = 4194304
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_AWSIoTGateway_License = True
                    End If
                    checki = 8388608
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_REST_License = True
                    End If
                    checki = 16777216
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_PCL_License = True
                    End If
                    checki = 33554432
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_Azure_License = True
                    End If
                    checki = 67108864
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_MTConnect_License = True
                    End If

                    checki = 134217728
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_Kafka_License = True
                    Else
                        My_Kafka_License = False
                    End If

                    checki = 268435456
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_UIEngine_License = True
                    End If

                    checki = 536870912
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_ABSmart_License = True
                    End If

                    checki = 1073741824
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_MCP_License = True
                    End If

                    ' This and the following constants exceed the Int32 range. checki is declared
                    ' Int64 so that these tests reach the upper bits of the mask.
                    checki = 2147483648
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_Snowflake_License = True
                    End If

                    checki = 4294967296
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_SNMP_License = True
                    End If

                    checki = 8589934592
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_BACnet_License = True
                    End If

                    checki = 17179869184
                    If (serialNumberInt64 And checki) <> 0 Then
                        My_oBIX_License = True
                    End If

                    ' From this check onward failures no longer add to m_NumberOfInvalidCPUCodes.
                    ' A key rejected only for its limits, dates or timestamp never counts toward
                    ' the lockout.
                    If localLicKey.Length < 1 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 30", 30, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 30")
                        m_SystemErrorLicense30 = True
                        Dim errors32(1) As String
                        errors32(0) = "Error"
                        errors32(1) = "Error Saving License, License Key was Invalid"
                        Return errors32
                    Else
                        If m_SystemErrorLicense30 Then
                            m_SystemErrorLicense30 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 30", 30, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' Tag limit field. Unlike the hardware fields, its length must be at least 1,
                    ' so an empty field is rejected instead of producing an empty value.
                    Dim lenglenNum As Integer = ConvertHexToInt32(localLicKey.Substring(0, 2))
                    If lenglenNum < 1 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 31", 31, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 31")
                        m_SystemErrorLicense31 = True
                        Dim errors33(1) As String
                        errors33(0) = "Error"
                        errors33(1) = "Error Saving License, License Key was Invalid"
                        Return errors33
                    Else
                        If m_SystemErrorLicense31 Then
                            m_SystemErrorLicense31 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 31", 31, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' After the length characters are removed, the guard makes sure the whole
                    ' announced field is present before it is cut out.
                    localLicKey = localLicKey.Remove(0, 2)
                    If localLicKey.Length < lenglenNum Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 32", 32, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 32")
                        m_SystemErrorLicense32 = True
                        Dim errors34(1) As String
                        errors34(0) = "Error"
                        errors34(1) = "Error Saving License, License Key was Invalid"
                        Return errors34
                    Else
                        If m_SystemErrorLicense32 Then
                            m_SystemErrorLicense32 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 32", 32, "License Key is OK.", False, False, "")
                        End If
                    End If

                    Dim HexNumTags As String = localLicKey.Substring(0, lenglenNum)
                    localLicKey = localLicKey.Remove(0, lenglenNum)
                    ' The field is descrambled and read as hex; for example, a descrambled 2710
                    ' gives a limit of 10000 tags.
                    Dim LimitNumOfTags = DescrambleCode(HexNumTags)
                    RestrictedNumberOfTags = ConvertHexToInt32(LimitNumOfTags)


                    ' The shared RestrictedNumberOfTags is assigned before this sign test, so the
                    ' parsed value is already in place when the test rejects it.
                    If RestrictedNumberOfTags < 0 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 33", 33, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 33")
                        m_SystemErrorLicense33 = True
                        Dim errors35(1) As String
                        errors35(0) = "Error"
                        errors35(1) = "Error Saving License, License Key was Invalid"
                        Return errors35
                    Else
                        If m_SystemErrorLicense33 Then
                            m_SystemErrorLicense33 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 33", 33, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' The client limit field uses the same hex-length layout but has no length
                    ' guards of its own, so a key that ends too early throws into the outer Catch.
                    Dim lenHexClientCnt As String = localLicKey.Substring(0, 2)
                    localLicKey = localLicKey.Remove(0, 2)
                    Dim ClientCntLen As Integer = ConvertHexToInt32(lenHexClientCnt)
                    Dim HexClientCnt As String = localLicKey.Substring(0, ClientCntLen)
                    localLicKey = localLicKey.Remove(0, ClientCntLen)
                    Dim LimitNumOfClients = DescrambleCode(HexClientCnt)
                    ' As with the tag limit, the shared RestrictedNumberOfClients is assigned
                    ' before its sign test.
                    RestrictedNumberOfClients = ConvertHexToInt32(LimitNumOfClients)

                    If RestrictedNumberOfClients < 0 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 34", 34, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 34")
                        m_SystemErrorLicense34 = True
                        Dim errors36(1) As String
                        errors36(0) = "Error"
                        errors36(1) = "Error Saving License, License Key was Invalid"
                        Return errors36
                    Else
                        If m_SystemErrorLicense34 Then
                            m_SystemErrorLicense34 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 34", 34, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' The client names field is cut out so that the packed expiration date starts
                    ' at the front. Its decode still throws into the outer Catch if the text
                    ' cannot be read.
                    Dim lenClientNames As String = localLicKey.Substring(0, 2)
                    localLicKey = localLicKey.Remove(0, 2)
                    Dim ClientNamesLen As Integer = ConvertHexToInt32(lenClientNames)
                    Dim ClientNames As String = localLicKey.Substring(0, ClientNamesLen)
                    localLicKey = localLicKey.Remove(0, ClientNamesLen)
                    ConvertHexToInt32(DescrambleCode(ClientNames))


                    ' Six characters cover the packed expiration date read next: one hex character
                    ' for the month, two for the day and three for the year. The timestamp after
                    ' it is not covered by this length check.
                    If localLicKey.Length < 6 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 35", 35, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 35")
                        m_SystemErrorLicense35 = True
                        Dim errors37(1) As String
                        errors37(0) = "Error"
                        errors37(1) = "Error Saving License, License Key was Invalid"
                        Return errors37
                    Else
                        If m_SystemErrorLicense35 Then
                            m_SystemErrorLicense35 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 35", 35, "License Key is OK.", False, False, "")
                        End If
                    End If


                    ' Worked example: C1F7EE gives month C = 12, day 1F = 31 and year 7EE = 2030.
                    ' One hex character caps the month at 15 and three cap the year at 4095; a
                    ' real calendar date is enforced only in the demo branch.
                    Dim monthl As String = localLicKey.Substring(0, 1)
                    localLicKey = localLicKey.Remove(0, 1)

                    ' The expiration fields are shared and written straight away, before the
                    ' timestamp and demo checks that follow.
                    ExpirationMonth = ConvertHexToInt32(monthl)

                    Dim dayl As String = localLicKey.Substring(0, 2)
                    localLicKey = localLicKey.Remove(0, 2)

                    ExpirationDay = ConvertHexToInt32(dayl)

                    Dim yearl As String = localLicKey.Substring(0, 3)
                    localLicKey = localLicKey.Remove(0, 3)

                    ExpirationYear = ConvertHexToInt32(yearl)

                    ' The last field is a hex length followed by a hex count of DateTime ticks, in
                    ' 100-nanosecond units from 1 January 0001. Ticks outside the DateTime range
                    ' make the constructor throw into the outer Catch.
                    Dim timelen As Integer = ConvertHexToInt32(localLicKey.Substring(0, 2))
                    localLicKey = localLicKey.Remove(0, 2)

                    Dim lDateTimeLong As Int64 = ConvertHexToInt64(localLicKey.Substring(0, timelen))
                    Dim lDateTime As New DateTime(lDateTimeLong)
                    Dim upTime As DateTime = DateTime.UtcNow
                    ' The key is accepted only if the carried moment lies within 14 days either
                    ' side of the current UTC time. A machine clock more than 14 days away from
                    ' that moment rejects an otherwise valid key.
                    Dim sinceDateTime As System.TimeSpan = upTime.Subtract(lDateTime)

                    If sinceDateTime.TotalDays > 14 Or sinceDateTime.TotalDays < -14 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 36", 36, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        SetErrors.Add("Error Saving License, License Key is invalid. - 36")
                        m_SystemErrorLicense36 = True
                        Dim errors38(1) As String
                        errors38(0) = "Error"
                        errors38(1) = "Error Saving License - Invalid Key"
                        Return errors38
                    Else
                        If m_SystemErrorLicense36 Then
                            m_SystemErrorLicense36 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 36", 36, "License Key is OK.", False, False, "")
                        End If
                    End If

                    ' For demo keys the expiration fields must form a real date. An impossible
                    ' one, such as month 13 or day 0, makes the Date constructor throw, and that
                    ' is handled as check 39, which disables the license.
                    If My_Demo2Hour Then
                        Try
                            LicenseDemoDate = New Date(ExpirationYear, ExpirationMonth, ExpirationDay)

                            ' The demo date must lie in the future. The date has no time part, so
                            ' the test fails from midnight at the start of that day, compared
                            ' against UtcNow.
                            If LicenseDemoDate > Date.UtcNow Then

                                If m_SystemErrorLicense37 Then
                                    m_SystemErrorLicense37 = False
                                    FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 37", 37, "License Key is OK.", False, False, "")
                                End If

                                Dim daysleft As System.TimeSpan
                                daysleft = LicenseDemoDate.Subtract(Date.UtcNow)

                                ' The demo may run at most 733 days ahead. A later date is
                                ' rejected, and DisableLicense runs before the error is returned.
                                If daysleft.TotalDays > 733 Then
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 38", 38, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                    SetErrors.Add("Error Saving License, License Key is invalid. - 38")
                                    m_SystemErrorLicense38 = True
                                    DisableLicense()
                                    Dim errors39(1) As String
                                    errors39(0) = "Error"
                                    errors39(1) = "Error Saving License, License Key was Invalid"
                                    Return errors39
                                Else
                                    If m_SystemErrorLicense38 Then
                                        m_SystemErrorLicense38 = False
                                        FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 38", 38, "License Key is OK.", False, False, "")
                                    End If
                                End If
                                ' A valid demo sets LicenseDemoMode and leaves FullyLicensed and
                                ' Demo2Hour as they were. The session value is replaced with a
                                ' fresh upper-case string taken from a new GUID, so a resubmitted
                                ' copy of this key fails the session check.
                                LicenseDemoMode = True
                                SessionGUIDForLicenseCode = ExtractCharsAndDigits(System.Guid.NewGuid.ToString).ToUpper
                            Else
                                FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 37", 37, "Error Saving License, License Key is invalid.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                SetErrors.Add("Error Saving License, License Key is invalid. - 37")
                                m_SystemErrorLicense37 = True
                                ' A past demo date also calls DisableLicense. The shared fields
                                ' assigned during parsing, such as the limits and expiration, stay
                                ' as written.
                                DisableLicense()
                                Dim errors40(1) As String
                                errors40(0) = "Error"
                                errors40(1) = "Error Saving License, License Key was Invalid"
                                Return errors40
                            End If

                            ' Reached only after a demo key passes, so the recovery line for check
                            ' 39 is written only on that path.
                            If m_SystemErrorLicense39 Then
                                m_SystemErrorLicense39 = False
                                FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 39", 39, "License Key is OK.", False, False, "")
                            End If
                        Catch ex As Exception
                            ' Exceptions from the date construction or from DisableLicense are
                            ' caught here and turned into a numbered error, unlike parse errors,
                            ' which reach the outer handler.
                            FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "License Key 39", 39, "Error Saving License, License Key is invalid. Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                            SetErrors.Add("Error Saving License, License Key is invalid. - 39 : Exception: " & ex.Message)
                            m_SystemErrorLicense39 = True
                            DisableLicense()
                            Dim errors41(1) As String
                            errors41(0) = "Error"
                            errors41(1) = "Error Saving License, License Key was Invalid"
                            Return errors41
                        End Try
                    Else

                        ' A non-demo key passes all three demo checks by definition, so earlier
                        ' failure flags 37 to 39 are cleared here with their recovery lines.
                        If m_SystemErrorLicense37 Then
                            m_SystemErrorLicense37 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 37", 37, "License Key is OK.", False, False, "")
                        End If
                        If m_SystemErrorLicense38 Then
                            m_SystemErrorLicense38 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 38", 38, "License Key is OK.", False, False, "")
                        End If
                        If m_SystemErrorLicense39 Then
                            m_SystemErrorLicense39 = False
                            FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "License Key 39", 39, "License Key is OK.", False, False, "")
                        End If

                        ' Non-demo decoded keys become full licenses. The expiration fields read
                        ' from the key stay assigned but are not enforced in this method.
                        LicenseDemoMode = False
                        FullyLicensed = True
                        Demo2Hour = False


                    End If
                End If
                ' Built-in keys store the key text after the prefix was removed. Decoded keys
                ' store element 2 exactly as submitted, before trimming and space removal.
                If localBPMTag Then
                    LicenseKey = localLicKey
                Else
                    LicenseKey = CType(ServerContents(2), String)
                End If


                ' Only now, with every check passed, are the local feature flags copied to the
                ' shared fields. Every flag is assigned, so a feature granted by an earlier
                ' license is switched off if this key lacks it.
                AlarmNET_License = My_AlarmNET_License
                TrendNET_License = My_TrendNET_License
                DataLog_License = My_DataLog_License
                Report_License = My_Report_License
                WinFormHMI_License = My_WinFormHMI_License
                DataRoute_License = My_DataRoute_License
                WebHMI_License = My_WebHMI_License
                UIEngine_License = My_UIEngine_License
                Recipe_License = My_Recipe_License
                WebAlarm_License = My_WebAlarm_License
                WebTrend_License = My_WebTrend_License
                OPCClient_License = My_OPCClient_License
                OPCGauge_License = My_OPCGauge_License
                NETDataConnector_License = My_NETDataConnector_License
                WPFHMI_License = My_WPFHMI_License
                Excel_License = My_Excel_License
                DeveloperLicense = My_DeveloperLicense

                Modbus_License = My_Modbus_License
                ABLogix_License = My_ABLogix_License
                ABClassic_License = My_ABClassic_License
                ABSmart_License = My_ABSmart_License
                Siemens_License = My_Siemens_License
                MQTT_License = My_MQTT_License
                Kafka_License = My_Kafka_License
                AWSIoTGateway_License = My_AWSIoTGateway_License
                REST_License = My_REST_License
                PCL_License = My_PCL_License
                Azure_License = My_Azure_License
                MCP_License = My_MCP_License
                Snowflake_License = My_Snowflake_License
                SNMP_License = My_SNMP_License
                m_oBIX_License = My_oBIX_License
                MTConnect_License = My_MTConnect_License
                BACnet_License = My_BACnet_License

                ' For decoded keys this is the plain serial field read near the start; for tagged
                ' built-in keys it is the underscore-free text described above.
                LicenseSerialNumber = localLicenseSerialNumber

                ' SummarizeLicense runs after all shared fields above are assigned, and the save
                ' comes before the load, so the load follows what this call saved.
                SummarizeLicense()

                SaveLicenseFile(True, LicenseDemoMode)

                ' Passed as a local variable, so nothing LoadLicenseFile does with it reaches the
                ' shared state through this name; its value here is False.
                Dim localNoVerifyFlag As Boolean = False

                LoadLicenseFile(localNoVerifyFlag)

                'Check Serial Number
                If Not VerifyValidSerialNumber() Then
                    ' The serial check runs after the license file has already been saved and
                    ' loaded. A failure calls DisableLicense and logs check 40.
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "License", "Save Key", "Serial Number", 1, "Error Saving License, Invalid Serial Number", False, False, "", New System.Diagnostics.StackFrame(0, True))
                    SetErrors.Add("Error Saving License, Invalid Serial Number")
                    m_SystemErrorLicense40 = True
                    DisableLicense()
                    Dim errors42(1) As String
                    errors42(0) = "Error"
                    ' The returned message names LicenseSerialNumber and appends the OEM renewal
                    ' contact text, unlike the generic key errors above.
                    errors42(1) = "Error saving license, Software Maintenance for Serial Number " & LicenseSerialNumber & " has expired.  " & OEMSettings.OEM_Contact_Company_for_Maintenance_Renewal
                    Return errors42
                Else
                    If m_SystemErrorLicense40 Then
                        m_SystemErrorLicense40 = False
                        FENREVELLogs.LogSystemError(0, False, "License", "Save Key", "Serial Number", 1, "Serial Number OK", False, False, "")
                    End If
                End If

                'End of Serial Number Check

            End If

            ' Built-in keys and fully checked decoded keys both finish here with a single-element
            ' array.
            Dim SuccessMessage(0) As String
            SuccessMessage(0) = "Success"

            Return SuccessMessage
        Catch ex As Exception
            ' Any exception not caught above ends here: Substring bounds, numeric parsing, casts,
            ' or a failure inside a called routine. It is added to SetErrors but not logged, does
            ' not change any m_SystemErrorLicense flag and does not add to the lockout counter.
            Dim errors43(1) As String
            errors43(0) = "Error"
            errors43(1) = "Error saving license. Exception: " & ex.Message
            ' The SetErrors text says "Main Exception", which sets it apart from the exception
            ' caught in the demo branch, while the returned message stays shorter.
            SetErrors.Add("Error saving license. Main Exception: " & ex.Message)
            Return errors43
        End Try

    End Function


End Class
