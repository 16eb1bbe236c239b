' Holds the data passed along during CSV processing. One request object carries credentials, CSV
' lines, optional values and flags. Two small records pair parameter names with property names or
' with CSV column indexes.
Option Explicit On
Option Strict On

' ********************************************************************************************
' Strings for Formatting and Reading/Writing CSV Files
' ********************************************************************************************

#Region "CSV File Processing"

Public Class ClassCSVImport
    Friend SecUserName As String
    Friend SecPasswordEncrypted As String
    Friend CSVStrings() As String
    Friend Values() As Object
    Friend SetWithValues As Boolean
    Friend FromRESTAPI As Boolean
    Friend UniqueGUID As String
    Friend localMasterOverride As Boolean = False
    Friend GUIDString As String

    ''' <summary>
    ''' NewCSVStrings and NewValues are copied into new arrays of the same length. Replacing an
    ''' element in the caller's array later does not change this request, although Values elements
    ''' still refer to the same objects. A Nothing argument leaves the field Nothing.
    ''' </summary>
    Public Sub New(ByVal NewSecUserName As String, _
                   ByVal NewSecPasswordEncrypted As String, _
                   ByVal NewCSVStrings() As String, _
                   ByVal NewValues() As Object, _
                   ByVal NewSetWithValues As Boolean, _
                   ByVal NewFromRESTAPI As Boolean, _
                   ByVal MasterOverride As Boolean, _
                   ByVal NewGuidString As String)

        SecUserName = NewSecUserName
        SecPasswordEncrypted = NewSecPasswordEncrypted
        localMasterOverride = MasterOverride

        If NewCSVStrings IsNot Nothing Then
            ReDim CSVStrings(NewCSVStrings.GetLength(0) - 1)
            NewCSVStrings.CopyTo(CSVStrings, 0)
        End If
        If NewValues IsNot Nothing Then
            ReDim Values(NewValues.GetLength(0) - 1)
            NewValues.CopyTo(Values, 0)
        End If
        SetWithValues = NewSetWithValues
        FromRESTAPI = NewFromRESTAPI
        ' UniqueGUID is freshly generated for each instance and is separate from the
        ' caller-supplied GUIDString.
        UniqueGUID = Guid.NewGuid.ToString
        GUIDString = NewGuidString
    End Sub

End Class

' ********************************************************************************************
' Strings for Formatting and Reading/Writing CSV Value Files
' ********************************************************************************************
Public Class ClassCSVParameterAndPropertyName
    ''' <summary>
    ''' Pairs one parameter name with one property name, both stored exactly as given.
    ''' </summary>
    Friend ParameterName As String
    Friend PropertyName As String

    Public Sub New(ByVal NewParameterName As String, ByVal NewPropertyName As String)
        ParameterName = NewParameterName
        PropertyName = NewPropertyName
    End Sub
End Class

''' <summary>
''' ColumnIndexes and PropertyNames are parallel lists. AddProperty appends to both, so position i
''' in one pairs with position i in the other. For example, AddProperty(3, "Description") puts 3 and
''' "Description" at the same index.
''' </summary>
Public Class ClassCSVPropertiesAndColumnIndexes
    Friend Parameter As String
    Friend ColumnIndexes As New List(Of Object)
    Friend PropertyNames As New List(Of Object)
    Public Sub New(ByVal NewParameter As String)
        Parameter = NewParameter
    End Sub
    Friend Sub AddProperty(ByVal NewColumnIndex As Integer, ByVal NewPropertyName As String)
        ColumnIndexes.Add(NewColumnIndex)
        PropertyNames.Add(NewPropertyName)
    End Sub
End Class

#End Region
