' Maps one database column to an ordered list of tag names, along with its data type, text length,
' insert-only flag and the last value read with its quality. Each tag is held as a ClassDBFieldTag
' that pairs a name with an order number. The constructor and the Tags setter drop repeated
' non-empty names and number the kept ones 0, 1, 2 in arrival order. The read-only properties walk
' those order numbers upward so their results line up by position, and split names of the form
' "\\node\tag" into a node part and a short part. The tag list is excluded from default
' serialization and is instead written and read through GetObjectData and the matching
' constructor, which take a key prefix and an index from the caller.
Imports System.Runtime.Serialization

'
' A DB field can contain one or more tags
' It will contain a list of the tag names and the relative position where data for that tag will be found
' A field will have a datatype
' The datatype will be for the final result of the datatypes from the <= number of tag values
'
<Serializable>
Public Class ClassDBField

    Private m_DBFieldName As String
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so every GetLength(0) call in this class works
    ''' on a new instance before any tags are assigned.
    ''' </summary>
    <NonSerialized>
    Private m_arrTags() As ClassDBFieldTag = {}
    Private m_DataType As ClassOASProperties.DataTypeDBTypes
    ''' <summary>
    ''' Default of 100 stays only for instances built with the parameterless constructor; the full
    ''' constructor and the deserializer overwrite it.
    ''' </summary>
    Private m_TextLength As Integer = 100
    Private m_ReadValue As Object
    Private m_ReadValueQuality As Boolean
    ''' <summary>
    ''' Stays -1 until a caller assigns it; nothing in this class reads it.
    ''' </summary>
    Private m_ArrayIndex As Integer = -1
    Private m_InsertOnly As Boolean = False
    ''' <summary>
    ''' Stays -1 until a caller assigns it; nothing in this class reads it.
    ''' </summary>
    Private m_ReadIndex As Integer = -1

    Private m_RecipeDBValueString As String = ""    'This will contain the string value read from the database if it is a recipe
    Private m_RecipeDBValueFormat As String = ""    'Format of the string above created through the recipe manager
    Private m_RecipeWorkingFieldsIndexForTagNames As Integer = -1   'This will be used to look for the index entry that will contain the tag names': this is updated to the same index as where the RecipeDBValueString was found

    Public Property ArrayIndex As Integer
        Get
            Return m_ArrayIndex
        End Get
        Set(value As Integer)
            m_ArrayIndex = value
        End Set
    End Property

    Public Property ReadIndex As Integer
        Get
            Return m_ReadIndex
        End Get
        Set(value As Integer)
            m_ReadIndex = value
        End Set
    End Property

    Public Property RecipeWorkingFieldsIndexForTagNames As Integer
        Get
            Return m_RecipeWorkingFieldsIndexForTagNames
        End Get
        Set(value As Integer)
            m_RecipeWorkingFieldsIndexForTagNames = value
        End Set
    End Property

    Public Property RecipeDBValueString As String   'RecipeDBvalueString is the string that will be read from the database
        Get
            Return m_RecipeDBValueString
        End Get
        Set(value As String)
            m_RecipeDBValueString = value
        End Set
    End Property

    Public Property RecipeDBValueFormat As String   'RecipeDBvalueFormat is the format that will allow us to translate Recipedbvaluestring to rows of values in the database
        Get
            Return m_RecipeDBValueFormat
        End Get
        Set(value As String)
            m_RecipeDBValueFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the names in storage position, not sorted by order number, with one entry per stored
    ''' tag including empty names. Index i here refers to the same tag as index i of
    ''' GetConvertedTagOrdersArray. An empty tag list gives a zero-length array, because the Dim
    ''' bound below becomes -1. On an exception the error is logged and the result is Nothing.
    ''' </summary>
    Friend Function GetConvertedTagnamesArray() As String()
        Try

            Dim strTemp(m_arrTags.GetLength(0) - 1) As String
            Dim intCount As Integer = m_arrTags.GetLength(0)
            If intCount > 0 Then
                For i = 0 To intCount - 1
                    strTemp(i) = m_arrTags(i).Tag
                Next
            End If
            Return strTemp

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: GetConvertedTagnamesArray: Main Exception: " + ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Companion to GetConvertedTagnamesArray, giving the order numbers in the same storage
    ''' positions. For tags added through this class, these come out as 0..n-1, because each new
    ''' entry is appended with the next order number.
    ''' </summary>
    Friend Function GetConvertedTagOrdersArray() As Integer()
        Try

            Dim intTemp(m_arrTags.GetLength(0) - 1) As Integer
            Dim intCount As Integer = m_arrTags.GetLength(0)
            If intCount > 0 Then
                For i = 0 To intCount - 1
                    intTemp(i) = m_arrTags(i).Order
                Next
            End If
            Return intTemp

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: GetConvertedTagOrdersArray: Main Exception: " + ex.Message)
            Return Nothing
        End Try

    End Function


    Public Property DBFieldName() As String
        Get
            Return m_DBFieldName
        End Get
        Set(ByVal Value As String)
            ' Empty values are ignored and the previous name is kept. In VB, Nothing compares
            ' equal to "" here, so assigning Nothing is ignored as well.
            If Value <> "" Then m_DBFieldName = Value
        End Set
    End Property

    'If this Field does the regular CRUD functions, then set this to false.  If it only does the Instant Write functions, set this to true
    Public Property InsertOnly() As Boolean
        Get
            Return m_InsertOnly
        End Get
        Set(ByVal value As Boolean)
            m_InsertOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The getter rebuilds the names sorted by order number by scanning the whole array once for
    ''' order 0, then again for 1, and so on. For example, stored entries ("B",1),("A",0) give
    ''' {"A","B"}. The Do loop stops once every entry has been counted, which depends on the orders
    ''' being consecutive from 0. The constructor, this setter and the deserializer all assign
    ''' orders that way.
    ''' </summary>
    Public Property Tags As String()
        Get

            Try
                Dim lstTemp As New List(Of String)

                Dim i As Integer
                Dim objTag As ClassDBFieldTag
                Dim intOrder As Integer = 0
                Dim intNumFound As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intNumFound < m_arrTags.GetLength(0)
                        For i = 0 To m_arrTags.GetLength(0) - 1
                            objTag = m_arrTags(i)
                            If objTag.Order = intOrder Then
                                lstTemp.Add(objTag.Tag)
                                intNumFound += 1
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If
                Return lstTemp.ToArray

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: Tags: Main Exception: " + ex.Message)
                Return Nothing
            End Try

        End Get
        Set(ByVal Value As String())
            Try

                ' The old list is discarded first. A failure further down, such as Value being
                ' Nothing, is therefore logged and leaves the field with no tags rather than the
                ' previous ones.
                m_arrTags = {}
                If Value.GetLength(0) > 0 Then
                    Dim i As Integer
                    Dim j As Integer
                    Dim boolFound As Boolean
                    Dim objTag As ClassDBFieldTag
                    Dim intOrder As Integer = 0
                    For i = 0 To Value.GetLength(0) - 1
                        ' A failure on one name is swallowed, and the loop moves on to the next
                        ' name.
                        Try

                            boolFound = False
                            If m_arrTags.GetLength(0) > 0 Then
                                For j = 0 To m_arrTags.GetLength(0) - 1
                                    objTag = CType(m_arrTags(j), ClassDBFieldTag)
                                    ' A name counts as a duplicate only if it matches a non-empty
                                    ' stored name, so empty names are always kept. For example,
                                    ' {"A","B","A","",""} stores A=0, B=1, ""=2, ""=3. Since And
                                    ' does not short-circuit, both comparisons are always
                                    ' evaluated.
                                    If objTag.Tag <> "" And objTag.Tag = Value(i) Then boolFound = True
                                Next
                            End If
                            If boolFound = False Then
                                ' The array grows by one element for each kept name; the new slot
                                ' is the last index, filled on the next line.
                                ReDim Preserve m_arrTags(m_arrTags.GetLength(0))
                                m_arrTags(m_arrTags.GetLength(0) - 1) = New ClassDBFieldTag(Value(i), intOrder)
                                intOrder += 1
                            End If

                        Catch ex As Exception

                        End Try
                    Next
                End If

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: Tags: Main Exception: " + ex.Message)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Gives one node name per non-empty tag, in order-number sequence, so the result can be
    ''' shorter than NumberOfTags. Splitting "\\PC1\Tag1" on "\" gives {"", "", "PC1", "Tag1"}, and
    ''' element 2, "PC1", is taken. A name without the leading "\\" maps to "localhost".
    ''' </summary>
    Public ReadOnly Property NetworkNodes As String()
        Get

            ' This will return all the nodenames from all the tags in the list (where there is a node name)
            Dim lstNetworkNodes As New List(Of String)

            ' The list is declared outside the Try, so an exception returns the nodes gathered so
            ' far instead of Nothing.
            Try
                Dim strNetworkNode As String
                Dim i As Integer
                Dim objTag As ClassDBFieldTag
                Dim intOrder As Integer = 0
                Dim intNumNotEmpty As Integer = 0
                Dim intNumFound As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intNumFound < m_arrTags.GetLength(0)
                        For i = 0 To m_arrTags.GetLength(0) - 1
                            objTag = m_arrTags(i)
                            If objTag.Order = intOrder Then
                                intNumFound += 1
                                If objTag.Tag <> "" Then
                                    strNetworkNode = objTag.Tag

                                    ' Retrieve the Network Node
                                    If strNetworkNode.StartsWith("\\") Then
                                        Dim strNetworkNodeSplit As String() = strNetworkNode.Split("\")
                                        If strNetworkNodeSplit.GetLength(0) > 2 Then
                                            strNetworkNode = CType(strNetworkNodeSplit(2), String)
                                        Else
                                            strNetworkNode = "localhost"
                                        End If
                                    Else
                                        strNetworkNode = "localhost"
                                    End If
                                    lstNetworkNodes.Add(strNetworkNode)
                                    intNumNotEmpty += 1
                                End If
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If


            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: NetworkNodes: Main Exception: " + ex.Message)
                ' nop
            End Try

            Return lstNetworkNodes.ToArray

        End Get
    End Property
    ''' <summary>
    ''' Same node extraction as NetworkNodes, but an empty tag name contributes "" instead of being
    ''' skipped. The result therefore has one entry per tag and lines up by position with Tags.
    ''' </summary>
    Public ReadOnly Property AllNetworkNodes As String()
        Get

            ' This will return all the nodenames from all the tags in the list even if it a blank tagname
            Dim strNetworkNode As String
            Dim lstNetworkNodes As New List(Of String)

            Try
                Dim i As Integer
                Dim objTag As ClassDBFieldTag
                Dim intOrder As Integer = 0
                Dim intNumNotEmpty As Integer = 0
                Dim intNumFound As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intNumFound < m_arrTags.GetLength(0)
                        For i = 0 To m_arrTags.GetLength(0) - 1
                            objTag = m_arrTags(i)
                            If objTag.Order = intOrder Then
                                intNumFound += 1
                                If objTag.Tag <> "" Then
                                    strNetworkNode = objTag.Tag

                                    ' Retrieve the Network Node
                                    If strNetworkNode.StartsWith("\\") Then
                                        Dim strNetworkNodeSplit As String() = strNetworkNode.Split("\")
                                        If strNetworkNodeSplit.GetLength(0) > 2 Then
                                            strNetworkNode = CType(strNetworkNodeSplit(2), String)
                                        Else
                                            strNetworkNode = "localhost"
                                        End If
                                    Else
                                        strNetworkNode = "localhost"
                                    End If
                                Else
                                    ' The placeholder keeps positions aligned with the other
                                    ' All... and Tags results.
                                    strNetworkNode = ""
                                End If
                                lstNetworkNodes.Add(strNetworkNode)
                                intNumNotEmpty += 1
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If


            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: AllNetworkNodes: Main Exception: " + ex.Message)
                ' nop
            End Try

            Return lstNetworkNodes.ToArray

        End Get
    End Property


    ''' <summary>
    ''' Gives the name part after the node for each non-empty tag, in order-number sequence.
    ''' Splitting "\\PC1\Tag1" gives element 3, "Tag1". "\\PC1" has only three parts and yields "".
    ''' For "\\PC1\Grp\Tag1" only the fourth part, "Grp", is returned. Names without the leading
    ''' "\\" pass through unchanged.
    ''' </summary>
    Public ReadOnly Property ShortTags() As String()
        Get
            ' This will return the last part of the tagname without the networkNode name
            Dim strShortTag As String
            Dim lstShortTags As New List(Of String)

            ' Because the list lives outside the Try, an exception returns the partial result
            ' rather than Nothing.
            Try
                Dim i As Integer
                Dim objTag As ClassDBFieldTag
                Dim intOrder As Integer = 0
                Dim intNumNotEmpty As Integer = 0
                Dim intNumFound As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intNumFound < m_arrTags.GetLength(0)
                        For i = 0 To m_arrTags.GetLength(0) - 1
                            objTag = m_arrTags(i)
                            If objTag.Order = intOrder Then
                                intNumFound += 1
                                strShortTag = objTag.Tag
                                If strShortTag <> "" Then

                                    ' Retrieve the tag name without the Network Node
                                    If strShortTag.StartsWith("\\") Then
                                        Dim strNetworkNodeSplit As String() = strShortTag.Split("\")
                                        If strNetworkNodeSplit.GetLength(0) > 3 Then
                                            strShortTag = CType(strNetworkNodeSplit(3), String)
                                        Else
                                            strShortTag = ""
                                        End If
                                    Else
                                        strShortTag = objTag.Tag
                                    End If
                                    lstShortTags.Add(strShortTag)
                                    intNumNotEmpty += 1
                                End If
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If


            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: ShortTags: Main Exception: " + ex.Message)
                ' nop
            End Try

            Return lstShortTags.ToArray

        End Get
    End Property

    ''' <summary>
    ''' Same short-name rule as ShortTags, but an empty tag name is added as "". The result then has
    ''' exactly one entry per tag, matching AllNetworkNodes and Tags by position.
    ''' </summary>
    Public ReadOnly Property AllShortTags() As String()
        Get
            ' This will return the last part of the tagname without the networkNode name
            Dim strShortTag As String
            Dim lstShortTags As New List(Of String)

            Try
                Dim i As Integer
                Dim objTag As ClassDBFieldTag
                Dim intOrder As Integer = 0
                Dim intNumNotEmpty As Integer = 0
                Dim intNumFound As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intNumFound < m_arrTags.GetLength(0)
                        For i = 0 To m_arrTags.GetLength(0) - 1
                            objTag = m_arrTags(i)
                            If objTag.Order = intOrder Then
                                intNumFound += 1
                                strShortTag = objTag.Tag
                                If strShortTag <> "" Then

                                    ' Retrieve the tag name without the Network Node
                                    If strShortTag.StartsWith("\\") Then
                                        Dim strNetworkNodeSplit As String() = strShortTag.Split("\")
                                        If strNetworkNodeSplit.GetLength(0) > 3 Then
                                            strShortTag = CType(strNetworkNodeSplit(3), String)
                                        Else
                                            strShortTag = ""
                                        End If
                                    Else
                                        strShortTag = objTag.Tag
                                    End If
                                End If
                                lstShortTags.Add(strShortTag)
                                intNumNotEmpty += 1
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If


            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: AllShortTags: Main Exception: " + ex.Message)
                ' nop
            End Try

            Return lstShortTags.ToArray

        End Get
    End Property


    Public Property DataType() As ClassOASProperties.DataTypeDBTypes
        Get
            Return m_DataType
        End Get
        Set(ByVal Value As ClassOASProperties.DataTypeDBTypes)
            m_DataType = Value
        End Set
    End Property

    Public Property TextLength() As Integer
        Get
            Return m_TextLength
        End Get
        Set(ByVal Value As Integer)
            m_TextLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Counts stored entries after duplicate removal, including empty names. It can exceed the
    ''' length of NetworkNodes or ShortTags.
    ''' </summary>
    Public ReadOnly Property NumberOfTags() As Integer
        Get
            Return m_arrTags.GetLength(0)
        End Get
    End Property

    Public Property ReadValue() As Object
        Get
            Return m_ReadValue
        End Get
        Set(ByVal Value As Object)
            m_ReadValue = Value
        End Set
    End Property

    Public Property ReadValueQuality() As Boolean
        Get
            Return m_ReadValueQuality
        End Get
        Set(ByVal Value As Boolean)
            m_ReadValueQuality = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the tag list with the same duplicate rule as the Tags setter. A Nothing TagNames
    ''' leaves no tags. The name is assigned directly, so unlike the DBFieldName setter, an empty or
    ''' Nothing name is stored as given.
    ''' </summary>
    Public Sub New(ByVal DBFieldName As String, ByVal TagNames As String(), ByVal DataType As ClassOASProperties.DataTypeDBTypes, ByVal TextLength As Integer, ByVal SetInsertOnly As Boolean)
        Try

            m_DBFieldName = DBFieldName
            m_InsertOnly = SetInsertOnly

            Dim i As Integer
            Dim j As Integer
            Dim boolTagFound As Boolean
            Dim objTag As ClassDBFieldTag
            Dim intOrder As Integer = 0
            m_arrTags = {}
            If TagNames IsNot Nothing Then
                If TagNames.GetLength(0) > 0 Then
                    For i = 0 To TagNames.GetLength(0) - 1
                        ' A failure on one name is swallowed, so DataType and TextLength below are
                        ' still assigned after bad entries.
                        Try

                            boolTagFound = False
                            If m_arrTags.GetLength(0) > 0 Then
                                For j = 0 To m_arrTags.GetLength(0) - 1
                                    objTag = CType(m_arrTags(j), ClassDBFieldTag)
                                    If objTag.Tag <> "" And objTag.Tag = TagNames(i) Then boolTagFound = True
                                Next
                            End If
                            If boolTagFound = False Then
                                ReDim Preserve m_arrTags(m_arrTags.GetLength(0))
                                m_arrTags(m_arrTags.GetLength(0) - 1) = New ClassDBFieldTag(TagNames(i), intOrder)
                                intOrder += 1
                            End If

                        Catch ex As Exception

                        End Try
                    Next
                End If
            End If

            m_DataType = DataType
            m_TextLength = TextLength

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: New: Main Exception: " + ex.Message)
            ' nop
        End Try
    End Sub

    ''' <summary>
    ''' Leaves every field at its initializer: empty tag list, TextLength 100, InsertOnly False, and
    ''' both indexes at -1.
    ''' </summary>
    Public Sub New()
        ' nop
    End Sub

    ' Deserialize
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer, ByVal BaseNameForLoading As String)
        ' Keys are the prefix, then a field label, then the index. For example, prefix "Tbl" and
        ' index 2 read "TblDBFieldName2", and tag 0 reads "TblTag0_2". If a key is missing, the
        ' exception is logged and the fields set before it keep their values.
        Try

            Dim intVersion As Integer = info.GetInt32(BaseNameForLoading + "DBFieldVersion" + intIndex.ToString)

            If intVersion >= 1 Then
                m_DBFieldName = info.GetString(BaseNameForLoading + "DBFieldName" + intIndex.ToString)
                Dim intDataType As Integer = info.GetInt32(BaseNameForLoading + "DataType" + intIndex.ToString)
                m_DataType = CType(intDataType, ClassOASProperties.DataTypeDBTypes)
                m_TextLength = info.GetInt32(BaseNameForLoading + "TextLength" + intIndex.ToString)
            End If

            ' Version 1 stored one tag under "Tag" plus index with no count, and it gets order 0.
            ' This branch never reaches the InsertOnly read, so InsertOnly keeps its initializer
            ' value False.
            If intVersion = 1 Then
                Dim strTagName As String = info.GetString(BaseNameForLoading + "Tag" + intIndex.ToString)
                ReDim m_arrTags(0)
                m_arrTags(0) = New ClassDBFieldTag(strTagName, 0)
            Else
                If intVersion >= 2 Then

                    Dim intTags As Integer = info.GetInt32(BaseNameForLoading + "NumberOfTags" + intIndex.ToString)
                    ' A count of 0 gives ReDim with bound -1, which is an empty array. Stored
                    ' names are loaded without duplicate checks, and each order number is its
                    ' saved position.
                    ReDim m_arrTags(intTags - 1)
                    Dim intOrder As Integer
                    Dim strTagName As String
                    If intTags > 0 Then
                        For intOrder = 0 To intTags - 1
                            strTagName = info.GetString(BaseNameForLoading + "Tag" + intOrder.ToString("0") + "_" + intIndex.ToString)
                            m_arrTags(intOrder) = New ClassDBFieldTag(strTagName, intOrder)
                        Next
                    End If

                End If

                ' Layouts before version 3 had no InsertOnly key, so the flag falls back to False
                ' instead of reading a key that is not there.
                If intVersion >= 3 Then
                    m_InsertOnly = info.GetBoolean(BaseNameForLoading + "InsertOnly" + intIndex.ToString)
                Else
                    m_InsertOnly = False
                End If
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: New: Main Exception: " + ex.Message)
            ' nop
        End Try
    End Sub

    ' Serialize
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer, ByVal BaseNameForLoading As String)
        ' Only the name, type, text length, tags and InsertOnly are written. ReadValue, its
        ' quality, both indexes and the recipe fields return to their defaults after loading. The
        ' key labels here must match those read by the deserializing constructor, or previously
        ' saved data stops loading.
        Try

            ' Always save with the latest structure version #.
            ' Each number stands for what was last updated with that version number
            ' 1 = A single Tag.
            ' 2 = Tag was changed from one tag to an array of tags.
            ' 3 = Added InsertOnly
            Dim intVersion As Integer = 3

            ' Version 3 is always written, so the loader always takes its newest branch for data
            ' saved here.
            info.AddValue(BaseNameForLoading + "DBFieldVersion" + intIndex.ToString, intVersion)

            info.AddValue(BaseNameForLoading + "DBFieldName" + intIndex.ToString, m_DBFieldName)
            Dim intDataType As Integer = CType(m_DataType, Integer)
            info.AddValue(BaseNameForLoading + "DataType" + intIndex.ToString, intDataType)
            info.AddValue(BaseNameForLoading + "TextLength" + intIndex.ToString, m_TextLength)

            ' Tags are written by storage position, and the loader assigns order from that
            ' position. Since tags added by this class have order equal to position, order
            ' survives a save and load.
            Dim intTags As Integer = m_arrTags.GetLength(0)
            info.AddValue(BaseNameForLoading + "NumberOfTags" + intIndex.ToString, intTags)
            If intTags > 0 Then
                Dim objTag As ClassDBFieldTag
                For intOrder As Integer = 0 To intTags - 1
                    objTag = CType(m_arrTags(intOrder), ClassDBFieldTag)
                    info.AddValue(BaseNameForLoading + "Tag" + intOrder.ToString("0") + "_" + intIndex.ToString, objTag.Tag)
                Next
            End If

            info.AddValue(BaseNameForLoading + "InsertOnly" + intIndex.ToString, m_InsertOnly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDBField: GetObjectData: Main Exception: " + ex.Message)
            ' nop
        End Try

    End Sub

End Class

''' <summary>
''' Holds one tag name and its order number. Order, not array position, decides where the name
''' appears in ClassDBField's Tags, NetworkNodes and ShortTags results.
''' </summary>
Friend Class ClassDBFieldTag

    Private m_Tag As String
    Private m_Order As Integer

    Public Property Tag() As String
        Get
            Return m_Tag
        End Get
        Set(ByVal Value As String)
            m_Tag = Value
        End Set
    End Property

    Public Property Order() As Integer
        Get
            Return m_Order
        End Get
        Set(ByVal Value As Integer)
            m_Order = Value
        End Set
    End Property

    ''' <summary>
    ''' No checks are made here. ClassDBField is responsible for keeping the order numbers
    ''' consecutive and for skipping duplicates.
    ''' </summary>
    Public Sub New(ByVal TagName As String, ByVal OrderNumber As Integer)
        m_Tag = TagName
        m_Order = OrderNumber
    End Sub

End Class
