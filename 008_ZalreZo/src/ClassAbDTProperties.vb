''' <summary>
''' Describes a Logix data type as a name plus a list of member entries, each with a name, a type
''' and an Import flag. Both classes are Serializable and have public parameterless constructors
''' with read/write properties. ClassLogixTagDataTypes relies on this to write and read them with
''' XmlSerializer.
''' </summary>
<Serializable()> Public Class ClassProerty
    Public Sub New()
    End Sub
    Public Sub New(ByVal NewName As String, NewABType As String)
        Name = NewName
        m_ABType = NewABType
    End Sub
    Private m_Name As String
    Private m_ABType As String
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal newName As String)
            m_Name = newName
        End Set
    End Property
    Public Property Type() As String
        Get
            Return m_ABType
        End Get
        Set(ByVal newType As String)
            m_ABType = newType
        End Set
    End Property
    ''' <summary>
    ''' Import starts True, so an entry is marked for import unless something clears it, including
    ''' after deserialization when the XML has no Import element.
    ''' </summary>
    Private m_Import As Boolean = True
    Public Property Import() As Boolean
        Get
            Return m_Import
        End Get
        Set(ByVal NewImport As Boolean)
            m_Import = NewImport
        End Set
    End Property
End Class

<Serializable()> Public Class ClassAbDTProperties
    Public Sub New()

    End Sub
    Public Sub New(ByVal NewLogixDataType As String, ByVal NewPropertyName As List(Of ClassProerty))
        LogixDataType = NewLogixDataType
        PropertyName = NewPropertyName
    End Sub
    Private m_LogixDataType As String
    ''' <summary>
    ''' The list starts empty rather than Nothing, so Add works after the parameterless constructor.
    ''' The two-argument constructor replaces it with the caller's own list object, so later changes
    ''' through either reference are seen by both.
    ''' </summary>
    Private m_PropertyName As New List(Of ClassProerty)
    Public Property LogixDataType() As String
        Get
            Return m_LogixDataType
        End Get
        Set(ByVal newLogixDataType As String)
            m_LogixDataType = newLogixDataType
        End Set
    End Property
    Public Property PropertyName() As List(Of ClassProerty)
        Get
            Return m_PropertyName
        End Get
        Set(ByVal NewPropertyName As List(Of ClassProerty))
            m_PropertyName = NewPropertyName
        End Set
    End Property
    Private m_Import As Boolean = True
    Public Property Import() As Boolean
        Get
            Return m_Import
        End Get
        Set(ByVal NewImport As Boolean)
            m_Import = NewImport
        End Set
    End Property
    'Sort Property()
    Public Sub SortProperties()
        Try

            ' Sorts in place by Name with String.CompareTo. Any exception, such as one from a
            ' Nothing Name or a Nothing list, is swallowed, so the caller is never told whether
            ' the sort happened.
            PropertyName.Sort(Function(p1, p2) p1.Name.CompareTo(p2.Name))

        Catch ex As Exception

        End Try

    End Sub
    '-------------------------------------------------------------------------------------------------------

End Class
