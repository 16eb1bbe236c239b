' Declares two integer markers for error-log deletion checks, both starting at -1.
Partial Module ModuleCommon

    Friend m_LastCheckForDeleteErrorLogsDay As Integer = -1
    Friend m_LastCheckForDeleteErrorLogsHour As Integer = -1

End Module
