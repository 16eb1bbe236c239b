Option Explicit On
Option Strict On
Option Infer Off

Module Program
    <STAThread>
    Sub Main(args As String())
        ' Any exception from ProcessData is written to standard error and sets a failure exit code.
        Try
            ProcessData()
        Catch ex As Exception
            System.Console.Error.WriteLine(ex.ToString())
            System.Environment.ExitCode = 1
        End Try
    End Sub

End Module
