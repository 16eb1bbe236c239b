Namespace oBIXDriver

    ' The license is the engine's. This gate holds only that an unlicensed
    ' connect was already refused, so the refusal is logged once instead of
    ' on every retry.

    Friend NotInheritable Class ObixLicenseGate

        Private ReadOnly m_InterfaceName As String
        Private ReadOnly m_LogError As Action(Of String)
        Private m_Refused As Boolean

        Friend Sub New(ByVal interfaceName As String)
            Me.New(interfaceName, AddressOf FENREVELLogs.LogError)
        End Sub

        Friend Sub New(ByVal interfaceName As String, ByVal logError As Action(Of String))
            m_InterfaceName = interfaceName
            m_LogError = logError
        End Sub

        ''' <summary>
        '''  Whether a connect may open the connection. False means the license
        '''  does not hold the oBIX feature, so the connect is refused and every
        '''  tag goes Bad. The refusal is logged once, then again only after a
        '''  grant.
        ''' </summary>
        Friend Function MayConnect() As Boolean
            Return MayConnect(FENREVELLicense.oBIX_License)
        End Function

        ''' <summary>
        ''' A granted check clears the refused flag, so a licence that is later lost is logged
        ''' again. For instance refused, refused, granted, refused logs two lines.
        ''' </summary>
        Friend Function MayConnect(ByVal licensed As Boolean) As Boolean
            If licensed Then
                m_Refused = False
                Return True
            End If

            ' Only the first refusal since the last grant reaches the log. Later refusals just
            ' return False.
            If Not m_Refused Then
                m_Refused = True
                m_LogError.Invoke("oBIX driver interface " & m_InterfaceName &
                ": not connected, oBIX is not licensed. Its tags are Bad.")
            End If

            Return False
        End Function

    End Class

End Namespace
