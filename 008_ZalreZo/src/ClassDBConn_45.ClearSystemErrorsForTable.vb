' Resets class-level error flags for the current logging set and writes one clear entry per flag
' that was True to FENREVELLogs.LogSystemError, tagged with the set name, a text label and a
' numeric code. Each call picks one subtitle, based on whether the table was removed or succeeded,
' and sends it with every entry. The flags and the keyed list of data-type errors are class fields
' that other code sets, and this method only resets or reads them. A small helper rewrites a
' logging group name so it has underscores in place of spaces, backslashes and double quotes. The
' delegate types fix the parameterless and array-taking signatures that methods must match to be
' invoked indirectly.
Partial Class ClassDBConn_45

    Inherits ClassEnumerations_45

    ''' <summary>
    ''' Logs a clear entry for each outstanding table error flag under SetName, with a subtitle that
    ''' says whether the table was removed or succeeded. Each flag is reset before its entry is
    ''' logged, so a later call does not log the same code again while the flag stays False.
    ''' </summary>
    Private Sub ClearSystemErrorsForTable(Removed As Boolean)

        ' This pending request is consumed before any entry is logged, so it stays False even if a
        ' logging call below throws.
        m_NeedsClearTableSystemErrors = False

        ' For example, with SetTableName "Tank1" and Removed False, the subtitle is "ClassDBConn:
        ' Table Tank1 Success".
        Dim SubTitle As String
        ' Removed is used twice: here to pick the subtitle and again in the CreateTable - 008
        ' check further down. Both uses read the same argument, so the subtitle and that check
        ' always agree within one call.
        If (Removed = True) Then
            ' With Removed True the subtitle carries no table name, so clear entries from removals
            ' of different tables differ only by the set name and label passed with each one.
            SubTitle = "ClassDBConn: Removed"
        Else
            ' If SetTableName is Nothing, the & operator treats it as an empty string and gives
            ' "ClassDBConn: Table  Success", with two spaces, rather than throwing.
            SubTitle = "ClassDBConn: Table " & SetTableName & " Success"
        End If

        ' The entries below pass the same category "DataLog" and the set name, plus a text label
        ' and a numeric code. A monitor that matches entries on label and code must keep both in
        ' step with the flag each one stands for.
        If (m_SystemErrorCreateTable1 = True) Then
            ' The flag is reset before the log call. If LogSystemError throws, this flag is
            ' already False and no later call will log it again. Every flag after it keeps its
            ' True value because the method has no Try block and the exception leaves here.
            m_SystemErrorCreateTable1 = False
            ' The numeric argument is the label suffix as an Integer, so "CreateTable - 001" goes
            ' with 1. Code 1 also appears under CreateFields, CreateStoreProcedure, Write, Buffer
            ' and Process, so only the label tells these entries apart.
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 001", 1, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateTable2 = True) Then
            m_SystemErrorCreateTable2 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 002", 2, SubTitle, False, False, "")
        End If
        ' The table flags checked here are 1, 2 and 4 to 8. A new table flag gets a clear entry
        ' only if it has its own block in this method with a matching label and code.
        If (m_SystemErrorCreateTable4 = True) Then
            m_SystemErrorCreateTable4 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 004", 4, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateTable5 = True) Then
            m_SystemErrorCreateTable5 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 005", 5, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateTable6 = True) Then
            m_SystemErrorCreateTable6 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 006", 6, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateTable7 = True) Then
            m_SystemErrorCreateTable7 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 007", 7, SubTitle, False, False, "")
        End If
        ' CreateTable - 008 is cleared only when the table is removed. After a success it stays
        ' set and is not logged, so it survives to a later removal.
        If (m_SystemErrorCreateTable8 = True) Then
            ' When Removed is False the outer test can still pass, but nothing happens and the
            ' flag stays True. For example, flag True and a call with False logs nothing; a later
            ' call with True resets it and logs entry 008.
            If (Removed = True) Then
                m_SystemErrorCreateTable8 = False
                ' Entry 008 always carries the subtitle "ClassDBConn: Removed", because this line
                ' runs only when Removed is True.
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 008", 8, SubTitle, False, False, "")
            End If
        End If

        ' CreateFields flags follow the same reset-then-log pattern as the table flags above.
        If (m_SystemErrorCreateFields1 = True) Then
            ' The field codes run from 1 to 17 without a gap, and each one equals its label
            ' suffix.
            m_SystemErrorCreateFields1 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 001", 1, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields2 = True) Then
            m_SystemErrorCreateFields2 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 002", 2, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields3 = True) Then
            m_SystemErrorCreateFields3 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 003", 3, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields4 = True) Then
            m_SystemErrorCreateFields4 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 004", 4, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields5 = True) Then
            m_SystemErrorCreateFields5 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 005", 5, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields6 = True) Then
            m_SystemErrorCreateFields6 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 006", 6, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields7 = True) Then
            m_SystemErrorCreateFields7 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 007", 7, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields8 = True) Then
            m_SystemErrorCreateFields8 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 008", 8, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields9 = True) Then
            m_SystemErrorCreateFields9 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 009", 9, SubTitle, False, False, "")
        End If
        ' From ten upward the label keeps three digits, so code 10 logs as "CreateFields - 010"
        ' while the numeric argument is plain 10.
        If (m_SystemErrorCreateFields10 = True) Then
            m_SystemErrorCreateFields10 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 010", 10, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields11 = True) Then
            m_SystemErrorCreateFields11 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 011", 11, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields12 = True) Then
            m_SystemErrorCreateFields12 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 012", 12, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields13 = True) Then
            m_SystemErrorCreateFields13 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 013", 13, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields14 = True) Then
            m_SystemErrorCreateFields14 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 014", 14, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields15 = True) Then
            m_SystemErrorCreateFields15 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 015", 15, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields16 = True) Then
            m_SystemErrorCreateFields16 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 016", 16, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateFields17 = True) Then
            m_SystemErrorCreateFields17 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 017", 17, SubTitle, False, False, "")
        End If

        ' The label text here is "CreateStoreProcedure" and differs from the field names. Anything
        ' that matches on the label must use this spelling.
        If (m_SystemErrorCreateStoredProcedure1 = True) Then
            ' The stored-procedure flags run from 1 to 28, the largest fixed group in this method.
            ' Their labels share the "CreateStoreProcedure" prefix even though the flag names say
            ' StoredProcedure.
            m_SystemErrorCreateStoredProcedure1 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 001", 1, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure2 = True) Then
            m_SystemErrorCreateStoredProcedure2 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 002", 2, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure3 = True) Then
            m_SystemErrorCreateStoredProcedure3 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 003", 3, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure4 = True) Then
            m_SystemErrorCreateStoredProcedure4 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 004", 4, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure5 = True) Then
            m_SystemErrorCreateStoredProcedure5 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 005", 5, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure6 = True) Then
            m_SystemErrorCreateStoredProcedure6 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 006", 6, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure7 = True) Then
            m_SystemErrorCreateStoredProcedure7 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 007", 7, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure8 = True) Then
            m_SystemErrorCreateStoredProcedure8 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 008", 8, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure9 = True) Then
            m_SystemErrorCreateStoredProcedure9 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 009", 9, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure10 = True) Then
            m_SystemErrorCreateStoredProcedure10 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 010", 10, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure11 = True) Then
            m_SystemErrorCreateStoredProcedure11 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 011", 11, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure12 = True) Then
            m_SystemErrorCreateStoredProcedure12 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 012", 12, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure13 = True) Then
            m_SystemErrorCreateStoredProcedure13 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 013", 13, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure14 = True) Then
            m_SystemErrorCreateStoredProcedure14 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 014", 14, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure15 = True) Then
            m_SystemErrorCreateStoredProcedure15 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 015", 15, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure16 = True) Then
            m_SystemErrorCreateStoredProcedure16 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 016", 16, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure17 = True) Then
            m_SystemErrorCreateStoredProcedure17 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 017", 17, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure18 = True) Then
            m_SystemErrorCreateStoredProcedure18 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 018", 18, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure19 = True) Then
            m_SystemErrorCreateStoredProcedure19 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 019", 19, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure20 = True) Then
            m_SystemErrorCreateStoredProcedure20 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 020", 20, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure21 = True) Then
            m_SystemErrorCreateStoredProcedure21 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 021", 21, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure22 = True) Then
            m_SystemErrorCreateStoredProcedure22 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 022", 22, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure23 = True) Then
            m_SystemErrorCreateStoredProcedure23 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 023", 23, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure24 = True) Then
            m_SystemErrorCreateStoredProcedure24 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 024", 24, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure25 = True) Then
            m_SystemErrorCreateStoredProcedure25 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 025", 25, SubTitle, False, False, "")
        End If
        If (m_SystemErrorCreateStoredProcedure26 = True) Then
            m_SystemErrorCreateStoredProcedure26 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 026", 26, SubTitle, False, False, "")
        End If

        If (m_SystemErrorCreateStoredProcedure27 = True) Then
            m_SystemErrorCreateStoredProcedure27 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 027", 27, SubTitle, False, False, "")
        End If

        If (m_SystemErrorCreateStoredProcedure28 = True) Then
            m_SystemErrorCreateStoredProcedure28 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 028", 28, SubTitle, False, False, "")
        End If

        ' Write, Buffer and Process flags are cleared whether the table was removed or succeeded.
        If (m_SystemErrorWrite1 = True) Then
            ' Entries reach the log in block order, not by code: writes 1, 4 and 5, then buffers 1
            ' to 4, then writes 14 to 46. Anything that reads the log in sequence sees that order.
            m_SystemErrorWrite1 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 001", 1, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite4 = True) Then
            m_SystemErrorWrite4 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 004", 4, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite5 = True) Then
            m_SystemErrorWrite5 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 005", 5, SubTitle, False, False, "")
        End If

        ' Buffer codes 1 to 4 reuse numbers that write flags also use, so a reader must check the
        ' "Buffer" prefix to tell a buffer clear from a write clear.
        If (m_SystemErrorBuffer1 = True) Then
            m_SystemErrorBuffer1 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 001", 1, SubTitle, False, False, "")
        End If
        If (m_SystemErrorBuffer2 = True) Then
            m_SystemErrorBuffer2 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 002", 2, SubTitle, False, False, "")
        End If
        If (m_SystemErrorBuffer3 = True) Then
            m_SystemErrorBuffer3 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 003", 3, SubTitle, False, False, "")
        End If
        If (m_SystemErrorBuffer4 = True) Then
            m_SystemErrorBuffer4 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 004", 4, SubTitle, False, False, "")
        End If

        ' The write blocks continue after the buffer group. Moving a block changes only where its
        ' entry falls in the log, not whether it is written.
        If (m_SystemErrorWrite14 = True) Then
            m_SystemErrorWrite14 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 014", 14, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite15 = True) Then
            m_SystemErrorWrite15 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 015", 15, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite16 = True) Then
            m_SystemErrorWrite16 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 016", 16, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite17 = True) Then
            m_SystemErrorWrite17 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 017", 17, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite18 = True) Then
            m_SystemErrorWrite18 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 018", 18, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite19 = True) Then
            m_SystemErrorWrite19 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 019", 19, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite20 = True) Then
            m_SystemErrorWrite20 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 020", 20, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite21 = True) Then
            m_SystemErrorWrite21 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 021", 21, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite22 = True) Then
            m_SystemErrorWrite22 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 022", 22, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite23 = True) Then
            m_SystemErrorWrite23 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 023", 23, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite24 = True) Then
            m_SystemErrorWrite24 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 024", 24, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite25 = True) Then
            m_SystemErrorWrite25 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 025", 25, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite26 = True) Then
            m_SystemErrorWrite26 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 026", 26, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite27 = True) Then
            m_SystemErrorWrite27 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 027", 27, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite28 = True) Then
            m_SystemErrorWrite28 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 028", 28, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite29 = True) Then
            m_SystemErrorWrite29 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 029", 29, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite30 = True) Then
            m_SystemErrorWrite30 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 030", 30, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite31 = True) Then
            m_SystemErrorWrite31 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 031", 31, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite32 = True) Then
            m_SystemErrorWrite32 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 032", 32, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite33 = True) Then
            m_SystemErrorWrite33 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 033", 33, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite34 = True) Then
            m_SystemErrorWrite34 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 034", 34, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite35 = True) Then
            m_SystemErrorWrite35 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 035", 35, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite36 = True) Then
            m_SystemErrorWrite36 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 036", 36, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite37 = True) Then
            m_SystemErrorWrite37 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 037", 37, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite38 = True) Then
            m_SystemErrorWrite38 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 038", 38, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite39 = True) Then
            m_SystemErrorWrite39 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 039", 39, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite40 = True) Then
            m_SystemErrorWrite40 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 040", 40, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite41 = True) Then
            m_SystemErrorWrite41 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 041", 41, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite42 = True) Then
            m_SystemErrorWrite42 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 042", 42, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite43 = True) Then
            m_SystemErrorWrite43 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 043", 43, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite44 = True) Then
            m_SystemErrorWrite44 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 044", 44, SubTitle, False, False, "")
        End If
        If (m_SystemErrorWrite45 = True) Then
            m_SystemErrorWrite45 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 045", 45, SubTitle, False, False, "")
        End If
        ' This flag logs under the label "Write - InfluxDB" rather than a numbered label, with
        ' code 46.
        If (m_SystemErrorWrite46 = True) Then
            m_SystemErrorWrite46 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - InfluxDB", 46, SubTitle, False, False, "")
        End If

        ' This is the last fixed flag. The keyed entries below are logged after it, so they come
        ' after every fixed-flag entry from the same call.
        If (m_SystemErrorProcess1 = True) Then
            m_SystemErrorProcess1 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Process - 001", 1, SubTitle, False, False, "")
        End If

        ' Data-type errors for multiple writes are tracked by key rather than by a fixed flag, so
        ' one entry is logged per key. An empty dictionary logs nothing.
        If ((m_SystemErrorMultipleWriteDataTypeErrorActiveList.Count) > 0) Then
            ' The variable is declared outside the loop and reused as the loop variable. After the
            ' loop it holds the last key visited, and nothing reads it afterwards.
            Dim ErrorCode As Integer
            ' Only the keys are used. Each one is converted to the Integer code it logs, and the
            ' dictionary itself is left unchanged.
            For Each ErrorCode In m_SystemErrorMultipleWriteDataTypeErrorActiveList.Keys
                ' Unlike the Boolean flags, nothing is reset here, so a key that is still present
                ' at the next call is logged again. Repeats stop only when the key leaves the
                ' collection. For example, keys 3 and 7 give two entries with codes 3 and 7 and
                ' the same label.
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Multiple Write Data Type", ErrorCode, SubTitle, False, False, "")
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the name with every space, backslash and double quote replaced by an underscore, and
    ''' all other characters kept. For example, My "Group"\A becomes My__Group__A. The length stays
    ''' the same because each replacement swaps one character for one.
    ''' </summary>
    Private Function CleanLoggingGroup(LoggingGroupName As String) As String

        ' A Nothing name throws on Replace and is caught, so the caller gets an empty string
        ' rather than an exception.
        Try

            Dim NewString As String
            ' The three Replace calls give the same result in any order, because the underscore
            ' they insert is not a character any of them searches for. In Visual Basic the literal
            ' """" is a single double-quote character.
            NewString = LoggingGroupName.Replace(" ", "_").Replace("\", "_").Replace("""", "_")
            ' Replace returns new strings, so the caller's LoggingGroupName is not changed.
            Return NewString

        Catch ex As Exception

            ' Callers can tell a failure apart only by the empty result. An empty input also
            ' returns an empty string.
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Signatures of methods that are invoked through a delegate. ProcessTheWriteValues receives
    ''' the untyped raw values as one array.
    ''' </summary>
    Public Delegate Sub CreateOpenMethod()
    ''' <summary>
    ''' OpenMethod and OpenMethod_2 have the same parameterless signature but are distinct delegate
    ''' types. An instance of one can't be assigned to a variable of the other without wrapping it
    ''' in a new delegate.
    ''' </summary>
    Public Delegate Sub OpenMethod()
    Public Delegate Sub OpenMethod_2()
    ''' <summary>
    ''' Any parameterless Sub can bind to these types through AddressOf. They return nothing, so any
    ''' result has to pass back through class state or side effects.
    ''' </summary>
    Public Delegate Sub ProcessMasterMethod()
    ''' <summary>
    ''' The parameter is a plain Object() rather than a ParamArray, so the invoker must build the
    ''' array itself. The target receives the values untyped and must convert each element it reads.
    ''' </summary>
    Public Delegate Sub ProcessTheWriteValues(ArrayOfRawObjects As Object())

End Class
