''' <summary>
''' Records which drive letter, C through Z, a system tag refers to. It writes or reads that choice
''' as a flat block made of a True flag, the version, the size and the drive as an integer.
''' </summary>
<Serializable()> _
Friend Class ClassParameterSystemTag

    ''' <summary>
    ''' The values run from 0 for DriveC to 23 for DriveZ, and these integers are what the file
    ''' stores.
    ''' </summary>
    Public Enum SystemDriveTypes
        DriveC
        DriveD
        DriveE
        DriveF
        DriveG
        DriveH
        DriveI
        DriveJ
        DriveK
        DriveL
        DriveM
        DriveN
        DriveO
        DriveP
        DriveQ
        DriveR
        DriveS
        DriveT
        DriveU
        DriveV
        DriveW
        DriveX
        DriveY
        DriveZ
    End Enum

    'member data
    Friend m_SystemDrive As SystemDriveTypes = SystemDriveTypes.DriveC

    Public Sub New()
        'base constructor
    End Sub

    Public Sub New(ByVal drive As SystemDriveTypes)
        m_SystemDrive = drive
    End Sub

    Public Sub New(ByVal ValuesArray() As Object, _
                   ByRef IndexWithinArray As Integer)

        'constructor from file data

        Dim VersionNumber As Integer = CType(ValuesArray(IndexWithinArray), Integer)  'actually not used but needed to keep extraction going
        IndexWithinArray += 1

        ' The size is read to keep the position correct but is never applied, so the index ends
        ' just after the drive value. For version 1, that equals the start plus the stored size of
        ' 3.
        Dim SizeOfThisBlock As Integer = CType(ValuesArray(IndexWithinArray), Integer)
        IndexWithinArray += 1

        ' The integer is cast without a range check, so any stored number becomes the enum value
        ' as it is.
        m_SystemDrive = CType(ValuesArray(IndexWithinArray), SystemDriveTypes)
        IndexWithinArray += 1

    End Sub

    Friend Function GetDataToStore() As List(Of Object)

        Dim AllToSave As New List(Of Object)

        AllToSave.Add(True)

        Dim VersionNumber As Integer = 1
        AllToSave.Add(VersionNumber)

        Dim IndexWhereWeCanPutSize As Integer = AllToSave.Count
        AllToSave.Add(-1)   'size of this block of data

        AllToSave.Add(CInt(m_SystemDrive))

        ' Subtracting one excludes the leading True flag, which gives a size of 3.
        AllToSave(IndexWhereWeCanPutSize) = AllToSave.Count - 1     'this is the data size

        Return AllToSave
    End Function

End Class
