' Holds the settings for one database field: a column name, a de-duplicated and ordered list of
' source tag strings, a data type, a text length, an insert-only flag, and the last read value
' with its quality. Tags are stored as ClassDBFieldTag_45 objects that carry an Order number.
' Every array-valued getter rebuilds its result by walking Order 0, 1, 2 and so on, so output
' follows that order rather than array position. Some getters split tags of the form \\node\... to
' get a node or short name. The SerializationInfo constructor and GetObjectData use the same
' index-suffixed, versioned keys, so several fields can share one SerializationInfo.
#Region "Imports"

Imports System.Runtime.Serialization

#End Region

Public Class ClassDBField_45

#Region "Variables"

    Private m_DBFieldName As String
    ''' <summary>
    ''' Starts as an empty array, not Nothing, so the GetLength(0) calls below work before any tags
    ''' are set. The constructors and the Tags setter give elements Order values 0, 1, 2 in
    ''' insertion order, and the getters' ordered scans walk those values.
    ''' </summary>
    Private m_arrTags() As ClassDBFieldTag_45 = {}
    Private m_DataType As ClassFENREVELProperties.DataTypeDBTypes
    ''' <summary>
    ''' This default only applies when the parameterless constructor is used; the other two
    ''' constructors overwrite it.
    ''' </summary>
    Private m_TextLength As Integer = 100
    Private m_ReadValue As Object
    Private m_ReadValueQuality As Boolean
    Private m_ArrayIndex As Integer = -1
    Private m_InsertOnly As Boolean = False

#End Region

#Region "Properties"

    Public Property ArrayIndex() As Integer
        Get
            Return m_ArrayIndex
        End Get
        Set(value As Integer)
            m_ArrayIndex = value
        End Set
    End Property


    Public Property DBFieldName() As String
        Get
            Return m_DBFieldName
        End Get
        Set(Value As String)
            ' An empty or Nothing assignment is ignored, because VB compares Nothing as equal to
            ' "", so the old name stays. The constructors write m_DBFieldName directly and skip
            ' this check.
            If Value <> "" Then
                m_DBFieldName = Value
            End If
        End Set
    End Property

    Public Property InsertOnly() As Boolean
        Get
            Return m_InsertOnly
        End Get
        Set(value As Boolean)
            m_InsertOnly = value
        End Set
    End Property

    Public Property Tags() As String()
        Get
            ' For each Order value from 0 upward, the whole array is scanned and matching tags are
            ' appended, stopping once every element has been found. For example, elements with
            ' orders {1, 0} come out as [order-0 tag, order-1 tag]. The cost grows with the square
            ' of the tag count.
            Try
                Dim lstTags As New List(Of String)
                Dim intIndex As Integer
                Dim m_DBFieldTag As ClassDBFieldTag_45
                Dim intOrder As Integer = 0
                Dim intFound As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intFound < m_arrTags.GetLength(0)
                        For intIndex = 0 To m_arrTags.GetLength(0) - 1
                            m_DBFieldTag = m_arrTags(intIndex)
                            If m_DBFieldTag.Order = intOrder Then
                                lstTags.Add(m_DBFieldTag.Tag)
                                intFound += 1
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If
                ' Assigning to the property name sets the Get's return value. The Catch path
                ' returns an empty array instead.
                Tags = lstTags.ToArray
            Catch ex As Exception
                ' Log Errors
                If m_LogErrors Then
                    LogError("ClassDBField: Tags: Main Exception: " & ex.Message)
                End If
                Tags = {}
            End Try
        End Get
        Set(Value As String())
            ' Replaces the whole list: it clears the array, then appends each value not already
            ' present, numbering orders by insertion. For example, {"A","B","A"} stores A with
            ' order 0 and B with order 1. Empty strings never count as duplicates because of the
            ' Tag <> "" test, so {"",""} keeps both.
            Try
                Dim intValueIndex As Integer
                Dim intTagIndex As Integer
                Dim boolAlreadyInList As Boolean
                Dim m_DBFieldTag As ClassDBFieldTag_45
                Dim intOrder As Integer = 0
                ReDim m_arrTags(-1)
                ' A Nothing array throws here and is logged by the outer Catch. The list stays
                ' empty because it was already cleared.
                If Value.GetLength(0) > 0 Then
                    For intValueIndex = 0 To Value.GetLength(0) - 1
                        ' The per-value Try means a value that throws is skipped silently and the
                        ' loop moves on to the next one.
                        Try
                            boolAlreadyInList = False
                            If m_arrTags.GetLength(0) > 0 Then
                                For intTagIndex = 0 To m_arrTags.GetLength(0) - 1
                                    m_DBFieldTag = m_arrTags(intTagIndex)
                                    If m_DBFieldTag.Tag <> "" And m_DBFieldTag.Tag = Value(intValueIndex) Then
                                        boolAlreadyInList = True
                                    End If
                                Next
                            End If
                            If boolAlreadyInList = False Then
                                ' ReDim Preserve with an upper bound equal to the current length
                                ' grows the array by exactly one slot, and the next line fills
                                ' that slot.
                                ReDim Preserve m_arrTags(m_arrTags.GetLength(0))
                                m_arrTags(m_arrTags.GetLength(0) - 1) = New ClassDBFieldTag_45(Value(intValueIndex), intOrder)
                                intOrder += 1
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If

            Catch ex As Exception
                ' Log Errors
                If m_LogErrors Then
                    LogError("ClassDBField: Tags: Main Exception: " & ex.Message)
                End If
            End Try
        End Set
    End Property

    Public ReadOnly Property NetworkNodes() As String()
        Get
            ' Returns one node name per non-empty tag, in Order sequence, so the result can be
            ' shorter than NumberOfTags. A tag beginning with \\ is split on backslashes.
            ' "\\srv\tag" gives "", "", "srv", "tag", so element 2, "srv", is used. Tags without
            ' that prefix map to "localhost".
            Try
                Dim Value As String
                Dim lstTags As New List(Of String)
                Dim intIndex As Integer
                Dim m_DBFieldTag As ClassDBFieldTag_45
                Dim intOrder As Integer = 0
                Dim intFound As Integer = 0
                Dim intNumAdded As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intFound < m_arrTags.GetLength(0)
                        For intIndex = 0 To m_arrTags.GetLength(0) - 1
                            m_DBFieldTag = m_arrTags(intIndex)
                            If m_DBFieldTag.Order = intOrder Then
                                intFound += 1
                                If m_DBFieldTag.Tag <> "" Then
                                    Value = m_DBFieldTag.Tag
                                    If Value.StartsWith("\\") Then
                                        Dim arrTag As String() = Value.Split("\")
                                        If arrTag.GetLength(0) > 2 Then
                                            Value = arrTag(2)
                                        Else
                                            Value = "localhost"
                                        End If
                                    Else
                                        Value = "localhost"
                                    End If
                                    lstTags.Add(Value)
                                    intNumAdded += 1
                                End If
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If
                NetworkNodes = lstTags.ToArray
            Catch ex As Exception
                ' Log Errors
                If m_LogErrors Then
                    LogError("ClassDBField: NetworkNodes: Main Exception: " & ex.Message)
                End If
                NetworkNodes = {}
            End Try
        End Get
    End Property

    Public ReadOnly Property AllNetworkNodes() As String()
        Get
            ' Works like NetworkNodes, but an empty tag adds "" instead of being skipped. The
            ' result therefore has one entry per tag and lines up index for index with Tags and
            ' AllShortTags.
            Try
                Dim Value As String
                Dim lstTags As New List(Of String)
                Dim intIndex As Integer
                Dim m_DBFieldTag As ClassDBFieldTag_45
                Dim intOrder As Integer = 0
                Dim intFound As Integer = 0
                Dim intNumAdded As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intFound < m_arrTags.GetLength(0)
                        For intIndex = 0 To m_arrTags.GetLength(0) - 1
                            m_DBFieldTag = m_arrTags(intIndex)
                            If m_DBFieldTag.Order = intOrder Then
                                intFound += 1
                                If m_DBFieldTag.Tag = "" Then
                                    Value = ""
                                Else
                                    Value = m_DBFieldTag.Tag
                                    If Value.StartsWith("\\") Then
                                        Dim arrTag As String() = Value.Split("\")
                                        If arrTag.GetLength(0) > 2 Then
                                            Value = arrTag(2)
                                        Else
                                            Value = "localhost"
                                        End If
                                    Else
                                        Value = "localhost"
                                    End If
                                End If
                                lstTags.Add(Value)
                                intNumAdded += 1
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If
                AllNetworkNodes = lstTags.ToArray
            Catch ex As Exception
                ' Log Errors
                If m_LogErrors Then
                    LogError("ClassDBField: AllNetworkNodes: Main Exception: " & ex.Message)
                End If
                AllNetworkNodes = {}
            End Try
        End Get
    End Property

    Public ReadOnly Property ShortTags() As String()
        Get
            ' Returns the segment after the node for \\-prefixed tags. For example, "\\srv\grp\x"
            ' splits into "", "", "srv", "grp", "x" and gives "grp", not the last segment. "\\srv"
            ' alone has only three parts and gives "", which is still added. Tags without the
            ' prefix pass through unchanged, and empty tags are skipped.
            Try
                Dim Value As String
                Dim lstTags As New List(Of String)
                Dim intIndex As Integer
                Dim m_DBFieldTag As ClassDBFieldTag_45
                Dim intOrder As Integer = 0
                Dim intFound As Integer = 0
                Dim intNumAdded As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intFound < m_arrTags.GetLength(0)
                        For intIndex = 0 To m_arrTags.GetLength(0) - 1
                            m_DBFieldTag = m_arrTags(intIndex)
                            If m_DBFieldTag.Order = intOrder Then
                                intFound += 1
                                Value = m_DBFieldTag.Tag
                                If Value <> "" Then
                                    If Value.StartsWith("\\") Then
                                        Dim arrTag As String() = Value.Split("\")
                                        If arrTag.GetLength(0) > 3 Then
                                            Value = arrTag(3)
                                        Else
                                            Value = ""
                                        End If
                                    Else
                                        Value = m_DBFieldTag.Tag
                                    End If
                                    lstTags.Add(Value)
                                    intNumAdded += 1
                                End If
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If
                ShortTags = lstTags.ToArray
            Catch ex As Exception
                ' Log Errors
                If m_LogErrors Then
                    LogError("ClassDBField: ShortTags: Main Exception: " & ex.Message)
                End If
                ShortTags = {}
            End Try
        End Get
    End Property

    Public ReadOnly Property AllShortTags() As String()
        Get
            ' Same mapping as ShortTags, but an empty tag adds "" so that every tag has an entry
            ' at its Order position.
            Try
                Dim Value As String
                Dim lstTags As New List(Of String)
                Dim intIndex As Integer
                Dim m_DBFieldTag As ClassDBFieldTag_45
                Dim intOrder As Integer = 0
                Dim intFound As Integer = 0
                Dim intNumAdded As Integer = 0
                If m_arrTags.GetLength(0) > 0 Then
                    Do While intFound < m_arrTags.GetLength(0)
                        For intIndex = 0 To m_arrTags.GetLength(0) - 1
                            m_DBFieldTag = m_arrTags(intIndex)
                            If m_DBFieldTag.Order = intOrder Then
                                intFound += 1
                                Value = m_DBFieldTag.Tag
                                If Value <> "" Then
                                    If Value.StartsWith("\\") Then
                                        Dim arrTag As String() = Value.Split("\")
                                        If arrTag.GetLength(0) > 3 Then
                                            Value = arrTag(3)
                                        Else
                                            Value = ""
                                        End If
                                    Else
                                        Value = m_DBFieldTag.Tag
                                    End If
                                End If
                                lstTags.Add(Value)
                                intNumAdded += 1
                            End If
                        Next
                        intOrder += 1
                    Loop
                End If
                AllShortTags = lstTags.ToArray
            Catch ex As Exception
                ' Log Errors
                If m_LogErrors Then
                    LogError("ClassDBField: AllShortTags: Main Exception: " & ex.Message)
                End If
                AllShortTags = {}
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Stored as the enum, but GetObjectData writes it as an Integer and the deserializing
    ''' constructor converts it back.
    ''' </summary>
    Public Property DataType() As ClassFENREVELProperties.DataTypeDBTypes
        Get
            Return m_DataType
        End Get
        Set(value As ClassFENREVELProperties.DataTypeDBTypes)
            m_DataType = value
        End Set
    End Property

    Public Property TextLength() As Integer
        Get
            Return m_TextLength
        End Get
        Set(value As Integer)
            m_TextLength = value
        End Set
    End Property

    ''' <summary>
    ''' Counts stored elements, which can include empty-string tags; duplicates were already dropped
    ''' when the list was built.
    ''' </summary>
    Public ReadOnly Property NumberOfTags() As Integer
        Get
            Return m_arrTags.GetLength(0)
        End Get
    End Property

    ''' <summary>
    ''' Plain holder for a value read elsewhere. Nothing in this class sets it except this setter.
    ''' </summary>
    Public Property ReadValue() As Object
        Get
            Return m_ReadValue
        End Get
        Set(value As Object)
            m_ReadValue = value
        End Set
    End Property

    ''' <summary>
    ''' Plain flag paired with ReadValue. This class never sets it itself.
    ''' </summary>
    Public Property ReadValueQuality() As Boolean
        Get
            Return m_ReadValueQuality
        End Get
        Set(value As Boolean)
            m_ReadValueQuality = value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Builds the tag list with the same duplicate and order rules as the Tags setter, but a
    ''' Nothing TagNames simply leaves no tags. The name is assigned directly, so an empty name is
    ''' accepted here.
    ''' </summary>
    Public Sub New(ByVal DBFieldName As String, ByVal TagNames() As String, ByVal DataType As ClassFENREVELProperties.DataTypeDBTypes, ByVal TextLength As Integer, ByVal SetInsertOnly As Boolean)
        Try
            Dim intValueIndex As Integer
            Dim intTagIndex As Integer
            Dim boolAlreadyInList As Boolean
            Dim m_DBFieldTag As ClassDBFieldTag_45
            Dim intOrder As Integer = 0
            m_DBFieldName = DBFieldName
            m_InsertOnly = SetInsertOnly
            ReDim m_arrTags(-1)
            If TagNames IsNot Nothing AndAlso TagNames.GetLength(0) > 0 Then
                For intValueIndex = 0 To TagNames.GetLength(0) - 1
                    Try
                        boolAlreadyInList = False
                        If m_arrTags.GetLength(0) > 0 Then
                            For intTagIndex = 0 To m_arrTags.GetLength(0) - 1
                                m_DBFieldTag = m_arrTags(intTagIndex)
                                If m_DBFieldTag.Tag <> "" And m_DBFieldTag.Tag = TagNames(intValueIndex) Then
                                    boolAlreadyInList = True
                                End If
                            Next
                        End If
                        If boolAlreadyInList = False Then
                            ReDim Preserve m_arrTags(m_arrTags.GetLength(0))
                            m_arrTags(m_arrTags.GetLength(0) - 1) = New ClassDBFieldTag_45(TagNames(intValueIndex), intOrder)
                            intOrder += 1
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
            ' Data type and text length are set after the tags, so an exception escaping the tag
            ' loop would leave them at their defaults.
            m_DataType = DataType
            m_TextLength = TextLength
        Catch ex As Exception
            ' Log Errors
            If m_LogErrors Then
                LogError("ClassDBField: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Leaves every field at its declared default: no name, no tags, text length 100, insert-only
    ''' False, array index -1 and the enum's zero value.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the fields that GetObjectData wrote under keys suffixed with intIndex. For example,
    ''' index 2 reads "DBFieldName2", "NumberOfTags2" and then "Tag0_2", "Tag1_2". The version picks
    ''' the layout: version 1 had one "Tag" key, version 2 added per-tag keys, and version 3 adds
    ''' InsertOnly. A missing key makes Get* throw, and the Catch leaves the remaining fields at
    ''' their defaults.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer)
        Try
            Dim intVer As Integer
            intVer = info.GetInt32("DBFieldVersion" & intIndex)
            If intVer >= 1 Then
                m_DBFieldName = info.GetString("DBFieldName" & intIndex)
                Dim DPFDataType As Integer = info.GetInt32("DataType" & intIndex)
                ' Integer-to-enum assignment with no explicit cast. Any stored number is accepted,
                ' even one that is not a defined member.
                m_DataType = DPFDataType
                m_TextLength = info.GetInt32("TextLength" & intIndex)
            End If

            If intVer = 1 Then
                ' Old Single Original Implementation
                Dim Value As String
                Value = info.GetString("Tag" & intIndex)
                ' A version-1 field had exactly one tag, which becomes a single element with order
                ' 0.
                ReDim m_arrTags(0)
                m_arrTags(0) = New ClassDBFieldTag_45(Value, 0)
            ElseIf intVer >= 2 Then
                Dim intNumTags As Integer = info.GetInt32("NumberOfTags" & intIndex)
                Dim intTagIndex As Integer
                Dim strValue As String

                ' When the count is 0, ReDim with upper bound -1 gives an empty array. Each tag's
                ' Order is taken from its stored position, and duplicates are not removed again on
                ' load.
                ReDim m_arrTags(intNumTags - 1)
                If intNumTags > 0 Then
                    For intTagIndex = 0 To intNumTags - 1
                        strValue = info.GetString("Tag" & intTagIndex.ToString("0") & "_" & intIndex)
                        m_arrTags(intTagIndex) = New ClassDBFieldTag_45(strValue, intTagIndex)
                    Next
                End If
            End If

            ' Data older than version 3 has no InsertOnly key, so the flag falls back to False
            ' instead of reading a missing value.
            If intVer >= 3 Then
                m_InsertOnly = info.GetBoolean("InsertOnly" & intIndex)
            Else
                m_InsertOnly = False
            End If
        Catch ex As Exception
            ' Log Errors
            If m_LogErrors Then
                LogError("ClassDBField: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Always writes the version-3 layout. The intIndex given here must match the one later passed
    ''' to the deserializing constructor, or the keys will not be found.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer)
        Try
            Dim m_DBTagFieldVersion As Integer = 3
            info.AddValue("DBFieldVersion" & intIndex, m_DBTagFieldVersion)
            info.AddValue("DBFieldName" & intIndex, m_DBFieldName)
            ' The enum is stored as a plain Integer so the versioned reader can read it back with
            ' GetInt32.
            Dim serDataType As Integer = m_DataType
            info.AddValue("DataType" & intIndex, serDataType)
            info.AddValue("TextLength" & intIndex, m_TextLength)

            Dim intNumberOfTags As Integer = m_arrTags.GetLength(0)
            Dim intIndexTags As Integer
            Dim m_DBFieldTag As ClassDBFieldTag_45

            ' The count is written even when it is zero, because the reader needs it to size the
            ' array before it reads the per-tag keys.
            info.AddValue("NumberOfTags" & intIndex, intNumberOfTags)
            If intNumberOfTags > 0 Then
                For intIndexTags = 0 To intNumberOfTags - 1
                    m_DBFieldTag = m_arrTags(intIndexTags)
                    ' Tags are written by array position, not by Order. On load, each position
                    ' becomes that tag's Order.
                    info.AddValue("Tag" & intIndexTags.ToString("0") & "_" & intIndex, m_DBFieldTag.Tag)
                Next
            End If

            ' InsertOnly is written last and is the one key that readers check only for version 3
            ' or later.
            info.AddValue("InsertOnly" & intIndex, m_InsertOnly)
        Catch ex As Exception
            ' Log Errors
            If m_LogErrors Then
                LogError("ClassDBField: GetObjectData: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

#End Region

End Class
