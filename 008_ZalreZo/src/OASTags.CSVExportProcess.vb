Imports System.Text

Partial Friend Class OASTags

#Region "CSV Export Process"

    ''' <summary>
    ''' Builds the tag property rows behind the CSV export and SecureGetTagProperties. Each column
    ''' is a CSV heading ("Value - Data Type"); its value is read through the same
    ''' parameter/property pair the CSV import sets (m_CSVImportTagPropertyNames) with
    ''' localGetTag_Parameter_ValueProcess, "G&lt;N&gt; - &lt;Property&gt;" columns from the tag's
    ''' group chain. Tags are those under ReferenceGroups plus those named in TagNamesRequested
    ''' (all tags when both are empty); names not found are left out.
    ''' Version 1: {"Success", row, row...}, each row one delimited CSV line in header order
    ''' (the columns of CSVHeaderString, kept to DesiredColumns when given, group columns always).
    ''' Version 2: {"Success", headings, row, row...}, headings in DesiredColumns order ("Tag"
    ''' first when not asked for), each row an Object array, or a String array unless
    ''' ValuesAsObjects.
    ''' </summary>
    Private Shared Function localReturnCSVTagStringsProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroups() As String, ByVal DesiredColumns() As String, ByVal TagNamesRequested() As String, ByVal ValuesAsObjects As Boolean, ByVal Version As Integer, ByVal UseProtobuf As Boolean, ByVal IncludeGroupColumns As Boolean) As Object

        SetupCSVParameterLists()

        ' UDI driver columns are known only once the drivers are loaded, as in the import.
        If Not OASUDI.m_UDIDriverSDK.CSVPropertyNamesChecked Then
            OASUDI.m_UDIDriverSDK.CSVPropertyNamesChecked = True
            SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                For Each UDIKVP As KeyValuePair(Of String, Object) In OASUDI.m_UDIDriverSDK.AllTagUDICSVImportTagPropertyNamesHashtable
                    If Not m_CSVImportTagPropertyNames.ContainsKey(UDIKVP.Key) Then m_CSVImportTagPropertyNames.Add(UDIKVP.Key, UDIKVP.Value)
                Next
            End SyncLock
        End If

        Dim HasDesired As Boolean = DesiredColumns IsNot Nothing AndAlso DesiredColumns.Length > 0
        Dim Columns As New List(Of String)

        If Version >= 2 Then
            If HasDesired Then
                If Array.IndexOf(DesiredColumns, "Tag") < 0 Then Columns.Add("Tag")
                Columns.AddRange(DesiredColumns)
            Else
                Columns.AddRange(HeaderColumns(IncludeGroupColumns))
            End If
        Else
            For Each Heading As String In HeaderColumns(IncludeGroupColumns)
                If Not HasDesired OrElse ParseGroupColumnLevel(Heading) > 0 OrElse Array.IndexOf(DesiredColumns, Heading) >= 0 Then Columns.Add(Heading)
            Next
        End If

        Dim ReturnList As New List(Of Object)
        ReturnList.Add("Success")
        If Version >= 2 Then
            If ValuesAsObjects Then
                ReturnList.Add(Columns.Cast(Of Object).ToArray)
            Else
                ReturnList.Add(Columns.ToArray)
            End If
        End If

        Dim RowCount As Integer = 0

        SyncLock m_Tags

            For Each FullName As String In SelectExportTagNames(ReferenceGroups, TagNamesRequested)

                Dim Tag As ClassTag = TryCast(m_Tags(FullName), ClassTag)
                If Tag Is Nothing Then Continue For

                Dim Row(Columns.Count - 1) As Object
                For ColumnIndex As Integer = 0 To Columns.Count - 1
                    Row(ColumnIndex) = ExportCellValue(Tag, FullName, Columns(ColumnIndex))
                Next

                If Version >= 2 Then
                    If ValuesAsObjects Then
                        ReturnList.Add(Row)
                    Else
                        ReturnList.Add(Array.ConvertAll(Row, Function(Cell) If(Cell Is Nothing, "", Cell.ToString)))
                    End If
                Else
                    ReturnList.Add(CSVLine(Row))
                End If
                RowCount += 1

            Next

        End SyncLock

        If RowCount = 0 AndAlso Version < 2 Then
            If ValuesAsObjects Then Return New Object() {"Error", "There are no Tags to Export"}
            Return New String() {"Error", "There are no Tags to Export"}
        End If

        If Version < 2 AndAlso Not ValuesAsObjects Then Return ReturnList.Cast(Of String).ToArray
        Return ReturnList.ToArray

    End Function

    ''' <summary>The headings of the CSV header, in its order, "Last Column" included so that the group columns after it keep their place.</summary>
    Private Shared Function HeaderColumns(ByVal IncludeGroupColumns As Boolean) As List(Of String)
        Dim Header As String = CStr(CSVHeaderString(IncludeGroupColumns)(0))
        Dim Headings As New List(Of String)(Header.Split(New String() {CSVDelimiter}, StringSplitOptions.None))
        Headings.RemoveAll(Function(Heading) Heading = "")
        Return Headings
    End Function

    ''' <summary>
    ''' Sorted full names of the tags under the reference groups ("" for all) and of the tags
    ''' named; all tags when neither is given. Called under the m_Tags lock.
    ''' </summary>
    Private Shared Function SelectExportTagNames(ByVal ReferenceGroups() As String, ByVal TagNamesRequested() As String) As List(Of String)
        Dim Names As New SortedSet(Of String)(StringComparer.Ordinal)
        Dim NoGroups As Boolean = ReferenceGroups Is Nothing OrElse ReferenceGroups.Length = 0
        Dim NoNames As Boolean = TagNamesRequested Is Nothing OrElse TagNamesRequested.Length = 0

        If Not NoGroups OrElse NoNames Then
            For Each TagName As String In m_Tags.Keys
                If NoGroups Then
                    Names.Add(TagName)
                Else
                    For Each Group As String In ReferenceGroups
                        If Group Is Nothing OrElse Group = "" OrElse TagName.StartsWith(Group & ".", StringComparison.Ordinal) Then
                            Names.Add(TagName)
                            Exit For
                        End If
                    Next
                End If
            Next
        End If

        If Not NoNames Then
            For Each TagName As String In TagNamesRequested
                If TagName IsNot Nothing AndAlso m_Tags.ContainsKey(TagName) Then Names.Add(TagName)
            Next
        End If

        Return Names.ToList
    End Function

    ''' <summary>
    ''' One cell: the tag's full name for "Tag", the group property for a group column, else the
    ''' property the CSV import sets for this heading ("Param - Label" with the label's words
    ''' joined when the import knows no such heading). Nothing when the property cannot be read.
    ''' </summary>
    Private Shared Function ExportCellValue(ByVal Tag As ClassTag, ByVal FullName As String, ByVal Heading As String) As Object
        If Heading = "Tag" Then Return FullName

        Dim GroupLevel As Integer = ParseGroupColumnLevel(Heading)
        If GroupLevel > 0 Then
            Dim Paths() As String = GroupChainPaths(Tag.ReferencePath)
            If GroupLevel > Paths.Length Then Return ""
            Return GroupCSVValue(OASTagGroups.GetGroupFromBase(Paths(GroupLevel - 1)), Paths(GroupLevel - 1), ParseGroupColumnProperty(Heading))
        End If

        Dim Parameter As String
        Dim PropertyName As String
        Dim Pair As ClassCSVParameterAndPropertyName = Nothing
        If m_CSVImportTagPropertyNames.ContainsKey(Heading) Then Pair = TryCast(m_CSVImportTagPropertyNames(Heading), ClassCSVParameterAndPropertyName)
        If Pair IsNot Nothing Then
            Parameter = Pair.ParameterName
            PropertyName = Pair.PropertyName
        Else
            Dim Separator As Integer = Heading.IndexOf(" - ", StringComparison.Ordinal)
            If Separator < 1 Then Return Nothing
            Parameter = Heading.Substring(0, Separator)
            PropertyName = Heading.Substring(Separator + 3).Replace(" ", "")
        End If

        Dim Result() As Object = localGetTag_Parameter_ValueProcess(Parameter, PropertyName, FullName, "")
        If Result Is Nothing OrElse CStr(Result(0)) <> "Success" Then Return Nothing
        Return Result(1)
    End Function

    ''' <summary>
    ''' One CSV record in the form the import reads (RFC 4180): a cell holding the delimiter, a
    ''' quote or a line break is quoted with inner quotes doubled; an empty text is written "" so
    ''' that it imports as empty, a missing value as nothing.
    ''' </summary>
    Private Shared Function CSVLine(ByVal Row() As Object) As String
        Dim Line As New StringBuilder
        For CellIndex As Integer = 0 To Row.Length - 1
            If CellIndex > 0 Then Line.Append(CSVDelimiter)
            Dim Cell As Object = Row(CellIndex)
            If Cell Is Nothing Then Continue For
            Dim Text As String
            If TypeOf Cell Is Double OrElse TypeOf Cell Is Single OrElse TypeOf Cell Is Decimal Then
                Text = CType(Cell, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Else
                Text = Cell.ToString
            End If
            If Text = "" OrElse Text.Contains(CSVDelimiter) OrElse Text.Contains("""") OrElse Text.Contains(vbCr) OrElse Text.Contains(vbLf) Then
                Line.Append("""").Append(Text.Replace("""", """""")).Append("""")
            Else
                Line.Append(Text)
            End If
        Next
        Return Line.ToString
    End Function

#End Region

End Class
