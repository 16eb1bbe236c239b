Namespace oBIXDriver

    ''' <summary>
    ''' The enumeration a tag defines itself (OPC Enumerated): its names and, when the tag uses an
    ''' enumerated index, the number each name stands for. Without an index a name stands for its
    ''' zero-based position, as the tag reads it.
    ''' </summary>
    Friend NotInheritable Class ObixLocalEnum

        Private ReadOnly m_Names As String()
        Private ReadOnly m_Index As Integer()

        ''' <param name="names">The enumerated names.</param>
        ''' <param name="index">The number of each name, or Nothing to number them by position.</param>
        Friend Sub New(names As String(), index As Integer())
            m_Names = If(names, Array.Empty(Of String)())
            m_Index = index
        End Sub

        ''' <summary>The name a number stands for.</summary>
        ''' <returns>False when no name has that number.</returns>
        Friend Function TryName(number As Double, ByRef name As String) As Boolean
            name = Nothing
            If m_Index IsNot Nothing Then
                For i As Integer = 0 To m_Index.Length - 1
                    ' The first position carrying the number gives the name, as the tag reads it.
                    If m_Index(i) = number Then
                        If i >= m_Names.Length Then Return False
                        name = m_Names(i)
                        Return True
                    End If
                Next
                Return False
            End If
            If number < 0 OrElse number >= m_Names.Length OrElse number <> Math.Floor(number) Then Return False
            name = m_Names(CInt(number))
            Return True
        End Function

        ''' <summary>The number a name stands for; the name is matched exactly.</summary>
        ''' <returns>False when the enumeration has no such name.</returns>
        Friend Function TryNumber(name As String, ByRef number As Long) As Boolean
            number = 0
            Dim position As Integer = Array.IndexOf(m_Names, name)
            If position < 0 Then Return False
            If m_Index Is Nothing Then
                number = position
                Return True
            End If
            If position >= m_Index.Length Then Return False
            number = m_Index(position)
            Return True
        End Function

    End Class

End Namespace
