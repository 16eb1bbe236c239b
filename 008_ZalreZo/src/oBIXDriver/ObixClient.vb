' Holds write options for the oBIX driver and a queued write entry that pairs a tag and request
' with a completion callback run at most once.
Imports System.Collections.Concurrent
Imports System.Net.Http.Headers
Imports System.Net.Mime.MediaTypeNames
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Xml.Serialization
Imports ZalreZo.oBIXDriver
Imports ToolboxVB

Namespace oBIXDriver

    Friend NotInheritable Class ObixWriteSettings
        Property SingleWrite As Boolean
        Property WriteLatestValueOnly As Boolean
        Property ReadAfterWrite As Boolean
    End Class
    Friend NotInheritable Class ObixQueuedWrite
        Public ReadOnly Tag As String
        Public ReadOnly Request As ObixWriteRequest

        Friend Sub New(tag As String, request As ObixWriteRequest,
                   [done] As Action(Of ObixWriteOutcome))
            ' Only tag is checked for null; a null done makes Complete do nothing.
            If tag Is Nothing Then Throw New ArgumentNullException(NameOf(tag))
            Me.Tag = tag
            Me.Request = request
            m_Done = [done]
        End Sub

        Private m_Done As Action(Of ObixWriteOutcome)

        Friend Sub Complete(outcome As ObixWriteOutcome)
            ' The atomic swap to Nothing lets just the first of several or concurrent Complete
            ' calls run the callback.
            Dim cb = Interlocked.Exchange(m_Done, Nothing)
            If cb IsNot Nothing Then cb(outcome)
        End Sub

    End Class

End Namespace
