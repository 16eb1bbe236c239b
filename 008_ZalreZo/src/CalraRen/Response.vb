' Declares two data classes made only of public properties, with no behaviour. One describes a
' categorised reason with evidence and targets; the other describes a question-and-answer step.
Imports System.Collections.Generic

Namespace CalraRen
Public Class ReasonDto
    Public Property category As String
    Public Property confidence As String
    Public Property headline As String
    Public Property evidence As List(Of String)
    Public Property firstAction As String
    Public Property targets As List(Of String)
End Class

Public Class GuidedWalkStepDto
    Public Property nodeId As String
    Public Property question As String
    Public Property answer As String
    Public Property auto As Boolean
    Public Property label As String
End Class
End Namespace
