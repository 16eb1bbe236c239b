' Clears the per-table fault flags held in this class's m_SystemError fields and records each
' cleared fault through OASLogs.LogSystemError. Five delegate types that name callback signatures
' sit alongside. ClearSystemErrorsForTable resets m_NeedsClearTableSystemErrors and builds one
' message from Removed and SetTableName. It then walks the flags in a fixed order: CreateTable,
' CreateFields, CreateStoreProcedure, Write 1, 4 and 5, Buffer, Write 14 to 45, Process, and last
' the keys of m_SystemErrorMultipleWriteDataTypeErrorActiveList. The flags are shared class
' fields, read and reset in place, and SetName and SetTableName are read at call time and go into
' every entry.
Partial Friend Class ClassDBConn
#Region "Class Level Variables - System Errors"

#End Region

#Region "Delegates"

    ''' <summary>
    ''' Four parameterless Sub signatures are declared with identical shapes. Any Sub that takes no
    ''' arguments can be bound to any of them with AddressOf, and calling Invoke on an instance runs
    ''' the bound method on the calling thread before returning.
    ''' </summary>
    Public Delegate Sub CreateOpenMethod()
    Public Delegate Sub OpenMethod()
    ''' <summary>
    ''' The _2 suffix is the only thing that separates this type from OpenMethod, because the two
    ''' signatures are identical.
    ''' </summary>
    Public Delegate Sub OpenMethod_2()
    Public Delegate Sub ProcessMasterMethod()
    ''' <summary>
    ''' A target must take one Object() parameter. The array is passed as a reference, so the target
    ''' reads and can change the caller's elements, though assigning a new array to the parameter
    ''' does not affect the caller's variable.
    ''' </summary>
    Public Delegate Sub ProcessTheWriteValues(ByVal ArrayOfRawObjects As Object())

#End Region

#Region "Class Level Methods - System Errors"

    ''' <summary>
    ''' Clears every active fault flag for this table and writes one clearing entry per flag, then
    ''' one entry per key in the multiple write list. Removed chooses the message: True for a
    ''' removed table, False for a table that works again.
    ''' </summary>
    Private Sub ClearSystemErrorsForTable(ByVal Removed As Boolean)
        ' The Catch is empty, so any exception ends the method without a trace. Flags after the
        ' failing step stay True and their faults stay active.
        Try
            ' Declared without a value. Both branches of the If below assign it before any log
            ' call reads it.
            Dim ErrorMessage As String
            ' Reset before any work is done, so it is False on return whether or not a later step
            ' throws.
            m_NeedsClearTableSystemErrors = False

            ' The same message goes to every entry in this call. For example, with SetTableName
            ' "Line1" and Removed False, the text is "ClassDBConn: Table Line1 Success".
            If Removed Then
                ' This text does not include SetTableName, so for a removed table the entries are
                ' told apart only by SetName, category and number.
                ErrorMessage = "ClassDBConn: Removed"
            Else
                ' The message is built once here, so if SetTableName changes while the blocks run,
                ' later entries in this call still carry the name read at this point.
                ErrorMessage = "ClassDBConn: Table " + SetTableName + " Success"
            End If

            ' Each block follows the same pattern: reset the flag, then log. Because the flag is
            ' reset before the log call, a throw from logging does not leave the fault set to be
            ' cleared a second time.
            If m_SystemErrorCreateTable1 = True Then
                ' Every call in this method passes the same fixed values in the other slots (0,
                ' False, "DataLog", False, False, ""), so only SetName, the category text, the
                ' number and the message vary. A new block should copy those fixed values
                ' unchanged.
                m_SystemErrorCreateTable1 = False
                ' The category text and the number together name the fault being cleared. The
                ' number always equals the suffix, for example "CreateTable - 003" with 3. Keep
                ' both in step when adding a block.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 001", 1, ErrorMessage, False, False, "")
            End If

            ' Each flag is tested and handled on its own, so any mix of True flags is allowed. For
            ' example, flags 2 and 5 both True give two entries, 002 then 005, and flags that are
            ' False write nothing.
            If m_SystemErrorCreateTable2 = True Then
                m_SystemErrorCreateTable2 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 002", 2, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateTable3 = True Then
                m_SystemErrorCreateTable3 = False
                ' Logging runs before the next flag is read, so the entries for one call appear in
                ' the fixed order of the blocks, 001 through 007 here, whatever order the faults
                ' were raised in.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 003", 3, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateTable4 = True Then
                m_SystemErrorCreateTable4 = False
                ' A repeated call with this flag already False logs nothing for this number, so
                ' clearing twice does not write a second entry.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 004", 4, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateTable5 = True Then
                m_SystemErrorCreateTable5 = False
                ' The name argument of every entry is SetName, while the message names
                ' SetTableName, so each entry pairs the two values. If they refer to different
                ' tables, the entry and its message disagree.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 005", 5, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateTable6 = True Then
                m_SystemErrorCreateTable6 = False
                ' CreateTable numbers stop at 7. A fault numbered 8 in this category would need
                ' its own field and block here to be cleared.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 006", 6, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateTable7 = True Then
                m_SystemErrorCreateTable7 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 007", 7, ErrorMessage, False, False, "")
            End If

            ' Numbering restarts at 1 in each category, so the category text, not the number
            ' alone, tells entries apart.
            If m_SystemErrorCreateFields1 = True Then
                ' CreateFields runs from 1 to 17. Because these blocks follow the CreateTable
                ' blocks, a throw while logging any CreateTable entry leaves all seventeen of
                ' these flags True.
                m_SystemErrorCreateFields1 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 001", 1, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields2 = True Then
                m_SystemErrorCreateFields2 = False
                ' The number argument is an Integer literal while the suffix is text, so the two
                ' are typed separately. An edit that changes one leaves the other as it was.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 002", 2, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields3 = True Then
                m_SystemErrorCreateFields3 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 003", 3, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields4 = True Then
                m_SystemErrorCreateFields4 = False
                ' Example: if the log call for CreateFields 4 throws, flag 4 is already False, but
                ' flags 5 to 17 and every later category are left as they were.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 004", 4, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields5 = True Then
                m_SystemErrorCreateFields5 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 005", 5, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields6 = True Then
                m_SystemErrorCreateFields6 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 006", 6, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields7 = True Then
                m_SystemErrorCreateFields7 = False
                ' CreateFields 7 is cleared after CreateTable 7, not next to it, because the order
                ' is by category first and number second.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 007", 7, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields8 = True Then
                m_SystemErrorCreateFields8 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 008", 8, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields9 = True Then
                m_SystemErrorCreateFields9 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 009", 9, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields10 = True Then
                m_SystemErrorCreateFields10 = False
                ' The suffix is padded to three digits. From 10 upward it gains one leading zero,
                ' giving "010" for 10, while 1 to 9 gain two, as in "009".
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 010", 10, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields11 = True Then
                m_SystemErrorCreateFields11 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 011", 11, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields12 = True Then
                m_SystemErrorCreateFields12 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 012", 12, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields13 = True Then
                m_SystemErrorCreateFields13 = False
                ' Example: with flags 2, 13 and 16 True in this category, three entries are
                ' written in that order, each with its own number and the one shared message.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 013", 13, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields14 = True Then
                m_SystemErrorCreateFields14 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 014", 14, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields15 = True Then
                m_SystemErrorCreateFields15 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 015", 15, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields16 = True Then
                m_SystemErrorCreateFields16 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 016", 16, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateFields17 = True Then
                m_SystemErrorCreateFields17 = False
                ' This is the last CreateFields block. The next category starts again at 1.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 017", 17, ErrorMessage, False, False, "")
            End If

            ' The category text here is "CreateStoreProcedure", which differs from the field
            ' names. Searches of the log must use this text.
            If m_SystemErrorCreateStoredProcedure1 = True Then
                ' Stored procedure flags run from 1 to 28 with no gaps. A new number needs a
                ' field, a block after 028, and matching suffix text and number.
                m_SystemErrorCreateStoredProcedure1 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 001", 1, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure2 = True Then
                m_SystemErrorCreateStoredProcedure2 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 002", 2, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure3 = True Then
                m_SystemErrorCreateStoredProcedure3 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 003", 3, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure4 = True Then
                m_SystemErrorCreateStoredProcedure4 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 004", 4, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure5 = True Then
                m_SystemErrorCreateStoredProcedure5 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 005", 5, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure6 = True Then
                m_SystemErrorCreateStoredProcedure6 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 006", 6, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure7 = True Then
                m_SystemErrorCreateStoredProcedure7 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 007", 7, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure8 = True Then
                m_SystemErrorCreateStoredProcedure8 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 008", 8, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure9 = True Then
                m_SystemErrorCreateStoredProcedure9 = False
                ' The flag is written before the call even though the call may throw. A flag still
                ' True after this method returns therefore means that its block was never reached
                ' in this call.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 009", 9, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure10 = True Then
                m_SystemErrorCreateStoredProcedure10 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 010", 10, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure11 = True Then
                m_SystemErrorCreateStoredProcedure11 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 011", 11, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure12 = True Then
                m_SystemErrorCreateStoredProcedure12 = False
                ' Example: with Removed True and flags 12 and 20 set, this call writes
                ' "CreateStoreProcedure - 012" with 12 and then "CreateStoreProcedure - 020" with
                ' 20, both carrying "ClassDBConn: Removed".
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 012", 12, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure13 = True Then
                m_SystemErrorCreateStoredProcedure13 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 013", 13, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure14 = True Then
                m_SystemErrorCreateStoredProcedure14 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 014", 14, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure15 = True Then
                m_SystemErrorCreateStoredProcedure15 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 015", 15, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure16 = True Then
                m_SystemErrorCreateStoredProcedure16 = False
                ' CreateFields stops at 17, but this category goes on to 28, so numbers from
                ' different categories do not line up.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 016", 16, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure17 = True Then
                m_SystemErrorCreateStoredProcedure17 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 017", 17, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure18 = True Then
                m_SystemErrorCreateStoredProcedure18 = False
                ' The top of the method already set m_NeedsClearTableSystemErrors to False. A stop
                ' at any block therefore leaves the remaining True flags with nothing in this
                ' method to mark them for another pass.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 018", 18, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure19 = True Then
                m_SystemErrorCreateStoredProcedure19 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 019", 19, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure20 = True Then
                m_SystemErrorCreateStoredProcedure20 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 020", 20, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure21 = True Then
                m_SystemErrorCreateStoredProcedure21 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 021", 21, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure22 = True Then
                m_SystemErrorCreateStoredProcedure22 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 022", 22, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure23 = True Then
                m_SystemErrorCreateStoredProcedure23 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 023", 23, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure24 = True Then
                m_SystemErrorCreateStoredProcedure24 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 024", 24, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure25 = True Then
                m_SystemErrorCreateStoredProcedure25 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 025", 25, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure26 = True Then
                m_SystemErrorCreateStoredProcedure26 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 026", 26, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure27 = True Then
                m_SystemErrorCreateStoredProcedure27 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 027", 27, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorCreateStoredProcedure28 = True Then
                m_SystemErrorCreateStoredProcedure28 = False
                ' This is the last stored procedure block. From here on the categories are Write,
                ' Buffer and Process.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CreateStoreProcedure - 028", 28, ErrorMessage, False, False, "")
            End If

            ' Write faults 1, 4 and 5 are cleared here, ahead of the buffer faults. Write faults
            ' 14 to 45 come after the buffer faults.
            If m_SystemErrorWrite1 = True Then
                ' Only Write numbers 1, 4, 5 and 14 to 45 are handled in this method. Any other
                ' Write number is left as it is.
                m_SystemErrorWrite1 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 001", 1, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite4 = True Then
                m_SystemErrorWrite4 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 004", 4, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite5 = True Then
                m_SystemErrorWrite5 = False
                ' Write 5 is the last Write block before the Buffer run, and Write 14 is the next
                ' Write block after it.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 005", 5, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorBuffer1 = True Then
                m_SystemErrorBuffer1 = False
                ' Buffer runs from 1 to 4. These blocks sit between Write 5 and Write 14, so a
                ' throw while logging a Buffer entry leaves Write 14 to 45 and Process 1 still
                ' True.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 001", 1, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorBuffer2 = True Then
                m_SystemErrorBuffer2 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 002", 2, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorBuffer3 = True Then
                m_SystemErrorBuffer3 = False
                ' Example: with Buffer 1 and 3 True and Removed True, the entries are "Buffer -
                ' 001" with 1 and "Buffer - 003" with 3, both with "ClassDBConn: Removed".
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 003", 3, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorBuffer4 = True Then
                m_SystemErrorBuffer4 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 004", 4, ErrorMessage, False, False, "")
            End If

            ' Write faults resume at 14. Each is logged with the same number as its flag.
            If m_SystemErrorWrite14 = True Then
                m_SystemErrorWrite14 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 014", 14, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite15 = True Then
                m_SystemErrorWrite15 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 015", 15, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite16 = True Then
                m_SystemErrorWrite16 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 016", 16, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite17 = True Then
                m_SystemErrorWrite17 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 017", 17, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite18 = True Then
                m_SystemErrorWrite18 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 018", 18, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite19 = True Then
                m_SystemErrorWrite19 = False
                ' Example: with SetTableName "Mixer" and Removed False, Write 19 gives category
                ' "Write - 019", number 19 and message "ClassDBConn: Table Mixer Success".
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 019", 19, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite20 = True Then
                m_SystemErrorWrite20 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 020", 20, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite21 = True Then
                m_SystemErrorWrite21 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 021", 21, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite22 = True Then
                m_SystemErrorWrite22 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 022", 22, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite23 = True Then
                m_SystemErrorWrite23 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 023", 23, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite24 = True Then
                m_SystemErrorWrite24 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 024", 24, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite25 = True Then
                m_SystemErrorWrite25 = False
                ' Write 14 to 45 are thirty-two blocks in a row, one per number, with no gaps.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 025", 25, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite26 = True Then
                m_SystemErrorWrite26 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 026", 26, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite27 = True Then
                m_SystemErrorWrite27 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 027", 27, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite28 = True Then
                m_SystemErrorWrite28 = False
                ' As in the other categories, the number passed is the numeric form of the
                ' three-digit suffix, so "028" is passed with 28.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 028", 28, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite29 = True Then
                m_SystemErrorWrite29 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 029", 29, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite30 = True Then
                m_SystemErrorWrite30 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 030", 30, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite31 = True Then
                m_SystemErrorWrite31 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 031", 31, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite32 = True Then
                m_SystemErrorWrite32 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 032", 32, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite33 = True Then
                m_SystemErrorWrite33 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 033", 33, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite34 = True Then
                m_SystemErrorWrite34 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 034", 34, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite35 = True Then
                m_SystemErrorWrite35 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 035", 35, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite36 = True Then
                m_SystemErrorWrite36 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 036", 36, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite37 = True Then
                m_SystemErrorWrite37 = False
                ' After a throw, only the flag of the block that threw and those before it are
                ' False. The log holds entries for the earlier blocks but none past the failing
                ' one.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 037", 37, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite38 = True Then
                m_SystemErrorWrite38 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 038", 38, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite39 = True Then
                m_SystemErrorWrite39 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 039", 39, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite40 = True Then
                m_SystemErrorWrite40 = False
                ' Every Write block from here to 45 follows the same order of flag read, flag
                ' reset and log, with the same fixed arguments as the rest of the method.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 040", 40, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite41 = True Then
                m_SystemErrorWrite41 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 041", 41, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite42 = True Then
                m_SystemErrorWrite42 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 042", 42, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite43 = True Then
                m_SystemErrorWrite43 = False
                ' A call with no flags True and an empty multiple write list still resets
                ' m_NeedsClearTableSystemErrors and builds the message, but it writes no entries.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 043", 43, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite44 = True Then
                m_SystemErrorWrite44 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 044", 44, ErrorMessage, False, False, "")
            End If

            If m_SystemErrorWrite45 = True Then
                m_SystemErrorWrite45 = False
                ' This is the last Write block, and Write 45 is the highest number handled.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 045", 45, ErrorMessage, False, False, "")
            End If

            ' This block runs only if every block above completed without throwing.
            If m_SystemErrorProcess1 = True Then
                ' Process has a single flag, number 1.
                m_SystemErrorProcess1 = False
                ' After this block the multiple write data type list is read. The loop runs only
                ' when Count is above zero, so an empty list adds no entries. This method reads
                ' only the list's keys and never removes them, so any key still in the list is
                ' logged again on each call.
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Process - 001", 1, ErrorMessage, False, False, "")
            End If

            ' If the list was never created, reading Count throws, and the empty Catch ends the
            ' method. By then every flag above is already cleared.
            If m_SystemErrorMultipleWriteDataTypeErrorActiveList.Count > 0 Then
                ' Each String key is converted to Integer for the loop variable. A key that is not
                ' numeric text throws here and stops the loop, leaving later keys unlogged.
                For Each tempINTSourceAddress As Integer In m_SystemErrorMultipleWriteDataTypeErrorActiveList.Keys
                    ' All these entries share one category text. The source address in the number
                    ' slot is what tells them apart.
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Multiple Write Data Type", tempINTSourceAddress, ErrorMessage, False, False, "")
                Next
            End If

        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
