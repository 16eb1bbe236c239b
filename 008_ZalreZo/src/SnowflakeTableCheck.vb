''' <summary>
''' What the existence check found for one table, with the response it was read from (whose
''' body holds the table's columns when it exists).
''' </summary>
Friend Class SnowflakeTableCheck

    Friend Property State As SnowflakeTableState = SnowflakeTableState.Unknown
    Friend Property Response As SnowflakeResponse = New SnowflakeResponse
    Friend Property QualifiedTable As String = ""

    ''' <summary>A phrase for the channel's log lines, e.g. "table D.S.T does not exist".</summary>
    Friend Function Describe() As String
        Select Case State
            Case SnowflakeTableState.Exists
                Return "table " & QualifiedTable & " exists"
            Case SnowflakeTableState.Missing
                Return "table " & QualifiedTable & " does not exist"
            Case Else
                Return "whether table " & QualifiedTable & " exists could not be determined (" & Response.Describe() & ")"
        End Select
    End Function

End Class
