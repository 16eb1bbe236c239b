' Validates and applies one named oBIX server setting: the value is converted by a helper, checked
' where a check exists, written into the shared ModuleCommon fields (or OASLogs for transaction
' logging), and NeedsRestart is raised when a setting that needs it changes. Problems come back as
' message text, and an empty string means the value was accepted. For the two port settings, the
' other port's value, looked up through Names and Values, goes into the port check.
Partial Class OASOptions
#Region "Set Option"

    ''' <summary>
    ''' NeedsRestart is only ever set to True here and never cleared, so a caller can pass one flag
    ''' through several calls and read it afterwards.
    ''' </summary>
    Friend Shared Function SetoBIXServerOption(Name As String, Value As Object, Names As String(), Values As Object(), ByRef NeedsRestart As Boolean) As String


        Try
            Select Case Name
                Case "oBIXServerPortNumber", "oBIXServerSSLPortNumber"
                    Dim OtherName As String = If(Name = "oBIXServerPortNumber", "oBIXServerSSLPortNumber", "oBIXServerPortNumber")
                    Dim PortValue As Long = oBIXServerWhole(Value)
                    ' The check runs before any assignment, so a rejected port leaves the current
                    ' setting as it was.
                    Dim PortError As String = oBIXServerPortError(Name, PortValue, oBIXServerPendingPort(OtherName, Names, Values))
                    If PortError <> "" Then Return PortError
                    ' Compares against the value from GetoBIXServerOption before overwriting it;
                    ' for example, an unchanged 8080 does not request a restart.
                    If CLng(GetoBIXServerOption(Name)) <> PortValue Then NeedsRestart = True
                    If Name = "oBIXServerPortNumber" Then
                        ' CInt throws OverflowException for a Long outside the Int32 range, and
                        ' the handler below turns that into a message.
                        ModuleCommon.oBIXServerPortNumber = CInt(PortValue)
                    Else
                        ModuleCommon.oBIXServerSSLPortNumber = CInt(PortValue)
                    End If
                ' These limits are stored without setting NeedsRestart.
                Case "oBIXServerMaxWatches", "oBIXServerMaxWatchItems", "oBIXServerMaxLease", "oBIXServerMaxBatchItems", "oBIXServerMaxBufferDelay"
                    Dim WholeValue As Long = oBIXServerWhole(Value)
                    Dim LimitError As String = oBIXServerLimitError(Name, WholeValue)
                    If LimitError <> "" Then Return LimitError
                    Select Case Name
                        Case "oBIXServerMaxWatches" : ModuleCommon.oBIXServerMaxWatches = CInt(WholeValue)
                        Case "oBIXServerMaxWatchItems" : ModuleCommon.oBIXServerMaxWatchItems = CInt(WholeValue)
                        Case "oBIXServerMaxLease" : ModuleCommon.oBIXServerMaxLease = CInt(WholeValue)
                        Case "oBIXServerMaxBatchItems" : ModuleCommon.oBIXServerMaxBatchItems = CInt(WholeValue)
                        Case "oBIXServerMaxBufferDelay" : ModuleCommon.oBIXServerMaxBufferDelay = CInt(WholeValue)
                    End Select
                Case "oBIXServerCertFile", "oBIXServerCertPassword", "oBIXServerRootGroup"
                    Dim Text As String = If(Value Is Nothing, "", CStr(Value))
                    ' A changed certificate file or password requests a restart, but the root
                    ' group never does; a Nothing value is stored as an empty string.
                    If Name <> "oBIXServerRootGroup" AndAlso CStr(GetoBIXServerOption(Name)) <> Text Then NeedsRestart = True
                    Select Case Name
                        Case "oBIXServerCertFile" : ModuleCommon.oBIXServerCertFile = Text
                        Case "oBIXServerCertPassword" : ModuleCommon.oBIXServerCertPassword = Text
                        Case "oBIXServerRootGroup" : ModuleCommon.oBIXServerRootGroup = Text
                    End Select
                Case Else
                    ' Any name not matched above lands here, and the conversion runs before the
                    ' name is checked, so an unknown name whose value fails to convert gets the
                    ' invalid-value message instead.
                    Dim BooleanValue As Boolean = oBIXServerSwitch(Value)
                    Select Case Name
                        Case "oBIXServerEnable"
                            ' Among the switches, only the enable flag requests a restart.
                            If ModuleCommon.oBIXServerEnable <> BooleanValue Then NeedsRestart = True
                            ModuleCommon.oBIXServerEnable = BooleanValue
                        Case "oBIXServerAllowAnonymous" : ModuleCommon.oBIXServerAllowAnonymous = BooleanValue
                        Case "oBIXServerAllowWrites" : ModuleCommon.oBIXServerAllowWrites = BooleanValue
                        Case "oBIXServerExposeAlarms" : ModuleCommon.oBIXServerExposeAlarms = BooleanValue
                        Case "oBIXServerExposeAlarmLogs" : ModuleCommon.oBIXServerExposeAlarmLogs = BooleanValue
                        Case "oBIXServerExposeHistories" : ModuleCommon.oBIXServerExposeHistories = BooleanValue
                        Case "LogTransactionsoBIXServer" : OASLogs.m_LogTransactionsoBIXServer = BooleanValue
                        Case Else : Return "Not an oBIX server option: " & Name
                    End Select
            End Select
            Return ""
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
            Return oBIXServerOptionLabel(Name) & ": the value " & If(Value Is Nothing, "(none)", "'" & Value.ToString & "'") & " is not valid."
        End Try
    End Function

#End Region

End Class
