''' <summary>
''' Stores a tag's SNMP object identifier and write type. It writes or reads them as a flat block
''' made of a True flag, the version, the size, the identifier and the write type as an integer.
''' </summary>
<Serializable()> _
Friend Class ClassParameterSNMPTag

    'member data
    Friend m_SNMPOid As String = ""
    Friend m_SNMPWriteType As ClassFENREVELProperties.SNMPValueTypes = ClassFENREVELProperties.SNMPValueTypes.Auto

    Public Sub New()
    End Sub

    Public Sub New(ByVal oid As String, ByVal writeType As ClassFENREVELProperties.SNMPValueTypes)
        m_SNMPOid = oid
        m_SNMPWriteType = writeType
    End Sub

    Public Sub New(ByVal ValuesArray() As Object, _
               ByRef IndexWithinArray As Integer)

        'constructor from file data

        Dim VersionNumber As Integer = CType(ValuesArray(IndexWithinArray), Integer)
        ' This is the slot just before the version, so adding the size plus one below gives the
        ' same position as the start index plus the size.
        Dim SizeOfFileToReadThisEntry = IndexWithinArray - 1
        IndexWithinArray += 1
        Dim SizeOfThisBlock As Integer = CType(ValuesArray(IndexWithinArray), Integer)
        IndexWithinArray += 1

        m_SNMPOid = CType(ValuesArray(IndexWithinArray), String)
        IndexWithinArray += 1
        Dim writeType As Integer = CType(ValuesArray(IndexWithinArray), Integer)
        ' An integer outside the enum leaves the write type at Auto instead of storing an
        ' undefined value.
        If [Enum].IsDefined(GetType(ClassFENREVELProperties.SNMPValueTypes), writeType) Then
            m_SNMPWriteType = CType(writeType, ClassFENREVELProperties.SNMPValueTypes)
        End If
        IndexWithinArray += 1

        'allow for expansion since this is a remainder
        If SizeOfThisBlock > 0 Then
            ' The size is 4 in this layout, so a block whose version sits at index 10 ends at 9 +
            ' 4 + 1 = 14, just past the write type. A size of 0 or less leaves the index where the
            ' field reads stopped.
            IndexWithinArray = SizeOfFileToReadThisEntry + SizeOfThisBlock + 1
        End If
    End Sub

    Friend Function GetDataToStore() As List(Of Object)

        Dim AllToSave As New List(Of Object)

        AllToSave.Add(True)

        Dim VersionNumber As Integer = 1
        AllToSave.Add(VersionNumber)

        Dim IndexWhereWeCanPutSize As Integer = AllToSave.Count
        AllToSave.Add(-1)   'size of this block of data

        AllToSave.Add(Me.m_SNMPOid)
        AllToSave.Add(CInt(Me.m_SNMPWriteType))

        ' Subtracting one excludes the leading True flag, so the size here is 4.
        AllToSave(IndexWhereWeCanPutSize) = AllToSave.Count - 1     'this is the data size

        Return AllToSave
    End Function

End Class
