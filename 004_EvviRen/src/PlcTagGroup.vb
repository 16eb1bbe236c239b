''' <summary>
''' Classifies tag names by their syntax and groups tags that share a base name so that larger
''' groups can be read as one structure. AnalyzeTagPattern is the only parser. GroupByUdtBase calls
''' it for each tag and collects the results in a UdtGroupingResult, with each tag either in a
''' structure group or in the individual list. ShouldUseStructureRead is a separate check on member
''' count and size. BulkAdmissionResult holds the collections of a bulk admission pass and reports
''' their sizes through Summary.
''' </summary>
Public Class BulkAdmissionResult

    Public Property StructurallyValid As New List(Of TagRequest)

    Public Property Verified As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Property Suspect As New List(Of TagRequest)

    ''' <summary>
    ''' Keys are compared without regard to case, so two tag names that differ only in letter case
    ''' share one entry.
    ''' </summary>
    Public Property Invalid As New Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Property Admissible As New List(Of String)

    Public Property Flags As New List(Of String)

    Public Function Summary() As String
        ' Reports only counts, apart from Flags, which is joined with commas; an empty Flags list
        ' prints as "Flags=[]".
        Return $"StructValid={StructurallyValid.Count} " &
               $"Verified={Verified.Count} " &
               $"Admissible={Admissible.Count} " &
               $"Invalid={Invalid.Count} " &
               $"Suspect={Suspect.Count} " &
               $"Flags=[{String.Join(",", Flags)}]"
    End Function

End Class
Public Class TagPatternAnalyzer
    ''' <summary>
    ''' Analyserer et tag-navn for at bestemme om det kan bruge BLOCK_READ
    ''' </summary>
    Public Shared Function AnalyzeTagPattern(tagName As String) As TagPattern
        ' Null, empty or whitespace-only names return Invalid before any index lookup can run.
        If String.IsNullOrWhiteSpace(tagName) Then
            Return New TagPattern With {.PatternType = TagPatternType.Invalid}
        End If

        ' Check for UDT member syntax: UDT.Member[index]
        If tagName.Contains(".") AndAlso tagName.Contains("[") AndAlso tagName.Contains("]") Then
            Dim dotIndex = tagName.IndexOf(".")
            Dim bracketStart = tagName.IndexOf("[")

            ' This branch only applies when the first dot comes before the first bracket. For
            ' "Tag1.A[2]" the dot is at 4 and the bracket at 6, so it returns UdtMember with base
            ' "Tag1" and member "A[2]". The bracket text stays in the member name and ArrayIndex
            ' is left unset.
            If dotIndex < bracketStart Then
                Dim udtBase = tagName.Substring(0, dotIndex)
                Dim bracketEnd = tagName.IndexOf("]")
                Dim memberName = tagName.Substring(dotIndex + 1)

                Dim indexStr = tagName.Substring(bracketStart + 1, bracketEnd - bracketStart - 1)
                If Integer.TryParse(indexStr, Nothing) Then
                    Return New TagPattern With {
                        .PatternType = TagPatternType.UdtMember,
                        .UdtBaseName = udtBase,
                        .MemberName = memberName,
                        .OriginalTagName = tagName
                    }
                End If
            End If
        End If

        ' Check for array syntax: ArrayName[index] or ArrayName[index].Member
        If tagName.Contains("[") AndAlso tagName.Contains("]") Then
            ' "Arr[3].Speed" skips the branch above because its dot (6) follows its bracket (3).
            ' Here it gives arrayName "Arr" and index 3.
            Dim bracketStart = tagName.IndexOf("[")
            Dim bracketEnd = tagName.IndexOf("]")
            Dim arrayName = tagName.Substring(0, bracketStart)

            Dim indexStr = tagName.Substring(bracketStart + 1, bracketEnd - bracketStart - 1)
            Dim index As Integer
            ' A non-numeric index such as "Arr[i].X" falls through to the dotted check, where the
            ' two-part split yields UdtMember with base "Arr[i]".
            If Integer.TryParse(indexStr, index) Then

                ' Check if this is ArrayName[index].Member pattern
                If tagName.Contains(".") AndAlso tagName.IndexOf(".") > bracketEnd Then
                    Dim dotIndex = tagName.IndexOf(".")
                    Dim memberName = tagName.Substring(dotIndex + 1)
                    Return New TagPattern With {
                        .PatternType = TagPatternType.UdtArrayMember,
                        .UdtBaseName = arrayName,
                        .ArrayIndex = index,
                        .MemberName = memberName,
                        .OriginalTagName = tagName
                    }
                Else
                    ' Simple array access: ArrayName[index]
                    Return New TagPattern With {
                        .PatternType = TagPatternType.SimpleArray,
                        .UdtBaseName = arrayName,
                        .ArrayIndex = index,
                        .OriginalTagName = tagName
                    }
                End If
            End If
        End If

        ' Check for dotted UDT patterns: BaseUDT.Member or BaseUDT.Heat1.HeatNo
        If tagName.Contains(".") Then
            ' A name with a leading or trailing dot still splits into parts, one of them empty, so
            ' it is classified rather than rejected.
            Dim parts = tagName.Split("."c)
            If parts.Length = 2 Then
                ' Simple UDT member: BaseUDT.MemberName
                Return New TagPattern With {
                    .PatternType = TagPatternType.UdtMember,
                    .UdtBaseName = parts(0),
                    .MemberName = parts(1),
                    .OriginalTagName = tagName
                }
            ElseIf parts.Length > 2 Then
                ' Nested UDT member: BaseUDT.Level1.Level2.MemberName
                Return New TagPattern With {
                    .PatternType = TagPatternType.NestedUdtMember,
                    .UdtBaseName = parts(0),
                    .MemberName = String.Join(".", parts.Skip(1)),
                    .OriginalTagName = tagName
                }
            End If
        End If

        ' Default to atomic tag
        Return New TagPattern With {
            .PatternType = TagPatternType.Atomic,
            .UdtBaseName = tagName,
            .OriginalTagName = tagName
        }
    End Function

    ''' <summary>
    ''' Grupperer tags i UDT-strukturer der kan læses med BLOCK_READ
    ''' </summary>
    Public Shared Function GroupByUdtBase(tags As List(Of TagRequest)) As UdtGroupingResult
        Dim result As New UdtGroupingResult
        ' Case-insensitive keys let "Motor.Run" and "MOTOR.Stop" land in the same group.
        Dim udtGroups As New Dictionary(Of String, List(Of TagRequest))(StringComparer.OrdinalIgnoreCase)

        For Each tag In tags
            Dim pattern = AnalyzeTagPattern(tag.TagName)

            Select Case pattern.PatternType
                Case TagPatternType.UdtMember, TagPatternType.NestedUdtMember
                    If Not udtGroups.ContainsKey(pattern.UdtBaseName) Then
                        udtGroups(pattern.UdtBaseName) = New List(Of TagRequest)
                    End If
                    udtGroups(pattern.UdtBaseName).Add(tag)

                Case TagPatternType.UdtArrayMember
                    ' Gruppér array med UDT members: ArrayName[index].Member
                    If Not udtGroups.ContainsKey(pattern.UdtBaseName) Then
                        udtGroups(pattern.UdtBaseName) = New List(Of TagRequest)
                    End If
                    udtGroups(pattern.UdtBaseName).Add(tag)

                ' Invalid patterns also reach this branch, so a blank name ends up in
                ' IndividualTags.
                Case Else
                    ' Atomic tags og simple arrays behandles individuelt
                    result.IndividualTags.Add(tag)
            End Select
        Next

        ' Separer UDT-grupper der har nok members til structure read
        For Each group In udtGroups
            ' The threshold is inclusive. A base with exactly three tags becomes a structure
            ' group, while two tags under "Motor" are both added back to IndividualTags. Each
            ' input tag therefore appears exactly once in the result.
            If group.Value.Count >= 3 Then  ' Mindst 3 members for structure read
                result.UdtStructureGroups.Add(group.Key, group.Value)
            Else
                result.IndividualTags.AddRange(group.Value)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Bestemmer optimal læsemetode for UDT-struktur
    ''' </summary>
    Public Shared Function ShouldUseStructureRead(memberCount As Integer, totalUdtSize As Integer) As Boolean
        ' Konservative kriterier for structure reading
        If memberCount < 3 Then Return False  ' For få members

        ' Begræns til rimelig UDT størrelse (typisk under 1KB)
        If totalUdtSize > 1024 Then Return False

        Return True
    End Function
End Class

''' <summary>
''' Resultat af gruppering af tags efter UDT-base
''' </summary>
Public Class UdtGroupingResult
    ''' <summary>
    ''' Keys come from the case-insensitive grouping dictionary, so they are already distinct
    ''' without regard to case, even though this dictionary uses the default comparer.
    ''' </summary>
    Public Property UdtStructureGroups As New Dictionary(Of String, List(Of TagRequest))
    Public Property IndividualTags As New List(Of TagRequest)

    Public Function GetSummary() As String
        Return $"UDT Structures: {UdtStructureGroups.Count}, Individual Tags: {IndividualTags.Count}"
    End Function
End Class

''' <summary>
''' Beskriver mønsteret for et tag-navn
''' </summary>
Public Class TagPattern
    Public Property PatternType As TagPatternType
    Public Property UdtBaseName As String
    Public Property MemberName As String
    ''' <summary>
    ''' Only the two array patterns set this; the other patterns leave it Nothing.
    ''' </summary>
    Public Property ArrayIndex As Integer?
    Public Property OriginalTagName As String
End Class
