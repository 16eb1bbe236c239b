' Runs the engine until a stop is asked for: Ctrl+C and SIGTERM both cancel the default
' termination and set one shared event, so the wait ends and HostShutdown runs before exit.
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Starts the engine as its host service would: HostInit, run until Ctrl+C or SIGTERM, then HostShutdown.
''' </summary>
Module Program
    Sub Main()
        Dim stopRequested As New ManualResetEventSlim(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               stopRequested.Set()
                                           End Sub
        ' Using keeps the SIGTERM registration alive until after HostShutdown, so a second signal
        ' is still caught.
        Using PosixSignalRegistration.Create(PosixSignal.SIGTERM, Sub(context)
                                                                     context.Cancel = True
                                                                     stopRequested.Set()
                                                                 End Sub)
            ZalreZo.ModuleHostInterface.HostInit()
            ' HostInit must have returned first.
            stopRequested.Wait()
            ZalreZo.ModuleHostInterface.HostShutdown()
        End Using
    End Sub
End Module
