' Records a labelled "old → new" line for each field whose two strings differ, and keeps the first
' differing pair in RowOld and RowNew.
Partial Friend Class OASConfig
    Partial Friend NotInheritable Class FieldChanges
        ''' <summary>
        ''' Never created here, so the caller must assign it before AddIfChanged runs.
        ''' </summary>
        Public Changes As List(Of String)
        Public RowOld As String
        Public RowNew As String

        Friend Sub AddIfChanged(label As String, oldStr As String, newStr As String)
            ' Ordinal comparison, so a case-only difference counts as a change; two Nothing values
            ' are equal.
            If Not String.Equals(oldStr, newStr, StringComparison.Ordinal) Then
                Changes.Add(label & ": " & FormatScalarForDiff(oldStr) & " → " & FormatScalarForDiff(newStr))

                ' The pair is set only while RowOld is Nothing, so later changes don't overwrite
                ' it.
                If RowOld Is Nothing Then
                    RowOld = oldStr
                    RowNew = newStr
                End If
            End If
        End Sub
    End Class

End Class
