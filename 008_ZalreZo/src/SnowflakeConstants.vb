''' <summary>
''' Supplies a partner identifier constant, a check for whether it contains a marker substring, and
''' a User-Agent string that is built once and cached. The string combines the identifier, the
''' executing assembly version, the OS name and architecture, and the last word of the .NET
''' framework description. Each probe has its own Try block, so a failure leaves only that part at
''' its default.
''' </summary>
Friend NotInheritable Class SnowflakeConstants

#Region "Partner identification"
    Friend Const PartnerCsid As String = "YOUR_PARTNER_CSID-PLACEHOLDER-DO-NOT-SHIP"
    Friend Const CsidPlaceholderMarker As String = "PLACEHOLDER-DO-NOT-SHIP"
#End Region

#Region "User-Agent"
    ''' <summary>
    ''' Empty means not yet built; the getter tests Length, so this must start as an empty string
    ''' rather than Nothing.
    ''' </summary>
    Private Shared m_UserAgent As String = ""
#End Region

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property CsidIsPlaceholder As Boolean
        Get
            ' An ordinal, case-sensitive substring test between the two constants above.
            Return PartnerCsid.Contains(CsidPlaceholderMarker)
        End Get
    End Property

    Friend Shared ReadOnly Property UserAgent As String
        Get
            If m_UserAgent.Length > 0 Then Return m_UserAgent

            Dim VersionStr As String = "0.0.0"
            Try
                Dim Assy As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                If Assy IsNot Nothing AndAlso Assy.GetName() IsNot Nothing Then
                    VersionStr = Assy.GetName.Version.ToString()
                End If
            Catch
            End Try

            Dim OSVerStr As String = "Unknown"
            Try
                Dim OSName As String
                If System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Windows) Then
                    OSName = "Windows"
                ElseIf System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Linux) Then
                    OSName = "Linux"
                ElseIf System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.OSX) Then
                    OSName = "macOS"
                ElseIf System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.FreeBSD) Then
                    OSName = "FreeBSD"
                Else
                    OSName = "Unknown"
                End If
                ' The architecture is the enum name lower-cased, giving e.g. Windows x64 or Linux
                ' arm64.
                OSVerStr = OSName & " " & System.Runtime.InteropServices.RuntimeInformation.OSArchitecture.ToString().ToLowerInvariant()
            Catch
            End Try

            Dim DotNetVerStr As String = "8.0.0"
            Try
                Dim FDESplit As String() = System.Runtime.InteropServices.RuntimeInformation.FrameworkDescription.Trim().Split(" "c)
                If FDESplit.Length > 0 Then
                    ' The last space-separated word of the description is taken as the runtime
                    ' version; if the lookup throws, 8.0.0 stays.
                    DotNetVerStr = FDESplit(FDESplit.Length - 1)
                End If
            Catch
            End Try

            ' {0} appears twice, so the identifier both starts the string and fills the trailing
            ' app= field.
            m_UserAgent = String.Format("{0}/{1} ({2}) DOTNET/{3} (app={0})", {PartnerCsid, VersionStr, OSVerStr, DotNetVerStr})
            Return m_UserAgent
        End Get
    End Property

End Class
