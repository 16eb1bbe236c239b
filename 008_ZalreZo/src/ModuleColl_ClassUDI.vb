'each driver is identified by a name
'any driver can also have a set of Key/values information like specific configuration

'structure on how to save Key/values information (which is unique for each driver) within the appropriate ProtoBuf structure
'<-- Version --><DriverName> <keys counter><---- key 0 name--------><------ key 0 value ----->
'<DriverName> is the name of the driver...used to know which driver and which values are stored
'<keys counter> determines how many Key/value pairs are contained in the current object information

Friend Class ClassAddDriverInfo
    Friend DriverName As String
    Friend UserName As String
    Friend EncryptPassword As String
    Friend PropertyNames() As String    'so it can be passed to each driver instance during property set (one property at a time)
    Friend PropertyValues() As Object

    Friend Sub New(NewDriverName As String, NewUserName As String, NewEncryptPassword As String, ArrayOfObjects() As Object)
        DriverName = NewDriverName
        UserName = NewUserName
        EncryptPassword = NewEncryptPassword
        ' Item 0 must be a String() and item 1 an Object(), or the cast throws.
        PropertyNames = CType(ArrayOfObjects(0), String())
        PropertyValues = CType(ArrayOfObjects(1), Object())
    End Sub
End Class
'contains temp information during adding tags (I know we can have different tags and properties for each of them...but for now allow same properties for all) 
Friend Class ClassAddTagsInfo
    Friend UserName As String
    Friend EncryptPassword As String
    Friend ArrayOfTag() As Object

    Friend Sub New(NewUserName As String, NewEncryptPassword As String, ArrayOfObjects() As Object)
        UserName = NewUserName
        EncryptPassword = NewEncryptPassword
        ' This keeps the caller's array itself, so later changes to it show here.
        ArrayOfTag = ArrayOfObjects
    End Sub
End Class

Public Class ClassUDI
    Friend Name As String
    Private m_Properties As New Dictionary(Of String, Object)

    Public Sub New(NewName As String)
        Name = NewName
    End Sub
    Friend Sub SetProperties(PropertyNames() As String, PropertyValues() As Object)
        ' PropertyValues must be at least as long as PropertyNames. A repeated name keeps the
        ' last value.
        For i = 0 To PropertyNames.GetLength(0) - 1
            If m_Properties.ContainsKey(PropertyNames(i)) Then
                'exist
                m_Properties(PropertyNames(i)) = PropertyValues(i)
            Else
                'need add it
                m_Properties.Add(PropertyNames(i), PropertyValues(i))
            End If
        Next
    End Sub
    Friend Function GetPropertyByName(PropertyName As String) As Object
        If m_Properties.ContainsKey(PropertyName) Then
            'exist
            Return m_Properties(PropertyName)
        Else
            ' A missing name and a stored Nothing both return Nothing.
            Return Nothing
        End If
    End Function
    Friend Function GetAllProperties(ByRef PropertyNames() As String) As Object()
        Dim NewPropertyNamesList As New List(Of String)
        Dim NewPropertyValuesList As New List(Of Object)

        For Each tmpKeyPair In m_Properties
            NewPropertyNamesList.Add(tmpKeyPair.Key)
            ' Values come back as their String conversion, in the same order as the names.
            NewPropertyValuesList.Add(CType(tmpKeyPair.Value, String))
        Next
        PropertyNames = NewPropertyNamesList.ToArray
        Return NewPropertyValuesList.ToArray
    End Function

End Class

Public Class ClassUDIConfigValues
    Dim m_NumberOfElements As Integer = 10
    Friend DriverName As String
    ''' <summary>
    ''' m_NumberOfElements is declared above these arrays so its value of 10 is set before they
    ''' are sized.
    ''' </summary>
    Friend DriverDefaultConfig(m_NumberOfElements - 1) As Object
    Friend TagDefaultConfig(m_NumberOfElements - 1) As Object
    Friend FromLiveService As Boolean
    Public Sub New(NewDriverName As String, DriverConfig() As Object, TagConfig() As Object, IsFromLiveService As Boolean)
        DriverName = NewDriverName
        ' A source longer than 10 makes CopyTo throw. A shorter one leaves the remaining slots
        ' as Nothing.
        DriverConfig.CopyTo(DriverDefaultConfig, 0)
        TagConfig.CopyTo(TagDefaultConfig, 0)
        FromLiveService = IsFromLiveService
    End Sub
    ''' <summary>
    ''' Reads one object in the layout GetDataToStore writes, starting at the version slot, so
    ''' the caller must already have consumed the leading success flag. On return,
    ''' IndexWithinArray points just past this object whenever the length slot was read.
    ''' </summary>
    Public Sub New(ValuesArray() As Object, ByRef IndexWithinArray As Integer)
        Dim LengthWithinArray As Integer = -1 'will stay like that until the read values succeed
        Dim IndexStart As Integer
        Try
            IndexStart = IndexWithinArray
            ' This is the version slot written by GetDataToStore.
            Dim NumberOfDriverDefaultConfig As Integer = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1
            LengthWithinArray = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1

            DriverName = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Dim NumberOfDriverConfig As Integer = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1

            For i = 0 To m_NumberOfElements - 1
                If i < NumberOfDriverConfig Then
                    If NumberOfDriverDefaultConfig >= 2 Then
                        ' Slot 5 holds a Type() stored as a String() array. Only version 2 or
                        ' later converts it back; older data keeps slot 5 as stored.
                        If i = 5 Then
                            DriverDefaultConfig(i) = ModuleCommon_Utils.ConvertStringToTypeArray(CType(ValuesArray(IndexWithinArray), String()))
                        Else
                            DriverDefaultConfig(i) = ValuesArray(IndexWithinArray)
                        End If
                        IndexWithinArray += 1
                        If i = 5 Then
                            TagDefaultConfig(i) = ModuleCommon_Utils.ConvertStringToTypeArray(CType(ValuesArray(IndexWithinArray), String()))
                        Else
                            TagDefaultConfig(i) = ValuesArray(IndexWithinArray)
                        End If
                        IndexWithinArray += 1
                    Else
                        DriverDefaultConfig(i) = ValuesArray(IndexWithinArray)
                        IndexWithinArray += 1
                        TagDefaultConfig(i) = ValuesArray(IndexWithinArray)
                        IndexWithinArray += 1
                    End If
                Else
                    ' Slots beyond the stored count are left as Nothing.
                    DriverDefaultConfig(i) = Nothing    'just empty..we dont know if latest version
                    TagDefaultConfig(i) = Nothing    'just empty..we dont know if latest version
                End If
            Next
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassUDIConfigValues: New from file: Main Exception: " & ex.Message)

        End Try
        ' If reading failed before the length slot, IndexWithinArray stays wherever the
        ' failure left it. Otherwise it always jumps by the stored length, even after a failed
        ' read.
        If LengthWithinArray > -1 Then
            'Reseting index just in case...this way we have added succesfully or failed by always adding the current size of Object as is now
            IndexWithinArray = IndexStart + LengthWithinArray
        End If
    End Sub
    Friend Function GetDataToStore() As List(Of Object)
        Dim RetList As List(Of Object)
        Try
            Dim tmpArray As New List(Of Object)
            Dim ObjectLatestVersion As Integer = 2
            tmpArray.Add(True)  'success..always True...
            tmpArray.Add(ObjectLatestVersion)  'Version

            Dim ObjectLengthIndex As Integer = tmpArray.Count
            tmpArray.Add(-1)    'For now will update it later on..

            tmpArray.Add(DriverName)    'name of the driver
            ' This is always 10, the array length, not the number of filled slots.
            tmpArray.Add(DriverDefaultConfig.GetLength(0))  'number of current key/values added (how many to read)
            For i = 0 To m_NumberOfElements - 1
                If i = 5 Then
                    tmpArray.Add(ModuleCommon_Utils.ConvertTypeToStringArray(CType(DriverDefaultConfig(i), Type())))
                Else
                    tmpArray.Add(DriverDefaultConfig(i))
                End If

                If i = 5 Then
                    tmpArray.Add(ModuleCommon_Utils.ConvertTypeToStringArray(CType(TagDefaultConfig(i), Type())))
                Else
                    tmpArray.Add(TagDefaultConfig(i))
                End If
            Next
            'Update Object Length
            tmpArray(ObjectLengthIndex) = tmpArray.Count - 1
            RetList = tmpArray
        Catch ex As Exception
            Dim tmpArray As New List(Of Object)
            ' On failure the result is a single False entry with no version or length.
            tmpArray.Add(False)
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameterOPCItem: GetDataToStore: Main Exception: " & ex.Message)
            RetList = tmpArray
        End Try
        Return RetList
    End Function

End Class
Public Class ClassUDIDefaultProperties
    'for now only list of property...we do not need to store the value...at least not for now) 
    Friend DriverName As String
    Friend DriverDefaultConfig As List(Of BrateRa.ClassProperty)
    Friend TagDefaultConfig As List(Of BrateRa.ClassProperty)

    Public Sub New(NewDriverName As String)
        DriverName = NewDriverName
    End Sub
End Class
