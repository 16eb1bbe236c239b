' Describes one MTConnect data item, with attributes such as type, id, name, units, scale, sample
' rate and coordinate system. It persists the item in two ways: through .NET ISerializable, as
' named values with a version key, and as a flat object array with a version and a block size.
' Each path has a writer and a matching reader. The readers accept older layouts: when the numeric
' entries are absent, they turn the stored strings into the significant digits and sample rate.
' Both writers store these two numbers twice, as strings and as numbers, so the string slots of
' the version-1 layout stay in place.
Imports System.Runtime.Serialization

<Serializable()> _
    Friend Class ClassParameterMTConnectTag
    Implements ISerializable

    ''' <summary>
    ''' In the ISerializable path this is stored as its integer value, where Other is 0 and DataItem
    ''' is 1.
    ''' </summary>
    Public Enum MTConnectDataTypes
        Other
        DataItem
    End Enum

    'member data
    Friend m_MTConnectDataType As MTConnectDataTypes = MTConnectDataTypes.DataItem

    Friend m_MTConnect_Id As String = ""
    Friend m_MTConnect_Name As String = ""
    Friend m_MTConnect_Type As String = ""
    Friend m_MTConnect_SubType As String = ""
    Friend m_MTConnect_Category As String = ""
    Friend m_MTConnect_Statistic As String = ""
    Friend m_MTConnect_Representation As String = ""
    Friend m_MTConnect_NativeUnits As String = ""
    Friend m_MTConnect_Units As String = ""
    Friend m_MTConnect_NativeScale As String = ""

    ''' <summary>
    ''' Zero is also the value that remains when a stored string for either number is empty or
    ''' cannot be parsed.
    ''' </summary>
    Friend m_MTConnect_SignificantDigits As Int32 = 0
    Friend m_MTConnect_SampleRate As Double = 0

    Friend m_MTConnect_CoordinateSystem As String = ""

    ''' <summary>
    ''' Assigns each argument as given; no value is checked or converted.
    ''' </summary>
    Public Sub New(ByVal NewMTConnectDataType As MTConnectDataTypes, _
                   ByVal NewMTConnect_Id As String, _
                   ByVal NewMTConnect_Name As String, _
                   ByVal NewMTConnect_Type As String, _
                   ByVal NewMTConnect_SubType As String, _
                   ByVal NewMTConnect_Category As String, _
                   ByVal NewMTConnect_Statistic As String, _
                   ByVal NewMTConnect_Representation As String, _
                   ByVal NewMTConnect_NativeUnits As String, _
                   ByVal NewMTConnect_Units As String, _
                   ByVal NewMTConnect_NativeScale As String, _
                   ByVal NewMTConnect_SignificantDigits As Integer, _
                   ByVal NewMTConnect_SampleRate As Double, _
                   ByVal NewMTConnect_CoordinateSystem As String _
                   )

        'constructor
        Try
            m_MTConnectDataType = NewMTConnectDataType
            m_MTConnect_Id = NewMTConnect_Id
            m_MTConnect_Name = NewMTConnect_Name
            m_MTConnect_Type = NewMTConnect_Type
            m_MTConnect_SubType = NewMTConnect_SubType
            m_MTConnect_Category = NewMTConnect_Category
            m_MTConnect_Statistic = NewMTConnect_Statistic
            m_MTConnect_Representation = NewMTConnect_Representation
            m_MTConnect_NativeUnits = NewMTConnect_NativeUnits
            m_MTConnect_Units = NewMTConnect_Units
            m_MTConnect_NativeScale = NewMTConnect_NativeScale
            m_MTConnect_SignificantDigits = NewMTConnect_SignificantDigits
            m_MTConnect_SampleRate = NewMTConnect_SampleRate
            m_MTConnect_CoordinateSystem = NewMTConnect_CoordinateSystem

        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassParameterMTConnectTag: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    'Overrides the ISerializable GetObjectData and must be paired with the
    'Custom constructor.
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        Try

            ' A stream without a VersionNumber entry throws here. The outer Catch logs the error
            ' and every field keeps its default.
            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")

            ' A version of 0 or less skips all reads, so the object keeps its field defaults.
            If VersionNumber >= 1 Then
                Dim MTConnectDataTypeAsInt32 As Integer = info.GetInt32("MTConnectDataType")
                Me.m_MTConnectDataType = CType(MTConnectDataTypeAsInt32, MTConnectDataTypes)
                Me.m_MTConnect_Id = info.GetString("MTConnect_Id")
                Me.m_MTConnect_Name = info.GetString("MTConnect_Name")
                Me.m_MTConnect_Type = info.GetString("MTConnect_Type")
                Me.m_MTConnect_SubType = info.GetString("MTConnect_SubType")
                Me.m_MTConnect_Category = info.GetString("MTConnect_Category")
                Me.m_MTConnect_Statistic = info.GetString("MTConnect_Statistic")
                Me.m_MTConnect_Representation = info.GetString("MTConnect_Representation")
                Me.m_MTConnect_NativeUnits = info.GetString("MTConnect_NativeUnits")
                Me.m_MTConnect_Units = info.GetString("MTConnect_Units")
                Me.m_MTConnect_NativeScale = info.GetString("MTConnect_NativeScale")

                ' Version 2 and later store the two numbers under the AsNumber keys. Version 1 has
                ' only the string forms, which are parsed in the branch below.
                If VersionNumber >= 2 Then
                    Me.m_MTConnect_SignificantDigits = info.GetInt32("MTConnect_SignificantDigitsAsNumber")
                    Me.m_MTConnect_SampleRate = info.GetDouble("MTConnect_SampleRateAsNumber")
                Else
                    Dim MTConnect_SignificantDigitsString As String = info.GetString("MTConnect_SignificantDigits")
                    Dim MTConnect_SampleRateString As String = info.GetString("MTConnect_SampleRate")

                    ' Empty or unparsable text leaves the field at 0, and the inner Try swallows
                    ' the conversion error so the remaining fields still load. For example, "12"
                    ' becomes 12, while "abc" leaves 0.
                    If MTConnect_SignificantDigitsString <> "" Then
                        Try
                            Me.m_MTConnect_SignificantDigits = Convert.ToInt32(MTConnect_SignificantDigitsString)
                        Catch ex As Exception

                        End Try
                    End If
                    If MTConnect_SampleRateString <> "" Then
                        Try
                            Me.m_MTConnect_SampleRate = Convert.ToDouble(MTConnect_SampleRateString)
                        Catch ex As Exception

                        End Try
                    End If
                End If

                ' This is read after both branches because every version stores the coordinate
                ' system under the same key.
                Me.m_MTConnect_CoordinateSystem = info.GetString("MTConnect_CoordinateSystem")

            End If

        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassParameterMTConnectTag: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) _
        Implements ISerializable.GetObjectData

        'Serialization function.

        Try

            ' Raising this number means adding a matching branch to the SerializationInfo
            ' constructor above, which tests the stored version.
            Dim VersionNumber As Integer = 2    'note: increment this as the data pattern changes for backward compatibility
            info.AddValue("VersionNumber", VersionNumber)

            Dim MTConnectDataTypeAsInt32 As Integer = CType(Me.m_MTConnectDataType, Int32)
            info.AddValue("MTConnectDataType", MTConnectDataTypeAsInt32)
            info.AddValue("MTConnect_Id", Me.m_MTConnect_Id)
            info.AddValue("MTConnect_Name", Me.m_MTConnect_Name)
            info.AddValue("MTConnect_Type", Me.m_MTConnect_Type)
            info.AddValue("MTConnect_SubType", Me.m_MTConnect_SubType)
            info.AddValue("MTConnect_Category", Me.m_MTConnect_Category)
            info.AddValue("MTConnect_Statistic", Me.m_MTConnect_Statistic)
            info.AddValue("MTConnect_Representation", Me.m_MTConnect_Representation)
            info.AddValue("MTConnect_NativeUnits", Me.m_MTConnect_NativeUnits)
            info.AddValue("MTConnect_Units", Me.m_MTConnect_Units)
            info.AddValue("MTConnect_NativeScale", Me.m_MTConnect_NativeScale)

            ' The string forms are still written so that a reader taking the version-1 branch
            ' finds the keys it asks for. The AsNumber entries added below are what the version-2
            ' branch reads.
            info.AddValue("MTConnect_SignificantDigits", Me.m_MTConnect_SignificantDigits.ToString)
            info.AddValue("MTConnect_SampleRate", Me.m_MTConnect_SampleRate.ToString)

            info.AddValue("MTConnect_CoordinateSystem", Me.m_MTConnect_CoordinateSystem)

            info.AddValue("MTConnect_SignificantDigitsAsNumber", Me.m_MTConnect_SignificantDigits)
            info.AddValue("MTConnect_SampleRateAsNumber", Me.m_MTConnect_SampleRate)

        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassParameterMTConnectTag: GetObjectData: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the block written by GetDataToStore. IndexWithinArray must point at the version number
    ''' on entry and, being ByRef, ends just past the block. Unlike the database tag reader, this
    ''' one reads the size slot for every version.
    ''' </summary>
    Public Sub New(ByVal ValuesArray() As Object, _
                   ByRef IndexWithinArray As Integer)

        'Deserialization function.

        Dim VersionNumber As Integer
        Dim SizeOfThisBlock As Integer = -1
        Dim IndexWithinArrayAtStart As Integer

        Try

            IndexWithinArrayAtStart = IndexWithinArray

            VersionNumber = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1

            SizeOfThisBlock = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1

            Me.m_MTConnectDataType = CType(ValuesArray(IndexWithinArray), MTConnectDataTypes)
            IndexWithinArray += 1
            Me.m_MTConnect_Id = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_MTConnect_Name = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_MTConnect_Type = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_MTConnect_SubType = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_MTConnect_Category = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_MTConnect_Statistic = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_MTConnect_Representation = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_MTConnect_NativeUnits = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_MTConnect_Units = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1
            Me.m_MTConnect_NativeScale = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1

            ' Version-2 blocks still hold the two string copies in these slots. They are read only
            ' to step over them, and the numeric values come after the coordinate system.
            If VersionNumber >= 2 Then
                Dim dummy_SignificantDigits As String = CType(ValuesArray(IndexWithinArray), String)
                IndexWithinArray += 1
                Dim dummy_SampleRate As String = CType(ValuesArray(IndexWithinArray), String)
                IndexWithinArray += 1
            Else
                ' Version-1 blocks carry the two numbers only as text, and empty or unparsable
                ' text leaves the field at 0.
                Dim MTConnect_SignificantDigitsString As String = CType(ValuesArray(IndexWithinArray), String)
                IndexWithinArray += 1
                Dim MTConnect_SampleRateString As String = CType(ValuesArray(IndexWithinArray), String)
                IndexWithinArray += 1

                If MTConnect_SignificantDigitsString <> "" Then
                    Try
                        Me.m_MTConnect_SignificantDigits = Convert.ToInt32(MTConnect_SignificantDigitsString)
                    Catch ex As Exception

                    End Try
                End If
                If MTConnect_SampleRateString <> "" Then
                    Try
                        Me.m_MTConnect_SampleRate = Convert.ToDouble(MTConnect_SampleRateString)
                    Catch ex As Exception

                    End Try
                End If
            End If

            Me.m_MTConnect_CoordinateSystem = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray += 1

            ' These two slots exist only from version 2 onward; a version-1 block ends at the
            ' coordinate system.
            If VersionNumber >= 2 Then
                Me.m_MTConnect_SignificantDigits = CType(ValuesArray(IndexWithinArray), Integer)
                IndexWithinArray += 1
                Me.m_MTConnect_SampleRate = CType(ValuesArray(IndexWithinArray), Double)
                IndexWithinArray += 1
            End If

        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassParameterMTConnectTag: New from file: Main Exception: " & ex.Message)
            End If
        End Try

        ' This runs even after a failed read, so the index still lands just past this block. With
        ' the version-2 layout the size is 18, so a block starting at index 100 moves the index to
        ' 118.
        If SizeOfThisBlock > -1 Then
            IndexWithinArray = IndexWithinArrayAtStart + SizeOfThisBlock
        End If
    End Sub

    ''' <summary>
    ''' Builds the flat list in the order the array constructor reads it. On any exception, a list
    ''' holding a single False is returned instead of a block.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)

        Try

            Dim AllToSave As New List(Of Object)

            Dim VersionNumber As Integer = 2    'note: increment this as the data pattern changes for backward compatibility
            AllToSave.Add(True)
            AllToSave.Add(VersionNumber)

            Dim IndexWhereWeCanPutSize As Integer = AllToSave.Count
            AllToSave.Add(-1)

            AllToSave.Add(Me.m_MTConnectDataType)
            AllToSave.Add(Me.m_MTConnect_Id)
            AllToSave.Add(Me.m_MTConnect_Name)
            AllToSave.Add(Me.m_MTConnect_Type)
            AllToSave.Add(Me.m_MTConnect_SubType)
            AllToSave.Add(Me.m_MTConnect_Category)
            AllToSave.Add(Me.m_MTConnect_Statistic)
            AllToSave.Add(Me.m_MTConnect_Representation)
            AllToSave.Add(Me.m_MTConnect_NativeUnits)
            AllToSave.Add(Me.m_MTConnect_Units)
            AllToSave.Add(Me.m_MTConnect_NativeScale)

            ' These slots held the numbers in the version-1 layout. They are kept so that the
            ' positions of the later slots stay the same.
            AllToSave.Add(Me.m_MTConnect_SignificantDigits.ToString)
            AllToSave.Add(Me.m_MTConnect_SampleRate.ToString)

            AllToSave.Add(Me.m_MTConnect_CoordinateSystem)


            ' VersionNumber is fixed at 2 just above, so this branch always runs; it ties the
            ' extra slots to the version that the reader tests.
            If VersionNumber >= 2 Then
                AllToSave.Add(Me.m_MTConnect_SignificantDigits)
                AllToSave.Add(Me.m_MTConnect_SampleRate)
            End If


            ' The size counts everything after the leading True. Version, size, data type, ten
            ' strings, two number strings, coordinate system and two numbers give 18.
            AllToSave(IndexWhereWeCanPutSize) = AllToSave.Count - 1     'this is the data size

            Return AllToSave

        Catch ex As Exception
            Dim NothingToSave As New List(Of Object)
            NothingToSave.Add(False)
            If m_LogErrors Then
                LogError("ClassParameterMTConnectTag: GetDataToStore: Main Exception: " & ex.Message)
            End If
            Return NothingToSave
        End Try

    End Function

End Class
