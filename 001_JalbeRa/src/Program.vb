Option Explicit On
Option Strict On
Option Infer Off

Module Program
    <STAThread>
    Sub Main(args As String())
        ' Any exception from ProcessData is swallowed, so Main always returns normally.
        Try
            ProcessData()
        Catch ex As Exception
        End Try
    End Sub

End Module
