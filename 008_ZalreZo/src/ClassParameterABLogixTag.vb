' Holds one AB Logix tag as a data type plus an address string, and stores it in two ways.
' ISerializable writes named keys that the protected constructor reads back. GetDataToStore writes
' a flat object list that the array constructor reads back. Both routes put a version number first
' so a reader can tell which fields follow. Every member catches its own exceptions and logs them
' when FENREVELLogs.m_LogErrors is set, so a failed load leaves default values in place instead of
' throwing to the caller.
Imports System.Runtime.Serialization

<Serializable>
Class ClassParameterABLogixTag
    Implements ISerializable

#Region "Shared Enums..."

    Private Enum ABLogixDataTypes
        AUTO = 0
        BOOL = 1
        SINT = 2
        DINT = 3
        REAL = 4
        [STR] = 5
        LINT = 6
        USINT = 7
        UDINT = 8
        ULINT = 9
        LREAL = 10
        DWORD = 11
        INT = 12
        UINT = 13
    End Enum

#End Region

    ' Purpose:
    '   This class is a one-to-one mapping of AB PLC tag addresses.


#Region "As ABTag class"

#Region "Class level variables..."

    ''' <summary>
    ''' Defaults to AUTO and an empty address, which is what an instance keeps if loading fails
    ''' before these fields are set.
    ''' </summary>
    Friend m_ABLogixDataType As ClassFENREVELProperties.ABLogixDataTypes = ClassFENREVELProperties.ABLogixDataTypes.AUTO
    Friend m_ABLogixAddress As String = ""

#End Region

#Region "New tag..."
    Public Sub New(ByVal NewABLogixDataType As ClassFENREVELProperties.ABLogixDataTypes, NewABLogixAddress As String)
        Try
            m_ABLogixDataType = NewABLogixDataType
            m_ABLogixAddress = NewABLogixAddress
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassABTag: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

#End Region

#Region "As Structure Reporting class"

#Region "Deserialization constructor..."
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            ' Any stream at version 1 or above supplies the data type and address. Extra keys
            ' written by GetObjectData are not read here.
            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")
            If VersionNumber >= 1 Then
                Dim MyABLogixDataType As Integer = info.GetInt32("ABLogixDataType")
                ' The stored integer is cast straight back to the enum, so saved records depend on
                ' that enum's numeric values never shifting.
                m_ABLogixDataType = CType(MyABLogixDataType, ClassFENREVELProperties.ABLogixDataTypes)
                m_ABLogixAddress = info.GetString("ABLogixAddress")
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassABTag: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

#Region "Serialization constructor..."
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            Dim VersionNumber As Integer = 3
            info.AddValue("VersionNumber", VersionNumber)
            Dim ABMemoryType As Integer
            info.AddValue("ABMemoryType", ABMemoryType)
            ABMemoryType = m_ABLogixDataType
            info.AddValue("ABLogixDataType", ABMemoryType)
            info.AddValue("ABLogixAddress", m_ABLogixAddress)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassABTag: GetObjectData: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

#Region "Create new object from file read..."

    ''' <summary>
    ''' Reads one record from a flat array, starting at its version element. IndexWithinArray is
    ''' passed ByRef and advanced, so the caller can read the next record from where this one ends.
    ''' </summary>
    Public Sub New(ValuesArray As Object(), ByRef IndexWithinArray As Integer)
        Dim SkipValue As Integer = -1
        Dim StartingIndex As Integer
        Try
            StartingIndex = IndexWithinArray
            Dim D1 As Integer = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            ' Only records at version 4 or later carry a skip count after the version. Older
            ' records leave SkipValue at -1, and the index ends wherever parsing stopped.
            If D1 >= 4 Then
                SkipValue = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If

            Try
                Dim MyDateType As Integer = ValuesArray(IndexWithinArray)
                m_ABLogixDataType = CType(MyDateType, ClassFENREVELProperties.ABLogixDataTypes)
            Catch
                Dim MyDateType As Integer = ValuesArray(IndexWithinArray)
                m_ABLogixDataType = CType(MyDateType, ClassFENREVELProperties.ABLogixDataTypes)
            End Try
            IndexWithinArray += 1
            m_ABLogixAddress = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassABTag: New from file: Main Exception: " & ex.Message)
            End If
        End Try

        ' This jump sits outside the Try, so once the skip count is known the index still lands
        ' past the record even if a later field failed to convert. Example: version at
        ' StartingIndex 10 with skip 4 puts type at 12, address at 13 and the next record at 14.
        If SkipValue > -1 Then
            IndexWithinArray = StartingIndex + SkipValue
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Builds [True, 4, skip, type, address], where the leading True marks success. A one-item
    ''' [False] list marks failure.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try
            Dim MyReturnList As New List(Of Object)

            Dim VersionNumber As Integer = 4
            MyReturnList.Add(True)
            MyReturnList.Add(VersionNumber)

            Dim CountIndex = MyReturnList.Count
            MyReturnList.Add(-1)

            Dim ABMemoryType As Integer = m_ABLogixDataType
            MyReturnList.Add(ABMemoryType)
            MyReturnList.Add(m_ABLogixAddress)

            ' The placeholder becomes Count - 1, the number of items after the True flag. Here 5 -
            ' 1 = 4, the offset from the version element to the element just past the address.
            MyReturnList.Item(CountIndex) = MyReturnList.Count - 1

            Return MyReturnList
        Catch ex As Exception
            Dim MyErrorReturnList As New List(Of Object)
            MyErrorReturnList.Add(False)
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassABTag: GetDataToStore: Main Exception: " & ex.Message)
            End If
            Return MyErrorReturnList
        End Try
    End Function

#End Region

End Class
