''' <summary>
''' Holds one connection number, fixed by the constructor, plus a dictionary of already-processed
''' keys and a pending name that starts empty.
''' </summary>
Public Class ClassDBsBeingProcessed
    Friend DBConnectionNumber As String
    Friend DBsAlreadyProcessed As New Dictionary(Of String, Object)
    Friend DBPending As String = ""
    Public Sub New(ByVal NewDBConnectionNumber As String)
        DBConnectionNumber = NewDBConnectionNumber
    End Sub
End Class
