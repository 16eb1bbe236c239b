' Holds one Siemens PLC tag as a data type, address and string length. It stores the tag both
' through ISerializable named keys and through a flat object list that the array constructor reads
' back. Both forms start with a version number, currently 4, and readers load only what that
' version includes, so older records keep the defaults Int16 and 254. Exceptions in every member
' are caught and logged when FENREVELLogs.m_LogErrors is set.
Imports System.Runtime.Serialization

<Serializable>
Class ClassParameterSiemensTag
    Implements ISerializable

    ' ClassParameterSiemensTag.vb
    '
    ' Purpose:
    '   This class is a one-to-one mapping for Siemens PLC addresses.


#Region "Class Level Enums..."

    ''' <summary>
    ''' Members take implicit values from 0 upward by position and are saved as those values in both
    ''' storage paths. New types must go at the end so saved data keeps its meaning.
    ''' </summary>
    Public Enum SiemensDataTypes
        SiemensDataType_BCD8
        SiemensDataType_BCD16
        SiemensDataType_BCD32
        SiemensDataType_Byte
        SiemensDataType_Int16
        SiemensDataType_Int32
        SiemensDataType_SByte
        SiemensDataType_Single
        SiemensDataType_String
        SiemensDataType_Structure
        SiemensDataType_UInt16
        SiemensDataType_UInt32
        SiemensDataType_COUNTER
        SiemensDataType_DATE
        SiemensDataType_DT
        SiemensDataType_DTL
        SiemensDataType_ERROR_STRUCT
        SiemensDataType_IEC_COUNTER
        SiemensDataType_IEC_DCOUNTER
        SiemensDataType_IEC_SCOUNTER
        SiemensDataType_IEC_TIMER
        SiemensDataType_IEC_UCOUNTER
        SiemensDataType_IEC_UDCOUNTER
        SiemensDataType_IEC_USCOUNTER
        SiemensDataType_TIME
        SiemensDataType_TIME_OF_DAY
        SiemensDataType_TIMER
        SiemensDataType_WString
    End Enum

#End Region


#Region "Class Level Variables..."
    Friend m_SiemensDataType As SiemensDataTypes = SiemensDataTypes.SiemensDataType_Int16
    Friend m_Address As String = ""
    ''' <summary>
    ''' 254 is the value kept when a stored record predates version 4 and so carries no length.
    ''' </summary>
    Friend m_SiemensStringLength As Integer = 254
#End Region

#Region "New tag..."
    Public Sub New(ByVal NewSiemensDataType As SiemensDataTypes, NewAddress As String, NewSiemensStringLength As Integer)
        Try
            m_SiemensDataType = NewSiemensDataType
            m_Address = NewAddress
            m_SiemensStringLength = NewSiemensStringLength
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterSiemensTag: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

#Region "Deserialization constructor..."
    ''' <summary>
    ''' Version 1 streams hold only the address. The data type arrives in version 2 and the string
    ''' length in version 4; no key is gated on version 3.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")
            If VersionNumber >= 1 Then
                m_Address = info.GetString("Address")
            End If
            If VersionNumber >= 2 Then
                Dim siemensDataTypeAsInt As Integer = info.GetInt32("SiemensDataType")
                m_SiemensDataType = CType(siemensDataTypeAsInt, SiemensDataTypes)
            End If
            If VersionNumber >= 4 Then
                m_SiemensStringLength = info.GetInt32("SiemensStringLength")
            End If

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterSiemensTag: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

#Region "Serialization constructor..."
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            Dim VersionNumber As Integer = 4
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("Address", m_Address)
            Dim NewSiemensDataType As Integer = m_SiemensDataType
            info.AddValue("SiemensDataType", NewSiemensDataType)
            info.AddValue("SiemensStringLength", m_SiemensStringLength)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterSiemensTag: GetObjectData: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

#Region "Create new object from file read..."

    ''' <summary>
    ''' Parses one record starting at its version element. It advances the ByRef IndexWithinArray
    ''' past what it reads so the caller can continue with the next record.
    ''' </summary>
    Public Sub New(ValuesArray As Object(), ByRef IndexWithinArray As Integer)
        Dim SkipValue As Integer = -1
        Dim StartingIndex As Integer
        Try
            StartingIndex = IndexWithinArray
            Dim D1 As Integer = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            ' A skip count follows the version only from version 3 on. A version 1 record is just
            ' version then address, and version 2 adds the data type.
            If D1 >= 3 Then
                SkipValue = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If

            m_Address = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            If D1 >= 2 Then
                m_SiemensDataType = CType(ValuesArray(IndexWithinArray), SiemensDataTypes)
                IndexWithinArray += 1
            End If
            If D1 >= 4 Then
                m_SiemensStringLength = ValuesArray(IndexWithinArray)
                IndexWithinArray += 1
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterSiemensTag: New from file: Main Exception: " & ex.Message)
            End If
        End Try

        ' Kept outside the Try so that a known skip count still moves the index past the record
        ' after a field fails. A version 4 record at s has skip 5: skip at s+1, address at s+2,
        ' type at s+3, length at s+4, and the next record at s+5.
        If SkipValue > -1 Then
            IndexWithinArray = StartingIndex + SkipValue
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Produces [True, 4, skip, address, type, length], or just [False] on failure. The fields are
    ''' in the order the array constructor reads them.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try
            Dim MyReturnList As New List(Of Object)

            Dim VersionNumber As Integer = 4
            MyReturnList.Add(True)
            MyReturnList.Add(VersionNumber)

            Dim CountIndex = MyReturnList.Count
            MyReturnList.Add(-1)
            MyReturnList.Add(m_Address)
            MyReturnList.Add(m_SiemensDataType)
            MyReturnList.Add(m_SiemensStringLength)

            ' Six items make the skip 5, the count of items after the leading True.
            MyReturnList.Item(CountIndex) = MyReturnList.Count - 1

            Return MyReturnList
        Catch ex As Exception
            Dim MyErrorReturnList As New List(Of Object)
            MyErrorReturnList.Add(False)
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameterSiemensTag: GetDataToStore: Main Exception: " & ex.Message)
            End If
            Return MyErrorReturnList
        End Try
    End Function

End Class
