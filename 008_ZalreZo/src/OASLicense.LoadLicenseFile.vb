' Reads the licence file one serialized object at a time, rejects it if it is malformed or was
' written on another machine or installation, and otherwise copies a string of 0/1 flag characters
' into the licence fields. Each rejection goes through LoadFailed, which adds the message to
' LoadErrors, sets one of two error flags and logs with the caller's stack frame. A later
' successful load clears those flags and logs one OK entry for each. A demo licence must then pass
' a time check. A file granting anything beyond developer mode must also pass
' VerifyValidSerialNumber before SummarizeLicense and GenOptionsString run.
Imports System.Runtime.Serialization.Formatters.Binary

Partial Friend Class OASLicense

    ''' <summary>
    ''' Reads the licence file that SaveLicenseFile writes (OEM_LicenseFile in configFilesDir,
    ''' version 38, same field order), checks that it belongs to this machine and was not altered,
    ''' and sets the licence fields from it. A missing, unreadable or foreign file changes nothing:
    ''' the engine keeps the state it starts with (developer mode, nothing licensed). A demo whose
    ''' time is over is disabled and saved, and StartInDemoMode comes back True so that the caller
    ''' reads the file again. Returns True when the file holds a full or a demo licence.
    ''' </summary>
    Friend Shared Function LoadLicenseFile(ByRef StartInDemoMode As Boolean) As Boolean
        ' Reset first so that only the expired-demo path hands True back to the caller.
        StartInDemoMode = False
        LoadErrors.Clear()
        Dim FileName As String = OASSystem.configFilesDir & Path.DirectorySeparatorChar & OEMSettings.OEM_LicenseFile
        ' A missing file is recorded only in LoadErrors; unlike LoadFailed, it sets no error flag
        ' and writes no log entry.
        If Not File.Exists(FileName) Then
            LoadErrors.Add("No license file " & FileName)
            Return False
        End If

        Dim RayNum, MotherBoardHex, BiosUUID, SerialNumber, Key, DateString, SavedString As String
        Dim Tags, Clients, ExpMonth, ExpDay, ExpYear, RandomNumber As Integer
        Dim Drives As New List(Of UInteger)
        Try
            Using InStream As New FileStream(FileName, FileMode.Open, FileAccess.Read)
                Dim formatter As New BinaryFormatter With {.Binder = TypeOnlyBinder.Default}
                ' Each Deserialize call consumes exactly one object, so reads must follow the
                ' written order. The discarded reads below keep every later field aligned.
                Dim iVersion As Integer = CInt(formatter.Deserialize(InStream))
                If iVersion <> 38 Then
                    Return LoadFailed(1, "License file version " & iVersion & " is not supported.")
                End If
                RayNum = DecryptLicenseString(New ClassSecEncrypt("h32DGgwhewtr257gsDGhwet2y5Dewht").DecryptData(CStr(formatter.Deserialize(InStream))))
                formatter.Deserialize(InStream) ' motherboard serial (its encrypted full form below is checked)
                formatter.Deserialize(InStream)
                formatter.Deserialize(InStream)
                SerialNumber = CStr(formatter.Deserialize(InStream))
                Tags = CInt(formatter.Deserialize(InStream))
                Clients = CInt(formatter.Deserialize(InStream))
                For i As Integer = 1 To 7
                    formatter.Deserialize(InStream) ' slots no longer used
                Next
                ExpMonth = CInt(formatter.Deserialize(InStream))
                ExpDay = CInt(formatter.Deserialize(InStream))
                ExpYear = CInt(formatter.Deserialize(InStream))
                Key = CStr(formatter.Deserialize(InStream))
                formatter.Deserialize(InStream) ' developer licence limit, no longer used
                RandomNumber = CInt(formatter.Deserialize(InStream))
                DateString = DecryptLicenseString(New ClassSecEncrypt("CDSFhtehah3258hsaDFHkhw").DecryptData(CStr(formatter.Deserialize(InStream))))
                SavedString = DecryptLicenseString(New ClassSecEncrypt("sNe346Nd46ds523Jdew3Nt3").DecryptData(CStr(formatter.Deserialize(InStream))))
                MotherBoardHex = New ClassSecEncrypt("agn4thhghngKWLjjqrtn").DecryptData(CStr(formatter.Deserialize(InStream)))
                ' A count of 0 leaves Drives empty, and the BIOS field is read right after it.
                Dim DriveCount As Integer = CInt(formatter.Deserialize(InStream))
                For i As Integer = 0 To DriveCount - 1
                    Drives.Add(CUInt(formatter.Deserialize(InStream)))
                Next
                BiosUUID = New ClassSecEncrypt("ah42ihgha84t83h3324hgqh4").DecryptData(CStr(formatter.Deserialize(InStream)))
            End Using
        Catch ex As Exception
            Return LoadFailed(1, "License file could not be read: " & ex.Message)
        End Try

        ' The file must be whole and unaltered.
        If RayNum.Length < 36 OrElse RayNum.Trim("01".ToCharArray) <> "" Then
            ' Flag later reads positions 0 to 35, so at least 36 characters are needed. Trim
            ' strips only leading and trailing 0s and 1s, so any other character stops it and
            ' leaves a non-empty remainder.
            Return LoadFailed(1, "License file is invalid.")
        End If
        ' The stored string must be the year in four digits, then month and day in two each.
        ' ExpYear 5, ExpMonth 3 and ExpDay 7 must give "00050307".
        If DateString <> ExpYear.ToString("0000") & ExpMonth.ToString("00") & ExpDay.ToString("00") Then
            Return LoadFailed(1, "License file expiration is invalid.")
        End If

        ' The file must belong to this machine: motherboard, BIOS, a fixed drive and the number
        ' stored beside it when it was written.
        Dim localMotherBoard As String = GetMotherBoardSerialNumber(True, False)
        Dim foundMB As Boolean
        ' Windows requires an exact match. Elsewhere HasCommonSubstring is used when both values
        ' have at least 8 characters; shorter values fall back to equality.
        If OASSystem.WinOS Then
            foundMB = MotherBoardHex = localMotherBoard
        ElseIf MotherBoardHex.Length >= 8 AndAlso localMotherBoard.Length >= 8 Then
            foundMB = HasCommonSubstring(MotherBoardHex, localMotherBoard)
        Else
            foundMB = MotherBoardHex = localMotherBoard
        End If
        ' Linux passes without a drive check. On Windows, any nonzero stored ID found among the
        ' local drives passes, and so do two empty lists. On any other system this stays False and
        ' the load fails.
        Dim foundDrive As Boolean = OASSystem.LinuxOS
        If OASSystem.WinOS Then
            Dim localDrives() As UInteger = identifierForDrives()
            foundDrive = Drives.Count = 0 AndAlso localDrives.Length = 0
            For Each d As UInteger In Drives
                If d <> 0 AndAlso Array.IndexOf(localDrives, d) >= 0 Then foundDrive = True
            Next
        End If
        ' Error number 2 marks a file that was read correctly but belongs elsewhere; number 1
        ' marks an unreadable or malformed file.
        If Not foundMB OrElse Not foundDrive OrElse BiosUUID <> GetBiosUUID(True) Then
            Return LoadFailed(2, "License file does not belong to this computer.")
        End If
        If RandomNumber <> LastUsedRandomLicenseNumberFromReg(False) Then
            Return LoadFailed(2, "License file does not match this installation.")
        End If

        ' A position is True only when it holds "1". Index 15 is developer mode, 16 is demo and 17
        ' is full licence.
        Dim Flag = Function(position As Integer) RayNum(position) = "1"c
        AlarmNET_License = Flag(0) : TrendNET_License = Flag(1) : DataLog_License = Flag(2) : Report_License = Flag(3)
        WinFormHMI_License = Flag(4) : WebHMI_License = Flag(5) : DataRoute_License = Flag(6) : Recipe_License = Flag(7)
        NETDataConnector_License = Flag(8) : WebAlarm_License = Flag(9) : WebTrend_License = Flag(10)
        OPCClient_License = Flag(11) : OPCGauge_License = Flag(12) : WPFHMI_License = Flag(13) : Excel_License = Flag(14)
        DeveloperLicense = Flag(15) : LicenseDemoMode = Flag(16) : FullyLicensed = Flag(17)
        Modbus_License = Flag(18) : ABLogix_License = Flag(19) : ABClassic_License = Flag(20) : Siemens_License = Flag(21)
        MQTT_License = Flag(22) : AWSIoTGateway_License = Flag(23) : REST_License = Flag(24) : PCL_License = Flag(25)
        Azure_License = Flag(26) : MTConnect_License = Flag(27) : Kafka_License = Flag(28) : UIEngine_License = Flag(29)
        ABSmart_License = Flag(30) : MCP_License = Flag(31) : Snowflake_License = Flag(32) : SNMP_License = Flag(33)
        m_oBIX_License = Flag(34) : BACnet_License = Flag(35)
        Demo2Hour = False
        LicenseSerialNumber = SerialNumber
        RestrictedNumberOfTags = Tags
        RestrictedNumberOfClients = Clients
        ExpirationMonth = ExpMonth : ExpirationDay = ExpDay : ExpirationYear = ExpYear
        LicenseKey = Key
        ' The flags are set by earlier LoadFailed calls. Each one is cleared here and logged as
        ' recovered exactly once.
        If m_SystemErrorLoadLicense01 Then
            m_SystemErrorLoadLicense01 = False
            OASLogs.LogSystemError(0, False, "License", "Loading", "Error 01", 1, "License file OK", False, False, "")
        End If
        If m_SystemErrorLoadLicense02 Then
            m_SystemErrorLoadLicense02 = False
            OASLogs.LogSystemError(0, False, "License", "Loading", "Error 02", 1, "License file OK", False, False, "")
        End If

        If LicenseDemoMode Then
            ' Same limits as when a demo key is set, and the clock may not stand before the last save.
            Dim SavedAt As DateTime
            ' ClockBack is True only when SavedString parses and the save time minus 26 hours is
            ' still later than now. An unparsable string gives False.
            Dim ClockBack As Boolean = DateTime.TryParseExact(SavedString, "yyyyMMddHHmm", Nothing, Globalization.DateTimeStyles.None, SavedAt) AndAlso SavedAt.AddHours(-26) > DateTime.Now
            Try
                ' An impossible date such as month 13 throws. The fallback puts it far in the
                ' past, so it counts as expired.
                LicenseDemoDate = New DateTime(ExpirationYear, ExpirationMonth, ExpirationDay)
            Catch
                LicenseDemoDate = DateTime.UtcNow.AddYears(-1000)
            End Try
            ' A demo also fails when it ends more than 733 days from now.
            If ClockBack OrElse LicenseDemoDate < DateTime.UtcNow OrElse LicenseDemoDate.Subtract(DateTime.UtcNow).TotalDays > 733 Then
                LoadErrors.Add("Demo License Time Exceeded")
                DisableLicense()
                LicenseString = "Demo License Time Exceeded, Runtime Stopped.  Select Configure-License to Enable Demo."
                ' Saves the disabled state, then tells the caller to read the file again.
                SaveLicenseFile(False, False)
                StartInDemoMode = True
                Return False
            End If
        End If

        ' Removing the character at index 15 drops the developer flag. A file with only that flag
        ' set skips the maintenance check and both summaries.
        If RayNum.Remove(15, 1).Contains("1"c) Then
            ' The file grants more than developer mode: the maintenance must hold.
            If Not VerifyValidSerialNumber() Then
                LoadErrors.Add("Software Maintenance for Serial Number " & LicenseSerialNumber & " has expired.")
                DisableLicense()
                Return False
            End If
            SummarizeLicense()
            GenOptionsString()
        End If
        ' A developer-only file still sets the fields above but returns False.
        Return FullyLicensed OrElse LicenseDemoMode
    End Function

    ''' <summary>
    ''' Number 1 sets the 01 flag and any other number sets the 02 flag. StackFrame(1) makes the log
    ''' point at the calling line in LoadLicenseFile.
    ''' </summary>
    Private Shared Function LoadFailed(ErrorNumber As Integer, Message As String) As Boolean
        LoadErrors.Add(Message)
        If ErrorNumber = 1 Then m_SystemErrorLoadLicense01 = True Else m_SystemErrorLoadLicense02 = True
        OASLogs.LogSystemErrorWithStack(0, True, "License", "Loading", "Error 0" & ErrorNumber, 1, Message, False, False, "", New StackFrame(1, True))
        Return False
    End Function

End Class
