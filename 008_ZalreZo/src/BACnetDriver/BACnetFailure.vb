Imports System

Namespace BACnetDriver

    ''' <summary>
    ''' Classifies BACnet exceptions into device-reported vs network-timeout
    ''' failures so the driver can raise the appropriate system error.
    ''' </summary>
    Public NotInheritable Class BACnetFailure

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Classifies the failure behind <paramref name="ex"/>. Unwraps
        ''' AggregateException for a genuine timeout signature; anything else
        ''' counts as a device-reported failure. Never throws; returns
        ''' Rejected for a Nothing input.
        ''' </summary>
        Public Shared Function Classify(ByVal ex As Exception) As BACnetFailureKind
            Dim current As Exception = ex
            ' Unwrapping stops at an AggregateException that has no inner exception. That
            ' exception is then classified by its own type and message.
            While TypeOf current Is AggregateException AndAlso current.InnerException IsNot Nothing
                current = current.InnerException
            End While
            If current Is Nothing Then Return BACnetFailureKind.Rejected

            ' TaskCanceledException derives from OperationCanceledException, so it also counts as
            ' a timeout.
            If TypeOf current Is TimeoutException OrElse
               TypeOf current Is OperationCanceledException Then
                Return BACnetFailureKind.Timeout
            End If

            ' Only the innermost message is checked, and the match ignores case. Any other wording
            ' counts as Rejected.
            If current.Message IsNot Nothing AndAlso
               current.Message.IndexOf("timeout", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return BACnetFailureKind.Timeout
            End If

            Return BACnetFailureKind.Rejected
        End Function

    End Class

End Namespace
