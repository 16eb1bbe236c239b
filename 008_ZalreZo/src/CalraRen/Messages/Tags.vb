Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CalraRen.Messages
    Partial Public Class Tags

        ''' <summary>
        ''' Full path of the tag, groups included ("Plant.Line1.Temp"). It travels to the engine as
        ''' the "Tag" column.
        ''' </summary>
        <JsonProperty(PropertyName:="TagName", NullValueHandling:=NullValueHandling.Ignore)>
        Public TagName As String

        ''' <summary>
        ''' The oBIX settings of the Value parameter. Like the other members typed Object they keep
        ''' whatever JSON token arrived.
        ''' </summary>
        <JsonProperty(PropertyName:="Value_oBIX_Href", NullValueHandling:=NullValueHandling.Ignore)>
        Public Value_oBIX_Href As Object
        <JsonProperty(PropertyName:="Value_oBIX_Field", NullValueHandling:=NullValueHandling.Ignore)>
        Public Value_oBIX_Field As Object
        <JsonProperty(PropertyName:="Value_oBIX_ValueChild", NullValueHandling:=NullValueHandling.Ignore)>
        Public Value_oBIX_ValueChild As Object
        <JsonProperty(PropertyName:="Value_oBIX_WriteMethod", NullValueHandling:=NullValueHandling.Ignore)>
        Public Value_oBIX_WriteMethod As Object
        <JsonProperty(PropertyName:="Value_oBIX_WriteOperation", NullValueHandling:=NullValueHandling.Ignore)>
        Public Value_oBIX_WriteOperation As Object
        <JsonProperty(PropertyName:="Value_oBIX_OverrideDuration", NullValueHandling:=NullValueHandling.Ignore)>
        Public Value_oBIX_OverrideDuration As Object

        ''' <summary>
        ''' Every other tag property, keyed by its REST name: parameter and property joined by an
        ''' underscore, as in "Value_DataType" or "HighAlarmLimit_AlarmEnable" (the names of the
        ''' tag property definitions). A key that is no REST name is passed on as the engine's
        ''' column heading it is taken to be.
        ''' </summary>
        <JsonExtensionData>
        Public Properties As New Dictionary(Of String, JToken)

        ''' <summary>
        ''' Keeps parameterless construction available even if another partial part declares
        ''' constructors.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Returns the tag as {names, values}: the engine's column headings ("Tag",
        ''' "Value - Data Type"...) and their values, index for index, for SecureSetTagProperties.
        ''' Only members that are not Nothing are listed.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            Dim ListOfNames As New List(Of String)
            Dim ListOfValues As New List(Of Object)

            If TagName IsNot Nothing Then
                ListOfNames.Add("Tag")
                ListOfValues.Add(TagName)
            End If
            If Value_oBIX_Href IsNot Nothing Then
                ListOfNames.Add("Value - oBIX Href")
                ListOfValues.Add(Value_oBIX_Href)
            End If
            If Value_oBIX_Field IsNot Nothing Then
                ListOfNames.Add("Value - oBIX Field")
                ListOfValues.Add(Value_oBIX_Field)
            End If
            If Value_oBIX_ValueChild IsNot Nothing Then
                ListOfNames.Add("Value - oBIX Value Child")
                ListOfValues.Add(Value_oBIX_ValueChild)
            End If
            If Value_oBIX_WriteMethod IsNot Nothing Then
                ListOfNames.Add("Value - oBIX Write Method")
                ListOfValues.Add(Value_oBIX_WriteMethod)
            End If
            If Value_oBIX_WriteOperation IsNot Nothing Then
                ListOfNames.Add("Value - oBIX Write Operation")
                ListOfValues.Add(Value_oBIX_WriteOperation)
            End If
            If Value_oBIX_OverrideDuration IsNot Nothing Then
                ListOfNames.Add("Value - oBIX Override Duration")
                ListOfValues.Add(Value_oBIX_OverrideDuration)
            End If

            If Properties IsNot Nothing Then
                For Each prop As KeyValuePair(Of String, JToken) In Properties
                    If prop.Value Is Nothing OrElse prop.Value.Type = JTokenType.Null Then Continue For
                    If RESTNames_To_CSVNames.ContainsKey(prop.Key) Then
                        ListOfNames.Add(CStr(RESTNames_To_CSVNames(prop.Key)))
                    Else
                        ListOfNames.Add(prop.Key)
                    End If
                    ' Plain JSON values go on as their .NET values and arrays as Object arrays, the
                    ' forms the CSV import takes.
                    Select Case prop.Value.Type
                        Case JTokenType.Array
                            ListOfValues.Add(prop.Value.ToObject(Of Object())())
                        Case JTokenType.Object
                            ListOfValues.Add(prop.Value.ToString(Formatting.None))
                        Case Else
                            ListOfValues.Add(CType(prop.Value, JValue).Value)
                    End Select
                Next
            End If

            Return {ListOfNames.ToArray, ListOfValues.ToArray}
        End Function

    End Class
End Namespace
