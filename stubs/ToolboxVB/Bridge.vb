' Stands in for the ToolboxVB library's ToolBox.Bridge: runs shell commands through bash (or cmd.exe on Windows).
Imports System.Diagnostics
Imports ToolboxVB.ToolBox.Notification

Namespace ToolBox.Bridge
    ''' <summary>How a command's output is handled; Hidden: captured, not shown.</summary>
    Public Enum Output
        Hidden
    End Enum

    ''' <summary>A shell: the program and the switch that make it run one command line.</summary>
    Public Interface IBridgeSystem
        ReadOnly Property Program As String
        ReadOnly Property CommandSwitch As String
    End Interface

    Public NotInheritable Class BridgeSystem
        Implements IBridgeSystem

        Public Shared ReadOnly Property Bash As IBridgeSystem = New BridgeSystem("bash", "-c")
        Public Shared ReadOnly Property Bat As IBridgeSystem = New BridgeSystem("cmd.exe", "/c")

        Private ReadOnly _program As String
        Private ReadOnly _switch As String

        Private Sub New(program As String, commandSwitch As String)
            _program = program
            _switch = commandSwitch
        End Sub

        Public ReadOnly Property Program As String Implements IBridgeSystem.Program
            Get
                Return _program
            End Get
        End Property

        Public ReadOnly Property CommandSwitch As String Implements IBridgeSystem.CommandSwitch
            Get
                Return _switch
            End Get
        End Property
    End Class

    ''' <summary>What a command printed and its exit code.</summary>
    Public Class Response
        Public Property code As Integer
        Public Property stdout As String = ""
        Public Property stderr As String = ""
    End Class

    Public Class ShellConfigurator
        Private ReadOnly _system As IBridgeSystem
        Private ReadOnly _notification As INotificationSystem

        Public Sub New(system As IBridgeSystem, notificationSystem As INotificationSystem)
            _system = If(system, BridgeSystem.Bash)
            _notification = notificationSystem
        End Sub

        ''' <summary>Runs cmd in the shell (in dir where given) and waits for it to end.</summary>
        Public Function Term(cmd As String, Optional output As Output = Output.Hidden, Optional dir As String = "") As Response
            Dim info As New ProcessStartInfo(_system.Program) With {
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True}
            info.ArgumentList.Add(_system.CommandSwitch)
            info.ArgumentList.Add(cmd)
            If Not String.IsNullOrEmpty(dir) Then info.WorkingDirectory = dir
            Dim result As New Response()
            Try
                Using proc As Process = Process.Start(info)
                    Dim errTask = proc.StandardError.ReadToEndAsync()
                    result.stdout = proc.StandardOutput.ReadToEnd()
                    result.stderr = errTask.Result
                    proc.WaitForExit()
                    result.code = proc.ExitCode
                End Using
            Catch ex As Exception
                result.code = -1
                result.stderr = ex.Message
            End Try
            If result.code <> 0 AndAlso _notification IsNot Nothing Then
                _notification.Notify(cmd, result.stderr)
            End If
            Return result
        End Function
    End Class
End Namespace
