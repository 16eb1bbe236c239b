''' <summary>
''' Base for the messaging providers: each accepts credentials, then sends SMS or voice messages,
''' returning the outcome as a string.
''' </summary>
Public MustInherit Class ClassSMS

    Public MustOverride Sub Authenticate(ByVal UsernameOrSID As String, ByVal KeyOrToken As String)
    Public MustOverride Function SendSMSMessage(ByVal FromNum As String, ByVal ToNum As String, ByVal Message As String) As String
    Public MustOverride Function SendVoiceMessage(ByVal FromNum As String, ByVal ToNum As String, ByVal Message As String, ByVal Language As String) As String


End Class
