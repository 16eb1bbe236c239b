''' <summary>
''' Pairs a group number with an item number; the constructor sets both, and the Friend fields stay
''' writable afterwards.
''' </summary>
Public Class ClassABGroupNumberAndItemNumber
    Friend GroupNumber As Integer
    Friend ItemNumber As Integer
    Public Sub New(NewGroupNumber As Integer, NewItemNumber As Integer)
        GroupNumber = NewGroupNumber
        ItemNumber = NewItemNumber
    End Sub
End Class
