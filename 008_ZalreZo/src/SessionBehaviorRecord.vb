'========================================================================================================================================
'supporting class for usage tracking
Friend Class SessionBehaviorRecord
    ''' <summary>
    ''' Set once by the constructor and never changed afterwards.
    ''' </summary>
    Public ReadOnly SessionId As String
    ''' <summary>
    ''' Every session starts as Unknown transport, with all the flags below False, until code
    ''' updates them.
    ''' </summary>
    Public Transport As SessionTransport = SessionTransport.Unknown
    Public IsConfigApp As Boolean = False
    Public SubscribedToAlarms As Boolean = False
    Public SubscribedToTrends As Boolean = False
    Public SubscribedToTagData As Boolean = False
    Public SubscribedToDataLog As Boolean = False
    Public SubscribedToAlarmLog As Boolean = False
    ''' <summary>
    ''' Captured in UTC when the object is constructed, because field initializers run as part of
    ''' construction.
    ''' </summary>
    Public ReadOnly FirstObserved As DateTime = DateTime.UtcNow

    Public Sub New(newSessionId As String)
        Me.SessionId = newSessionId
    End Sub
End Class
'----------------------------------------------------------------------------------------------------------------------------------------
