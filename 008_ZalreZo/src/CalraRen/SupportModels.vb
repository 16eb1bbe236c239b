' Plain data classes with public settable properties and no logic: a support bundle request can
' carry a guided walk, which holds its own list of steps and a terminal record.
Namespace CalraRen
Public Class SupportBundleRequest
    Public Property category As String
    Public Property target As String
    Public Property reason As ReasonDto
    Public Property customerDescription As String
    Public Property reproSteps As String
    Public Property issueStartedUtc As String
    Public Property route As String
    Public Property troubleshooting As List(Of SupportChecklistAnswer)
    Public Property guidedWalk As GuidedWalkDto

End Class
Public Class GuidedWalkDto
    Public Property category As String
    Public Property subtype As String
    Public Property treeId As String
    ''' <summary>
    ''' Auto-properties start as Nothing, so steps, terminal and every other property stay Nothing
    ''' until a caller assigns them.
    ''' </summary>
    Public Property steps As List(Of GuidedWalkStepDto)
    Public Property terminal As GuidedWalkTerminalDto
    Public Property pendingNodeId As String

End Class
Public Class GuidedWalkTerminalDto
    Public Property kind As String
    Public Property text As String
End Class
End Namespace
