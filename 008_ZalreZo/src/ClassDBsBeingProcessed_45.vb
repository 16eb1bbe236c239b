''' <summary>
''' Tracks, per connection number, which databases have been handled and which one is pending.
''' DBPending starts empty.
''' </summary>
Public Class ClassDBsBeingProcessed_45

    Friend DBConnectionNumber As String
    Friend DBsAlreadyProcessed As New Dictionary(Of String, Object)    ' String, object is just a dummy value to create a dictionary list that can be used to test if an item is on the list.
    Friend DBPending As String = ""

#Region "Constructors"

    Public Sub New(NewDBConnectionNumber As String)
        DBConnectionNumber = NewDBConnectionNumber
    End Sub

#End Region

End Class
