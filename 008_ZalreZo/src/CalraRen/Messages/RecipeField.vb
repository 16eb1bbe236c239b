Imports Newtonsoft.Json
Namespace CalraRen.Messages
  ''' <summary> Recipe field. </summary>
  Public Class RecipeField

    ''' <summary> Name of the field </summary>
    <JsonProperty(PropertyName:="FieldName", Required:=Required.Always, NullValueHandling:=NullValueHandling.Ignore)>
    Public FieldName As String
    ''' <summary> Name of the tags to save to this field </summary>
    <JsonProperty(PropertyName:="TagNames", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public TagNames() As String
    ''' <summary> DataType of the field </summary>
    <JsonProperty(PropertyName:="DataType", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public DataType As Object
    ''' <summary> Text Length of the field </summary>
    <JsonProperty(PropertyName:="TextLength", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public TextLength As Object

    ''' <summary>
    ''' Returns {names, values}. FieldName is always first, followed by whichever optional members
    ''' are not Nothing.
    ''' </summary>
    Friend Function GetNamesAndValues() As Object()
      Dim names As New List(Of String)
      Dim values As New List(Of Object)

      ' FieldName is Required.Always, so a deserialized instance always has it and it is added
      ' without a check.
      names.Add("FieldName")
      values.Add(FieldName)

      ' TagNames is added as one String() value, not as one entry per tag.
      If TagNames IsNot Nothing Then
        names.Add("TagNames")
        values.Add(TagNames)
      End If
      If DataType IsNot Nothing Then
        names.Add("DataType")
        values.Add(DataType)
      End If
      If TextLength IsNot Nothing Then
        names.Add("TextLength")
        values.Add(TextLength)
      End If
      Return {names.ToArray, values.ToArray}
    End Function

  End Class
End Namespace
