' Stands in for the ToolboxVB library's ToolBox.Platform.OS: names the operating system the program runs on.
Namespace ToolBox.Platform
    Public NotInheritable Class OS
        ''' <summary>"win", "mac" or "gnu" (Linux and other Unix).</summary>
        Public Shared Function GetCurrent() As String
            If OperatingSystem.IsWindows() Then Return "win"
            If OperatingSystem.IsMacOS() Then Return "mac"
            Return "gnu"
        End Function
    End Class
End Namespace
