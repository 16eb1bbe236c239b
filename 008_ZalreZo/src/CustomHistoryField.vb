' Describes one history filter field: a field name, a comparison operator, a description and a
' default value. ToString and GetComparisonSymbol render it as text such as Batch with LIKE A%.
' GetObjectData and the matching SerializationInfo constructor persist it under keys suffixed with
' a caller-supplied index, and they carry a version number (2 when written) so older records load
' with fewer fields. GetDataToStore builds a flat object list for SQL storage, and the array
' constructor reads such values back in sequence. Setting DefaultValue through the property raises
' DefaultValueHasBeenSetAgain, while the constructors assign the backing field directly.
Imports System.Runtime.Serialization

Public Class CustomHistoryField
    'History Field
    Private m_FieldName As String
    Public Property FieldName() As String
        Get
            Return m_FieldName
        End Get
        Set(ByVal Value As String)
            m_FieldName = Value
        End Set
    End Property
    ''' <summary>
    ''' Both writers store this as its integer value, and readers cast the integer straight back, so
    ''' a value outside the list gets an empty symbol in GetComparisonSymbol.
    ''' </summary>
    Public Enum ComparisonTypes
        EqualTo
        LessThan
        GreaterThan
        LessThanOrEqual
        GreaterThanOrEqual
        IsLike
    End Enum
    Private m_ComparisonType As ComparisonTypes
    Public Property ComparisonType() As ComparisonTypes
        Get
            Return m_ComparisonType
        End Get
        Set(ByVal Value As ComparisonTypes)
            m_ComparisonType = Value
        End Set
    End Property
    Private m_Description As String
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    Private m_DefaultValue As String
    Public Property DefaultValue() As String
        Get
            Return m_DefaultValue
        End Get
        Set(ByVal Value As String)
            m_DefaultValue = Value
            DefaultValueHasBeenSetAgain = True
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' An unknown comparison gives an empty symbol and so leaves two spaces between the name
        ' and the value.
        Return m_FieldName & " with " & GetComparisonSymbol() & " " & m_DefaultValue
    End Function

    Public Sub New()
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer)
        ' Version 0 reads nothing here and leaves all fields at their defaults; version 1 adds
        ' name, comparison and description, and version 2 adds the default value.
        Dim intVersion As Integer = info.GetInt32("CustomHistoryFieldVersion" & intIndex)
        If intVersion >= 1 Then 'this means that it comes after version 0
            'version 0 uses control file stored as objects
            m_FieldName = info.GetString("CustomHistoryFieldName" & intIndex)
            Dim intComparilsonType As Integer = info.GetInt32("CustomHistoryComparisonType" & intIndex)
            m_ComparisonType = CType(intComparilsonType, ComparisonTypes)
            m_Description = info.GetString("CustomHistoryDescription" & intIndex)
        End If
        If intVersion >= 2 Then 'this means that it comes after version 0 and 1
            'version 0 and 1 uses control file stored as objects
            m_DefaultValue = info.GetString("CustomHistoryDefaultValue" & intIndex)
        End If
    End Sub

    ''' <summary>
    ''' Reads five consecutive values starting at the version entry and moves IndexWithinArray past
    ''' them, so the caller can go on reading the next record from the same array. If a cast throws,
    ''' the index stops at the failing element and later fields keep their defaults.
    ''' </summary>
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
        'passing array of objects stored in SQL
        Try
            Dim intVersion As Integer = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            m_FieldName = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            m_ComparisonType = CType(CType(ValuesArray(IndexWithinArray), Integer), ComparisonTypes)
            IndexWithinArray += 1

            m_Description = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1

            m_DefaultValue = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The index suffix lets several fields share one SerializationInfo; for example, index 2
    ''' writes CustomHistoryFieldName2. The keys and the version must stay in step with the
    ''' SerializationInfo constructor.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer)
        'version 2 adds default value
        Dim intNewVersion As Integer = 2
        info.AddValue("CustomHistoryFieldVersion" & intIndex, intNewVersion)

        info.AddValue("CustomHistoryFieldName" & intIndex, m_FieldName)

        Dim intComparison As Integer = m_ComparisonType
        info.AddValue("CustomHistoryComparisonType" & intIndex, intComparison)

        info.AddValue("CustomHistoryDescription" & intIndex, m_Description)

        info.AddValue("CustomHistoryDefaultValue" & intIndex, m_DefaultValue)
    End Sub

    ''' <summary>
    ''' Returns six items: a True success flag, version 2, the name, the comparison as an integer,
    ''' the description and the default value. On an exception the list holds only False, so callers
    ''' check the first item before reading the rest.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try
            Dim newDataList As New List(Of Object)
            Dim intNewVersion As Integer = 2
            newDataList.Add(True)
            newDataList.Add(intNewVersion)

            newDataList.Add(m_FieldName)

            Dim intComparison As Integer = m_ComparisonType
            newDataList.Add(intComparison)

            newDataList.Add(m_Description)

            newDataList.Add(m_DefaultValue)

            Return newDataList
        Catch ex As Exception
            Return New List(Of Object) From {False}
        End Try
    End Function

    Public Function GetComparisonSymbol() As String
        Select Case m_ComparisonType
            Case ComparisonTypes.EqualTo
                Return "="
            Case ComparisonTypes.GreaterThan
                Return ">"
            Case ComparisonTypes.GreaterThanOrEqual
                Return ">="
            Case ComparisonTypes.LessThan
                Return "<"
            Case ComparisonTypes.LessThanOrEqual
                Return "<="
            Case ComparisonTypes.IsLike
                Return "LIKE"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Starts as True, and every DefaultValue assignment through the property sets it to True
    ''' again; no shown code resets it to False.
    ''' </summary>
    Friend DefaultValueHasBeenSetAgain As Boolean = True
End Class
