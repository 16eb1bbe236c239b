' Declares the oBIX read paths and a reader contract for adding and removing tags with an href and
' rate, ticking, and shutting down or abandoning.
Option Strict Off
Option Explicit On

Imports System.Threading.Tasks

Namespace oBIXDriver

    Friend Enum ObixReadPath
        Watch
        Batch
        [Get]
    End Enum

    Friend Interface IObixReader
        Sub SetTag(tag As String, href As String, rateSeconds As Double)
        Sub RemoveTag(tag As String)
        Function TickAsync() As Task
        Function ShutdownAsync() As Task
        Function AbandonAsync() As Task
    End Interface

End Namespace
