Partial Friend Class OASConfig
    Partial Friend NotInheritable Class zk
        Public fns As List(Of String)
        Public fnt As String
        Public fnu As String

        Friend Sub fnv(label As String, oldStr As String, newStr As String)
            ' Ordinal comparison, so values differing only in letter case count as a change.
            If Not String.Equals(oldStr, newStr, StringComparison.Ordinal) Then
                fns.Add(label & ": " & FormatScalarForDiff(oldStr) & " → " & FormatScalarForDiff(newStr))

                ' Keep only the first differing pair; later differences only add lines.
                If fnt Is Nothing Then
                    fnt = oldStr
                    fnu = newStr
                End If
            End If
        End Sub
    End Class

End Class
