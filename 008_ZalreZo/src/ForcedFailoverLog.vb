Module ForcedFailoverLog

#Region "Forced Failover"

    Const CategoryForcedFailover As String = "Forced Failover - 001"

    ''' <summary>
    ''' Reports that the running directives were changed by a forced-failover switchover.
    ''' Mode 1 forces the failover parameters, 2 forces the primary parameters,
    ''' anything else turns forced failover off.
    ''' </summary>
    Friend Sub LogForcedFailoverChanged(SystemType As String, DriverInterfaceName As String, Mode As Integer)
        ' Any exception while logging is swallowed, so reporting never throws into the caller.
        Try
            Dim Msg As String
            Select Case Mode
                Case 1
                    Msg = "Force failover tag is True: running on the failover parameters only"
                Case 2
                    Msg = "Force failover tag is False: running on the primary parameters only"
                Case Else
                    Msg = "Force failover by tag is off: back on the primary parameters with normal failover"
            End Select

            OASLogs.LogSystemError(0, False, SystemType, DriverInterfaceName, CategoryForcedFailover, 1, Msg, True, False, "")
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Reports that the first attempt to restore the failover endpoint failed and we
    ''' are now retrying the failover endpoint itself (never the primary); Detail carries
    ''' the failure details passed in.
    ''' </summary>
    Friend Sub LogForcedFailoverFailure(SystemType As String, DriverInterfaceName As String, Detail As String)
        Try
            Dim Msg As String = "Forced failover: could not reach the failover endpoint; retrying the failover endpoint, not the primary"
            ' Detail is appended only when it has non-blank text; Nothing, empty or whitespace
            ' leaves the base message.
            If String.IsNullOrWhiteSpace(Detail) = False Then Msg = Msg & ": " & Detail

            OASLogs.LogSystemError(0, True, SystemType, DriverInterfaceName, CategoryForcedFailover, 1, Msg, True, False, "")
            ' LogError takes only a string, so system type and interface name are prefixed to keep
            ' the entry traceable.
            OASLogs.LogError(SystemType & " " & DriverInterfaceName & " " & Msg)
        Catch

        End Try
    End Sub

#End Region

End Module
