' Two message classes map a data route and its per-tag entries to JSON keys through Newtonsoft
' attributes, and each class can flatten its populated members into a pair of parallel arrays.
' DataRouteField describes one destination tag with optional source and delay settings. DataRoute
' holds the route-level settings plus a list of those entries. Its GetNamesAndValues reads the
' list members directly and lays them out as one column-ordered array, without calling the entry's
' own GetNamesAndValues.
Namespace CalraRen.Messages


    ''' <summary>
    ''' One entry of a route. Only DestinationTag is marked Required.Always, so deserializing JSON
    ''' without that key throws. The other members are typed Object, so they accept whatever JSON
    ''' value arrives, and null members are left out when serializing.
    ''' </summary>
    Public Class DataRouteField
        <Newtonsoft.Json.JsonPropertyAttribute("DestinationTag", Required:=Newtonsoft.Json.Required.Always, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DestinationTag As String
        <Newtonsoft.Json.JsonPropertyAttribute("UseSourceTag", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public UseSourceTag As Object
        <Newtonsoft.Json.JsonPropertyAttribute("SourceTag", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SourceTag As Object
        <Newtonsoft.Json.JsonPropertyAttribute("SourceDataType", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SourceDataType As Object
        <Newtonsoft.Json.JsonPropertyAttribute("SourceValue", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SourceValue As Object
        <Newtonsoft.Json.JsonPropertyAttribute("DelayTime", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DelayTime As Object

        ''' <summary>
        ''' Returns a two-element array: element 0 is a String() of member names and element 1 is an
        ''' Object() of their values, with the same length and matching indexes. DestinationTag is
        ''' always added, even when it is Nothing. For example, if only DestinationTag and DelayTime
        ''' are set, the result is {"DestinationTag","DelayTime"} and {tag, delay}.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            Dim Names As New System.Collections.Generic.List(Of String)
            Dim Values As New System.Collections.Generic.List(Of Object)
            Names.Add("DestinationTag") : Values.Add(DestinationTag)
            ' In a single-line If, both colon-separated Add calls belong to the Then clause, so a
            ' name is never added without its value.
            If UseSourceTag IsNot Nothing Then Names.Add("UseSourceTag") : Values.Add(UseSourceTag)
            If SourceTag IsNot Nothing Then Names.Add("SourceTag") : Values.Add(SourceTag)
            If SourceDataType IsNot Nothing Then Names.Add("SourceDataType") : Values.Add(SourceDataType)
            If SourceValue IsNot Nothing Then Names.Add("SourceValue") : Values.Add(SourceValue)
            If DelayTime IsNot Nothing Then Names.Add("DelayTime") : Values.Add(DelayTime)
            Return {Names.ToArray, Values.ToArray}
        End Function


    End Class

    ''' <summary>
    ''' Route configuration whose JSON keys use underscores, such as "Route_Active", while the
    ''' members use PascalCase. No key is required, so any member may stay Nothing after
    ''' deserialization.
    ''' </summary>
    Public Class DataRoute
        <Newtonsoft.Json.JsonPropertyAttribute("name", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public Name As String
        <Newtonsoft.Json.JsonPropertyAttribute("Route_Active", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RouteActive As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Use_Tag_Value_To_Activate_Route", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public UseTagValueToActivateRoute As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Tag_For_Activate_Route", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TagForActivateRoute As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Route_Type", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RouteType As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Tag_For_Event_Driven_Route", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TagForEventDrivenRoute As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Event_Driven_Digital_Route_Type", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EventDrivenDigitalRouteType As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Time_Of_Day_To_Route_Data", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TimeOfDayToRouteData As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Route_Rate", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RouteRate As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Use_Tag_Value_For_Route_Rate", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public UseTagValueForRouteRate As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Tag_For_Route_Rate", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TagForRouteRate As Object
        <Newtonsoft.Json.JsonPropertyAttribute("Data_Route_Tags", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DataRouteTags As System.Collections.Generic.List(Of DataRouteField)

        ''' <summary>
        ''' Uses the same parallel-array shape as DataRouteField.GetNamesAndValues. The names are
        ''' member names rather than JSON keys, for example "Name" rather than "name". Scalar
        ''' members are added only when they are not Nothing.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            Dim Names As New System.Collections.Generic.List(Of String)
            Dim Values As New System.Collections.Generic.List(Of Object)
            If Name IsNot Nothing Then Names.Add("Name") : Values.Add(Name)
            If RouteActive IsNot Nothing Then Names.Add("RouteActive") : Values.Add(RouteActive)
            If UseTagValueToActivateRoute IsNot Nothing Then Names.Add("UseTagValueToActivateRoute") : Values.Add(UseTagValueToActivateRoute)
            If TagForActivateRoute IsNot Nothing Then Names.Add("TagForActivateRoute") : Values.Add(TagForActivateRoute)
            If RouteType IsNot Nothing Then Names.Add("RouteType") : Values.Add(RouteType)
            If TagForEventDrivenRoute IsNot Nothing Then Names.Add("TagForEventDrivenRoute") : Values.Add(TagForEventDrivenRoute)
            If EventDrivenDigitalRouteType IsNot Nothing Then Names.Add("EventDrivenDigitalRouteType") : Values.Add(EventDrivenDigitalRouteType)
            If TimeOfDayToRouteData IsNot Nothing Then Names.Add("TimeOfDayToRouteData") : Values.Add(TimeOfDayToRouteData)
            If RouteRate IsNot Nothing Then Names.Add("RouteRate") : Values.Add(RouteRate)
            If UseTagValueForRouteRate IsNot Nothing Then Names.Add("UseTagValueForRouteRate") : Values.Add(UseTagValueForRouteRate)
            If TagForRouteRate IsNot Nothing Then Names.Add("TagForRouteRate") : Values.Add(TagForRouteRate)
            If DataRouteTags IsNot Nothing Then
                Names.Add("DataRouteTags")
                Dim Fields As System.Collections.Generic.List(Of DataRouteField) = DataRouteTags
                Dim FieldCount As Integer = Fields.Count
                ' The upper bound FieldCount*6-1+2 gives 6N+2 slots: two header slots, then six
                ' columns of N entries each. For N=2, that is 14 slots, indexed 0 to 13.
                Dim Packed(FieldCount * 6 - 1 + 2) As Object
                ' The header holds the constant 3, followed by the entry count N, so a reader can
                ' find column boundaries. With an empty list the array is just {3, 0}, and the
                ' loop below does not run.
                Packed(0) = 3
                Packed(1) = FieldCount
                For Index As Integer = 0 To FieldCount - 1
                    Dim Field As DataRouteField = Fields(Index)
                    ' Column k of entry i lands at i + k*N + 2. With N=2, entry 1's SourceTag
                    ' (k=2) goes to 1+4+2 = 7. Unlike the scalar members above, Nothing values are
                    ' stored as-is here, so every column keeps exactly N slots and stays aligned.
                    Packed(Index + 2) = Field.DestinationTag
                    Packed(Index + FieldCount + 2) = Field.UseSourceTag
                    Packed(Index + FieldCount * 2 + 2) = Field.SourceTag
                    Packed(Index + FieldCount * 3 + 2) = Field.SourceDataType
                    Packed(Index + FieldCount * 4 + 2) = Field.SourceValue
                    Packed(Index + FieldCount * 5 + 2) = Field.DelayTime
                Next
                ' The whole packed array becomes the single value paired with the "DataRouteTags"
                ' name, keeping Names and Values the same length.
                Values.Add(Packed)
            End If
            Return {Names.ToArray, Values.ToArray}
        End Function

    End Class


End Namespace
