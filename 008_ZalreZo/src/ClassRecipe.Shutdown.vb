' Tears down one recipe group. Up to six control tags are removed by name, each built from m_Name,
' and each is removed only if its _Added flag is set. Then one system log entry is written per
' error flag that is still set, in ascending error number. The class reads these flags and m_Name
' here but does not set them in this file, so what is removed and logged depends entirely on
' earlier state. The file also defines ExecutionTypes, a three-member enum whose integer values
' follow declaration order.
Partial Public Class ClassRecipe
    Implements System.Runtime.Serialization.ISerializable


    ''' <summary>
    ''' Unregisters this group's control tags, then writes one "Recipe Group Deleted" entry for each
    ''' error flag that is still set. No flag is cleared here, so a second call repeats both the
    ''' removals and the log entries. With no flags set, the method does nothing.
    ''' </summary>
    Friend Sub Shutdown()
        ' Each tag name is the fixed prefix plus the group name. For example, a group named "Mix1"
        ' removes "OPCSystemsClassRecipe_TagForActivateReci_Mix1".
        If m_OPCSystemsClassRecipe_TagForActivateReci_Added Then
            ' The name is rebuilt from m_Name at this moment. If m_Name changed after the tag was
            ' added, this call would name a different tag from the one registered.
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForActivateReci_" & m_Name)
        End If
        ' Each of the six blocks checks only its own flag. A group that added just some tags has
        ' only those removed, and the order of removal has no effect on the others.
        If m_OPCSystemsClassRecipe_TagForExceuteXXXXX_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForExceuteXXXXX_" & m_Name)
        End If
        ' The tag name is the same prefix-plus-name pattern. Only the prefix segment differs
        ' between the six tags.
        If m_OPCSystemsClassRecipe_TagForDBServerName_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForDBServerName_" & m_Name)
        End If
        ' For a group named "Mix1", this removes "OPCSystemsClassRecipe_TagForDatabaseName_Mix1".
        If m_OPCSystemsClassRecipe_TagForDatabaseName_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForDatabaseName_" & m_Name)
        End If
        If m_OPCSystemsClassRecipe_TagForTableNameXXX_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForTableNameXXX_" & m_Name)
        End If
        ' This is the last tag removal. All removals finish before any log entry is written, so
        ' the log calls still see the same m_Name.
        If m_OPCSystemsClassRecipe_TagForQueryStringX_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForQueryStringX_" & m_Name)
        End If

        ' Every call sends the same source ("Recipe"), the group name, a label and the same error
        ' number as its flag, so each entry matches the error it stands for. Only flags that are
        ' set produce an entry. Errors that were never flagged are left out of the log.
        If m_SystemErrorLinux01 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Linux", 1, "Recipe Group Deleted", False, False, "")
        ' Error number 1 appears twice. The Linux flag above and this flag both pass 1, so with
        ' both set the log gets two entries numbered 1, told apart only by the labels "Linux" and
        ' "GetData".
        If m_SystemError01 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "GetData", 1, "Recipe Group Deleted", False, False, "")
        ' Numbers 2 and 3 each have a label of their own, so either the number or the label alone
        ' identifies the entry.
        If m_SystemError02 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "SetData", 2, "Recipe Group Deleted", False, False, "")
        If m_SystemError03 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "SetFailure", 3, "Recipe Group Deleted", False, False, "")
        ' Numbers 4 through 13 all use the label "Values". Only the number separates them. For
        ' example, with m_SystemError05 set, the entry reads label "Values" and number 5.
        If m_SystemError04 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 4, "Recipe Group Deleted", False, False, "")
        If m_SystemError05 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 5, "Recipe Group Deleted", False, False, "")
        If m_SystemError06 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 6, "Recipe Group Deleted", False, False, "")
        If m_SystemError07 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 7, "Recipe Group Deleted", False, False, "")
        If m_SystemError08 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 8, "Recipe Group Deleted", False, False, "")
        If m_SystemError09 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 9, "Recipe Group Deleted", False, False, "")
        If m_SystemError10 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 10, "Recipe Group Deleted", False, False, "")
        If m_SystemError11 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 11, "Recipe Group Deleted", False, False, "")
        If m_SystemError12 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 12, "Recipe Group Deleted", False, False, "")
        If m_SystemError13 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 13, "Recipe Group Deleted", False, False, "")
        ' Number 14 closes the "Values" run with its own label. From here to 19, each number has a
        ' different label.
        If m_SystemError14 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "OPCSystemsRuntimeActive", 14, "Recipe Group Deleted", False, False, "")
        If m_SystemError15 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Constructor", 15, "Recipe Group Deleted", False, False, "")
        ' Number 16 is labelled with the name of the ISerializable method that the class
        ' implements.
        If m_SystemError16 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "GetObjectData", 16, "Recipe Group Deleted", False, False, "")
        If m_SystemError17 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "PropertyChanged", 17, "Recipe Group Deleted", False, False, "")
        If m_SystemError18 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "DBEventTagUpdate", 18, "Recipe Group Deleted", False, False, "")
        If m_SystemError19 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "CheckForNewRawData", 19, "Recipe Group Deleted", False, False, "")
        ' Numbers 20 through 49 share "Process Values", the longest run with one label. A log
        ' reader must use the number to know which of these thirty errors was flagged.
        If m_SystemError20 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 20, "Recipe Group Deleted", False, False, "")
        If m_SystemError21 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 21, "Recipe Group Deleted", False, False, "")
        If m_SystemError22 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 22, "Recipe Group Deleted", False, False, "")
        If m_SystemError23 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 23, "Recipe Group Deleted", False, False, "")
        If m_SystemError24 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 24, "Recipe Group Deleted", False, False, "")
        If m_SystemError25 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 25, "Recipe Group Deleted", False, False, "")
        If m_SystemError26 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 26, "Recipe Group Deleted", False, False, "")
        If m_SystemError27 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 27, "Recipe Group Deleted", False, False, "")
        If m_SystemError28 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 28, "Recipe Group Deleted", False, False, "")
        If m_SystemError29 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 29, "Recipe Group Deleted", False, False, "")
        If m_SystemError30 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 30, "Recipe Group Deleted", False, False, "")
        If m_SystemError31 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 31, "Recipe Group Deleted", False, False, "")
        If m_SystemError32 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 32, "Recipe Group Deleted", False, False, "")
        If m_SystemError33 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 33, "Recipe Group Deleted", False, False, "")
        If m_SystemError34 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 34, "Recipe Group Deleted", False, False, "")
        If m_SystemError35 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 35, "Recipe Group Deleted", False, False, "")
        If m_SystemError36 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 36, "Recipe Group Deleted", False, False, "")
        If m_SystemError37 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 37, "Recipe Group Deleted", False, False, "")
        If m_SystemError38 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 38, "Recipe Group Deleted", False, False, "")
        If m_SystemError39 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 39, "Recipe Group Deleted", False, False, "")
        If m_SystemError40 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 40, "Recipe Group Deleted", False, False, "")
        If m_SystemError41 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 41, "Recipe Group Deleted", False, False, "")
        If m_SystemError42 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 42, "Recipe Group Deleted", False, False, "")
        If m_SystemError43 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 43, "Recipe Group Deleted", False, False, "")
        If m_SystemError44 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 44, "Recipe Group Deleted", False, False, "")
        If m_SystemError45 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 45, "Recipe Group Deleted", False, False, "")
        If m_SystemError46 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 46, "Recipe Group Deleted", False, False, "")

        ' The blank line above does not start a new group. Numbers 47 to 49 still carry "Process
        ' Values", like 20 to 46.
        If m_SystemError47 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 47, "Recipe Group Deleted", False, False, "")
        If m_SystemError48 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 48, "Recipe Group Deleted", False, False, "")
        If m_SystemError49 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 49, "Recipe Group Deleted", False, False, "")
        ' From number 50 on, the labels change from "Process Values" to labels for each step. Keep
        ' each number paired with its label, because the pair is what ties the entry to its error.
        If m_SystemError50 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "StartRecipe", 50, "Recipe Group Deleted", False, False, "")
        If m_SystemError51 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Execute Recipe", 51, "Recipe Group Deleted", False, False, "")
        ' Numbers 51 and 52 share "Execute Recipe". This is one of several short runs below where
        ' two or more numbers have one label.
        If m_SystemError52 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Execute Recipe", 52, "Recipe Group Deleted", False, False, "")
        If m_SystemError53 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "StartDBConn", 53, "Recipe Group Deleted", False, False, "")
        ' "Read Values" is used for 54 and 55 here and again for 69 further down. A label
        ' therefore does not map to one contiguous block of numbers.
        If m_SystemError54 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Read Values", 54, "Recipe Group Deleted", False, False, "")
        If m_SystemError55 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Read Values", 55, "Recipe Group Deleted", False, False, "")
        ' Numbers 56 through 61 all use "Write Values". That is six entries that differ only by
        ' number.
        If m_SystemError56 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Write Values", 56, "Recipe Group Deleted", False, False, "")
        If m_SystemError57 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Write Values", 57, "Recipe Group Deleted", False, False, "")
        If m_SystemError58 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Write Values", 58, "Recipe Group Deleted", False, False, "")
        If m_SystemError59 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Write Values", 59, "Recipe Group Deleted", False, False, "")
        If m_SystemError60 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Write Values", 60, "Recipe Group Deleted", False, False, "")
        If m_SystemError61 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Write Values", 61, "Recipe Group Deleted", False, False, "")
        ' Numbers 62 through 64 share "Check Final Values".
        If m_SystemError62 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Check Final Values", 62, "Recipe Group Deleted", False, False, "")
        If m_SystemError63 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Check Final Values", 63, "Recipe Group Deleted", False, False, "")
        If m_SystemError64 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Check Final Values", 64, "Recipe Group Deleted", False, False, "")
        If m_SystemError65 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "LogAllValuesRead", 65, "Recipe Group Deleted", False, False, "")
        If m_SystemError66 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "SuccessfulDownload", 66, "Recipe Group Deleted", False, False, "")
        ' Numbers 67 and 68 share "Set Confirmation".
        If m_SystemError67 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Set Confirmation", 67, "Recipe Group Deleted", False, False, "")
        If m_SystemError68 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Set Confirmation", 68, "Recipe Group Deleted", False, False, "")
        ' Here "Read Values" returns after its use at 54 and 55. Search by number, not by label,
        ' when matching this entry to its error.
        If m_SystemError69 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Read Values", 69, "Recipe Group Deleted", False, False, "")
        ' Number 70 is the highest flag checked. The checks run in ascending order, so the entries
        ' from one call are written in that order, with the Linux entry first. A new flag added
        ' after this line keeps that ordering.
        If m_SystemError70 Then OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Firebase", 70, "Recipe Group Deleted", False, False, "")
    End Sub

    ''' <summary>
    ''' The members take the values 0, 1 and 2 in the order they are declared, and EventDriven is
    ''' the default for an unset field. Reordering the members or inserting a new one changes those
    ''' numbers for any code that stores or compares them as integers.
    ''' </summary>
    Public Enum ExecutionTypes
        ''' <summary>
        ''' EventDriven holds 0. A value of this type that is declared but never assigned compares
        ''' equal to it.
        ''' </summary>
        EventDriven
        ''' <summary>
        ''' Continuous holds 1, as the second member declared.
        ''' </summary>
        Continuous
        ''' <summary>
        ''' SpecificTimeOfDay holds 2, the highest named value. Converting an integer outside 0 to 2
        ''' into this type still succeeds in Visual Basic, but it yields a value that matches none
        ''' of the three names.
        ''' </summary>
        SpecificTimeOfDay
    End Enum
End Class
