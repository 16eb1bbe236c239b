''' <summary>
''' Holds the settings of one database-backed tag: a table name, a field name and data type, a where
''' string and an order-by string, with each of the three text parts paired with a Boolean and a tag
''' name. An object is built either directly from values or from a flat object array read from file,
''' and GetDataToStore writes the matching flat list. The writer and the file constructor must agree
''' on field order. The writer emits a leading True flag, a version number, a block size and then
''' the eleven fields, and the file constructor starts reading at the version in that same order.
''' </summary>
Friend Class ClassParameterDatabaseTag

    ''' <summary>
    ''' Empty strings, False and Double are the defaults, and they stay in any field that a failed
    ''' file read never reaches.
    ''' </summary>
    Friend m_TableName As String = ""
    Friend m_UseTagValueForTableName As Boolean = False
    Friend m_TagForTableName As String = ""
    Friend m_FieldName As String = ""
    Friend m_FieldDataType As ClassFENREVELProperties.DBFieldTypes = ClassFENREVELProperties.DBFieldTypes.Double
    Friend m_WhereString As String = ""
    Friend m_UseTagValueForWhereString As Boolean = False
    Friend m_TagForWhereString As String = ""
    Friend m_OrderByString As String = ""
    Friend m_UseTagValueForOrderByString As Boolean = False
    Friend m_TagForOrderByString As String = ""

    Public Sub New(ByVal NewTableName As String, _
                                ByVal NewUseTagValueForTableName As Boolean, _
                                ByVal NewTagForTableName As String, _
                                ByVal NewFieldName As String, _
                                ByVal NewFieldDataType As ClassFENREVELProperties.DBFieldTypes, _
                                ByVal NewWhereString As String, _
                                ByVal NewUseTagValueForWhereString As Boolean, _
                                ByVal NewTagForWhereString As String, _
                                ByVal NewOrderByString As String, _
                                ByVal NewUseTagValueForOrderByString As Boolean, _
                                ByVal NewTagForOrderByString As String _
                                )

        'constructor from scratch
        Try
            Me.m_TableName = NewTableName
            Me.m_UseTagValueForTableName = NewUseTagValueForTableName
            Me.m_TagForTableName = NewTagForTableName
            Me.m_FieldName = NewFieldName
            Me.m_FieldDataType = NewFieldDataType
            Me.m_WhereString = NewWhereString
            Me.m_UseTagValueForWhereString = NewUseTagValueForWhereString
            Me.m_TagForWhereString = NewTagForWhereString
            Me.m_OrderByString = NewOrderByString
            Me.m_UseTagValueForOrderByString = NewUseTagValueForOrderByString
            Me.m_TagForOrderByString = NewTagForOrderByString

        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassParameterDatabaseTag: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' IndexWithinArray must point at the version number on entry. Because it is passed ByRef, on
    ''' return it points at the first value after this block, ready for the next object's reader.
    ''' </summary>
    Public Sub New(ByVal ValuesArray() As Object, _
                   ByRef IndexWithinArray As Integer)

        'constructor from file data

        Dim VersionNumber As Integer
        ' A value of -1 means no size was stored. Only blocks of version 8 and later carry one, so
        ' older data is walked field by field and the index ends wherever the last read left it.
        Dim SizeOfThisBlock As Integer = -1
        Dim IndexWithinArrayAtStart As Integer

        Try

            IndexWithinArrayAtStart = IndexWithinArray

            VersionNumber = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1
            ' Version 7 and earlier have no size slot, so in those blocks the first field comes
            ' straight after the version.
            If VersionNumber >= 8 Then
                SizeOfThisBlock = CType(ValuesArray(IndexWithinArray), Integer)
                IndexWithinArray += 1
            End If

            Me.m_TableName = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_UseTagValueForTableName = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray += 1
            Me.m_TagForTableName = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_FieldName = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_FieldDataType = CType(ValuesArray(IndexWithinArray), ClassFENREVELProperties.DBFieldTypes)
            IndexWithinArray += 1
            Me.m_WhereString = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_UseTagValueForWhereString = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray += 1
            Me.m_TagForWhereString = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_OrderByString = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_UseTagValueForOrderByString = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray += 1
            Me.m_TagForOrderByString = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1

        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassParameterDatabaseTag: New from file: Main Exception: " & ex.Message)
            End If
        End Try

        ' This check sits outside the Try, so the jump still happens after a cast failure part way
        ' through and skips whatever remains of this block. With the version-9 layout the size is
        ' 13 (version, size and eleven fields), so a block read from index 40 leaves the index at
        ' 53.
        If SizeOfThisBlock > -1 Then
            'size is available, override position as necessary
            IndexWithinArray = IndexWithinArrayAtStart + SizeOfThisBlock
        End If
    End Sub

    ''' <summary>
    ''' Returns the block as a list that starts with True. On any exception it returns a one-item
    ''' list holding False instead, so the caller sees that no block follows.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)

        Try

            Dim AllToSave As New List(Of Object)

            Dim VersionNumber As Integer = 9    'note: increment this as the data pattern changes for backward compatibility
            AllToSave.Add(True)
            AllToSave.Add(VersionNumber)

            ' The size slot is reserved here and filled in last, once the number of items is
            ' known.
            Dim IndexWhereWeCanPutSize As Integer = AllToSave.Count
            AllToSave.Add(-1)   'size of this block of data

            AllToSave.Add(Me.m_TableName)
            AllToSave.Add(Me.m_UseTagValueForTableName)
            AllToSave.Add(Me.m_TagForTableName)
            AllToSave.Add(Me.m_FieldName)
            AllToSave.Add(Me.m_FieldDataType)
            AllToSave.Add(Me.m_WhereString)
            AllToSave.Add(Me.m_UseTagValueForWhereString)
            AllToSave.Add(Me.m_TagForWhereString)
            AllToSave.Add(Me.m_OrderByString)
            AllToSave.Add(Me.m_UseTagValueForOrderByString)
            AllToSave.Add(Me.m_TagForOrderByString)

            ' Subtracting one leaves out the leading True flag. The 14 items give a size of 13,
            ' counted from the version number, which matches the reader's jump from its start
            ' index.
            AllToSave(IndexWhereWeCanPutSize) = AllToSave.Count - 1     'this is the data size

            Return AllToSave

        Catch ex As Exception
            Dim NothingToSave As New List(Of Object)
            NothingToSave.Add(False)
            If m_LogErrors Then
                LogError("ClassParameterDatabaseTag: GetDataToStore: Main Exception: " & ex.Message)
            End If
            Return NothingToSave
        End Try

    End Function

End Class
