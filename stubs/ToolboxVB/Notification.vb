' Stands in for the ToolboxVB library's ToolBox.Notification: where the shell bridge reports a command's errors.
Namespace ToolBox.Notification
    Public Interface INotificationSystem
        Sub Notify(title As String, message As String)
    End Interface

    ''' <summary>Writes notifications to standard error.</summary>
    Public Class NotificationSystem
        Implements INotificationSystem

        Public Shared ReadOnly Property [Default] As INotificationSystem = New NotificationSystem()

        Public Sub Notify(title As String, message As String) Implements INotificationSystem.Notify
            Console.Error.WriteLine(title & ": " & message)
        End Sub
    End Class
End Namespace
