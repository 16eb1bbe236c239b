' Keeps shared UTC values that a timer refreshes every 30 ms: UTCTime, and
' UTCTimePlusWriteFrequencyWhenBad, which is set WriteFrequencyWhenBad seconds after it.
Imports System.Threading
Friend Class FENREVELTime
    Friend Shared dt1970 As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    Friend Shared UTCTime As Date = Date.UtcNow
    Friend Shared UTCTimePlusWriteFrequencyWhenBad As Date = UTCTime.AddSeconds(10)
    Private Shared ProcessUTCTimer As New Threading.Timer(AddressOf ProcessUTCTime, Nothing, 30, 30)
    Private Shared m_InProcessUTCTimer As Boolean = False

    Friend Shared m_DateAs1000YearsOld As Date = Date.UtcNow.AddYears(-1000)

    Private Shared Sub ProcessUTCTime(ByVal state As Object)
        ' The flag skips a tick while the previous one is still running.
        If Not m_InProcessUTCTimer Then
            m_InProcessUTCTimer = True

            UTCTime = Date.UtcNow

            ' Only 1 to 86400 seconds is accepted; any other value uses 10 seconds, the same as
            ' the startup value.
            If ModuleCommon.WriteFrequencyWhenBad > 0 And ModuleCommon.WriteFrequencyWhenBad < 86401 Then
                UTCTimePlusWriteFrequencyWhenBad = UTCTime.AddSeconds(ModuleCommon.WriteFrequencyWhenBad)
            Else
                UTCTimePlusWriteFrequencyWhenBad = UTCTime.AddSeconds(10)
            End If

            m_InProcessUTCTimer = False

        End If
    End Sub

End Class
