' Carries one inventory row from InspectCondition to the JSON projection in
' BuildSuppressionSnapshot. The date, daily and shelf fields hold text that InspectCondition has
' already formatted.
Namespace CalraRen
Partial Public Class AlarmAnalyticsControllerCore

    ' One row of the suppression inventory.
    Friend Class SuppressionRow
        Public Property Tag As String
        Public Property Limit As String
        Public Property Group As String
        Public Property Priority As Integer
        Public Property State As String
        Public Property ByTag As Boolean
        Public Property EnableTag As String
        Public Property EnableOnFalse As Boolean
        Public Property DateWindow As Boolean
        Public Property DateStart As String
        Public Property DateEnd As String
        Public Property DateActiveNow As Boolean
        Public Property DailyWindow As Boolean
        Public Property DailyStart As String
        Public Property DailyEnd As String
        Public Property EventOnly As Boolean
        Public Property Disabled As Boolean
        Public Property Document As String
        Public Property Shelved As Boolean
        Public Property ShelvedBy As String
        Public Property ShelvedReason As String
        Public Property ShelvedUntil As String
        Public Property Flags As List(Of String)

        ''' <summary>
        ''' Flags starts empty so InspectCondition can add warnings without a null check, and the
        ''' flagged count can read Flags.Count on every row.
        ''' </summary>
        Public Sub New()
            Flags = New List(Of String)
        End Sub
    End Class

End Class
End Namespace
