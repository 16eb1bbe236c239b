Imports System.Runtime.Serialization


Partial Friend Class ClassParameter
    Implements ISerializable

    ''' <summary>
    ''' Sends the value-and-quality status only when quality differs from the last one sent, or
    ''' none has been sent yet.
    ''' </summary>
    Friend Sub RefreshNVQT()
        'Only Refresh if value param
        If isValueParam Then
            'Check it there is a different required in quality
            If m_Quality <> m_LastNVQTQuality OrElse m_LastNVQTSet = False Then
                ' If this call throws, the flags below stay unchanged, so the next call sends
                ' again.
                FENREVELTags.UpdateNVQT(
                    m_FullTagPath,
                    m_ShortTagName,
                    m_Quality,
                    m_GroupNames)

                'Only set these properter after already updated NVQTstr
                m_LastNVQTSet = True
                m_LastNVQTQuality = m_Quality
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports good quality whatever m_Quality holds, and skips the send when good was already
    ''' the last status sent.
    ''' </summary>
    Friend Sub SetNVQTRuntimeStopped()
        'Only Refresh if value param
        If isValueParam Then
            'Check it there is a different required in quality
            If m_LastNVQTQuality = False OrElse m_LastNVQTSet = False Then
                FENREVELTags.UpdateNVQT(
                    m_FullTagPath,
                    m_ShortTagName,
                    True,
                    m_GroupNames)

                'Only set these properter after already updated NVQTstr
                m_LastNVQTSet = True
                m_LastNVQTQuality = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' Quality defaults to good. Errors are logged only when m_LogErrors is set, and are never
    ''' rethrown.
    ''' </summary>
    Private Sub UpdateTargetValue(Value As Object,
                                  CurrentTimeValue As DateTime,
                                  Optional Quality As Boolean = True)
        If Not m_ParameterTarget Is Nothing Then
            Try

                'Set the value
                m_ParameterTarget.m_TargetValue = Value
                m_ParameterTarget.m_TargetQuality = Quality

                CheckTargetWrite(False)

            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: UpdateTargetValue: Main Exception: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' m_PreviousTargetWrite is cleared even when no pending write was added for this tag.
    ''' </summary>
    Friend Sub CheckToRemoveTargetWrite()
        If Not m_ParameterTarget Is Nothing Then
            If m_ParameterTarget.m_PreviousTargetAdded Then
                FENREVELTarget.RemoveTargetWrite(m_FullTagPath)

                'Set at false
                m_ParameterTarget.m_PreviousTargetAdded = False
            End If

            'Set to false
            m_ParameterTarget.m_PreviousTargetWrite = False
        End If
    End Sub


End Class
