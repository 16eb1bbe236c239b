<Serializable()> Friend Class ClassParameteroBIXTag

#Region " Constructors "

    '--- Empty constructor
    Public Sub New()
    End Sub

    '--- Standard constructor for a new parameter
    Public Sub New(ByVal href As String, ByVal field As Integer, ByVal valueChild As String, ByVal writeMethod As Integer, ByVal writeOperation As [String], ByVal overrideDuration As Integer)
        SetValues(href, field, valueChild, writeMethod, writeOperation, overrideDuration)
    End Sub

    '--- Standard constructor from stored data
    Public Sub New(ByVal ValuesArray As Object(), ByRef IndexWithinArray As Integer)
        ' The version entry is read first, so the caller must already have moved past the leading
        ' True flag. With the stored end value of 8, StartIndex plus 8 lands just past the
        ' override duration.
        Dim StartIndex As Integer = IndexWithinArray

        '--- Version number of the stored parameter (not needed here)
        Dim ParameterVersion As Integer = CInt(ValuesArray(IndexWithinArray))
        IndexWithinArray += 1
        '--- Ending index of the parameter values, relative to the start
        Dim EndOfParameterIndex As Integer = CInt(ValuesArray(IndexWithinArray))
        IndexWithinArray += 1
        '--- Extract values from array
        SetValues(CStr(ValuesArray(IndexWithinArray)), CInt(ValuesArray(IndexWithinArray + 1)), CStr(ValuesArray(IndexWithinArray + 2)), CInt(ValuesArray(IndexWithinArray + 3)), CStr(ValuesArray(IndexWithinArray + 4)), CInt(ValuesArray(IndexWithinArray + 5)))

        '--- Set the index within the array just past the end of this parameter's values
        IndexWithinArray = StartIndex + EndOfParameterIndex
    End Sub

#End Region

#Region " Properties "

    Friend m_Href As String = ""
    Friend m_Field As ClassOASProperties.oBIXTagFields = ClassOASProperties.oBIXTagFields.Value
    Friend m_ValueChild As String = "out"
    Friend m_WriteMethod As ClassOASProperties.oBIXWriteMethods = ClassOASProperties.oBIXWriteMethods.Auto
    Friend m_WriteOperation As String = "set"
    Friend m_OverrideDuration As Integer = 0

#End Region

#Region " Internal Methods "

    Private Sub SetValues(ByVal href As String, ByVal field As Integer, ByVal valueChild As String, ByVal writeMethod As Integer, ByVal writeOperation As [String], ByVal overrideDuration As Integer)
        ' Null strings become empty rather than the field defaults, so a null value child or
        ' operation makes IsDefault return False.
        m_Href = If(href, "")
        ' An integer outside the enum leaves the current value, so unknown stored values fall back
        ' to Value here and to Auto for the write method.
        If [Enum].IsDefined(GetType(ClassOASProperties.oBIXTagFields), CObj(field)) Then m_Field = CType(field, ClassOASProperties.oBIXTagFields)
        m_ValueChild = If(valueChild, "")
        If [Enum].IsDefined(GetType(ClassOASProperties.oBIXWriteMethods), CObj(writeMethod)) Then m_WriteMethod = CType(writeMethod, ClassOASProperties.oBIXWriteMethods)
        m_WriteOperation = If(writeOperation, "")
        m_OverrideDuration = overrideDuration
    End Sub

    Friend Function IsDefault() As Boolean
        ' Defaults come only from the field initializers, so changing one changes what counts as
        ' default.
        Dim DefaultParameter As New ClassParameteroBIXTag()

        Return (m_Href = DefaultParameter.m_Href AndAlso m_Field = DefaultParameter.m_Field AndAlso m_ValueChild = DefaultParameter.m_ValueChild AndAlso m_WriteMethod = DefaultParameter.m_WriteMethod AndAlso m_WriteOperation = DefaultParameter.m_WriteOperation AndAlso m_OverrideDuration = DefaultParameter.m_OverrideDuration)
    End Function

    Friend Function GetDataToStore() As List(Of Object)
        Dim ValueArrayToStore As New List(Of Object)

        '-- Allow backward compatibility to original version (if applicable)
        ValueArrayToStore.Add(True)
        '-- Value indicating version of this class in case it changes with future releases
        ValueArrayToStore.Add(1)

        '--- Value to indicate end of parameter
        Dim End_Of_Parameter_Index As Integer = ValueArrayToStore.Count
        ' Placeholder, overwritten below with the index of the last value counted from the leading
        ' True flag, which is 8 for the six values here.
        ValueArrayToStore.Add(-1)
        '--- List of parameter values - always put these here inside the lists.  Add an element to save each value, starting with the very first value at index 0.
        ValueArrayToStore.Add(m_Href)
        ' The order of these values must match the offsets read in the stored-data constructor.
        ValueArrayToStore.Add(CInt(m_Field))
        ValueArrayToStore.Add(m_ValueChild)
        ValueArrayToStore.Add(CInt(m_WriteMethod))
        ValueArrayToStore.Add(m_WriteOperation)
        ValueArrayToStore.Add(m_OverrideDuration)
        '--- Value to indicate end of parameter
        ValueArrayToStore(End_Of_Parameter_Index) = ValueArrayToStore.Count - 1

        Return ValueArrayToStore
    End Function

#End Region

End Class
