Imports System.Diagnostics.CodeAnalysis

<SuppressMessage("Microsoft.Naming", "CA1726")>
Public Class ClassTagAndParameterForSet
    'Used to set a tags parameters in execution strings

    'Class Information
    'Stores Needed Parameter and Value Information For A Tag So That It Can Be Sent To A Module Designated By The Developer (Advanced Driver Section)
    'The fucntion will take inforamtion and tage reference groups names from the Advanced driver and parse the parameter so it can be used multiple times in the contained parameter lost
    'The information is then stored in a TagAndParameters class and returned

    'Functions
    'SetValuesArray: Set Parameters And Values Needed For The Tag
    'PropertyNamesArray as String()
    'ValuesArray as Object() - Array that contains the Values and Properties (they match lists)

    'GetValuesArray: Returns The Parameters, PropertyNames, And Values In A ClassParameterWithPropertiesAndValues()
    'First Index Is For Different Parameters While The Second Index Contains PropertyNames And Values Lists with The Properties

    'Variables
    Friend TagName As String
    Friend ReferenceGroup As String
    Friend RowIndex As Integer

    Friend GroupNamesParseArray() As String

    Friend ParametersList As List(Of Object) = New List(Of Object)
    Friend PropertyNamesArrayList As List(Of Object) = New List(Of Object)
    Friend ValuesArrayList As List(Of Object) = New List(Of Object)

    ''' <summary>
    ''' The group names are copied into a new array, so replacing items in the caller's array later
    ''' does not change this object. When Nothing is passed, GroupNamesParseArray stays Nothing.
    ''' </summary>
    Public Sub New(ByVal newTagName As String, ByVal newReferenceGroup As String, ByVal newRowIndex As Integer,
                   ByVal newGroupNamesParseArray() As String)

        TagName = newTagName
        ReferenceGroup = newReferenceGroup
        RowIndex = newRowIndex
        If newGroupNamesParseArray Is Nothing = False Then
            ReDim GroupNamesParseArray(newGroupNamesParseArray.GetLength(0) - 1)
            ' For an empty input, ReDim with upper bound -1 gives an empty array and CopyTo is
            ' skipped.
            If GroupNamesParseArray.GetLength(0) > 0 Then newGroupNamesParseArray.CopyTo(GroupNamesParseArray, 0)
        End If

    End Sub

    ''' <summary>
    ''' The three lists grow together, one entry per call, so index M in each refers to the same
    ''' parameter.
    ''' </summary>
    Friend Sub SetValuesArray(ByVal newParameterName As String, ByVal newPropertyNames() As String, ByVal newValuesArray() As Object)

        ParametersList.Add(newParameterName)
        PropertyNamesArrayList.Add(newPropertyNames)
        ValuesArrayList.Add(newValuesArray)

    End Sub


    Friend Function GetParameterWithPropertiesAndValues() As ClassParameterWithPropertiesAndValues()

        ' With no parameters added, the upper bound is -1 and an empty array is returned.
        Dim FinalArray(ParametersList.Count - 1) As ClassParameterWithPropertiesAndValues
        For M As Integer = 0 To ParametersList.Count - 1
            FinalArray(M) = New ClassParameterWithPropertiesAndValues(CType(ParametersList(M), String),
                                                                      CType(PropertyNamesArrayList(M), String()),
                                                                      CType(ValuesArrayList(M), Object()))
        Next

        Return FinalArray

    End Function

End Class
