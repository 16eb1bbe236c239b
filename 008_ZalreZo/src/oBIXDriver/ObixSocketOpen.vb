Namespace oBIXDriver

    ''' <summary>
    ''' The outcome of opening a WebSocket: the upgrade succeeded, or why it failed.
    ''' </summary>
    Friend NotInheritable Class ObixSocketOpen

        ''' <summary>ObixFailure.None when the upgrade succeeded.</summary>
        Public Property Failure As ObixFailure

        ''' <summary>The HTTP status the server refused the upgrade with; 0 when none arrived.</summary>
        Public Property StatusCode As Integer

        ''' <summary>True when no connection was made, so the server received nothing.</summary>
        Public Property NeverConnected As Boolean

        ''' <summary>What went wrong; Nothing on success.</summary>
        Public Property Message As String

        Public ReadOnly Property Succeeded As Boolean
            Get
                Return Failure = ObixFailure.None
            End Get
        End Property

    End Class

End Namespace
