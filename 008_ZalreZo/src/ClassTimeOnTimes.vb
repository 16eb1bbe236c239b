' Holds a start time, an end time and a Double time-on value, and serializes them itself through
' ISerializable. GetObjectData writes version 1 and then the three fields under fixed key names,
' and the protected constructor reads those same keys back, so the key strings in both methods
' must stay identical.
Imports System.Runtime.Serialization

<Serializable()> Friend Class ClassTimeOnTimes
    Implements ISerializable

    Friend StartTime As DateTime
    Friend EndTime As DateTime
    Friend TimeOn As Double

    Public Sub New(ByVal NewStartTime As DateTime, ByVal NewEndTime As DateTime, ByVal NewTimeOn As Double)

        Try

            StartTime = NewStartTime
            EndTime = NewEndTime
            TimeOn = NewTimeOn

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassTimeOnTimes: New: Main Exception: " & ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' The formatter calls this during deserialization. A missing key or a value of the wrong type
    ''' throws, which is logged, and the fields not yet read keep their defaults.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        Try
            Dim version As Integer = info.GetInt32("TimeOnTimesVersion")
            ' Any version of 1 or more reads the same three keys, so data written with a higher
            ' version number still loads as long as it keeps these keys.
            If version >= 1 Then

                StartTime = info.GetDateTime("StartTime")
                EndTime = info.GetDateTime("EndTime")
                TimeOn = info.GetDouble("TimeOn")

            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassTimeOnTimes: New: Main Exception: " & ex.Message)

        End Try

    End Sub


    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            Dim version As Integer = 1
            info.AddValue("TimeOnTimesVersion", version)

            info.AddValue("StartTime", StartTime)
            info.AddValue("EndTime", EndTime)
            info.AddValue("TimeOn", TimeOn)


        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassTimeOnTimes: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
