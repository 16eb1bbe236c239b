' Holds one checklist question and its answer as strings.
Namespace CalraRen
Public Class SupportChecklistAnswer
    Public Property question As String
    Public Property answer As String
End Class
End Namespace
