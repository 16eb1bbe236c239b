Imports System.Text

Partial Friend Class OASTags

#Region "Set Tag Parameter Value"

    ''' <summary>
    ''' Sets properties of one parameter ("Value" or an alarm limit) of a tag: the mirror of
    ''' localGetTag_Parameter_ValueProcess, with the same property names (those of the CSV
    ''' headings) and values in the form it gives back, each set through
    ''' ClassParameter.WriteValueForProperty in the order given. An alarm limit the tag does not
    ''' have is added first, except from a CSV import, where a row carries every limit column:
    ''' there the limit is added only when the row enables it. Returns "" when every property
    ''' was set, else one line per failure.
    ''' </summary>
    Friend Shared Function SetTag_Parameter_Value(ByVal Parameter As String, ByVal Properties() As String, ByVal Values() As Object, ByVal Tag As ClassTag, ByVal Version As Integer, ByVal FromCSVImport As Boolean, ByVal CommonTime As DateTime) As String

        If Tag Is Nothing Then Return "Cannot Set Tag Parameter, Tag does not exist" & vbCrLf
        If Properties Is Nothing OrElse Properties.Length = 0 Then Return ""

        Dim FullName As String = If(Tag.ReferencePath = "", Tag.Name, Tag.ReferencePath & "." & Tag.Name)

        Try

            Dim Target As ClassParameter
            Select Case Parameter
                Case "Tag"
                    ' The tag name column names the tag; it is no property.
                    Return ""
                Case "Value"
                    Target = Tag.Value
                Case "HighHighAlarmLimit", "HighAlarmLimit", "LowAlarmLimit", "LowLowAlarmLimit", "DigitalAlarmLimit", "ROCAlarmLimit"
                    If Not HasAlarmLimit(Tag, Parameter) Then
                        If FromCSVImport AndAlso Not EnablesAlarm(Properties, Values) Then Return ""
                        AddAlarmLimit(Tag, Parameter, CommonTime)
                    End If
                    Target = AlarmLimitOf(Tag, Parameter)
                Case Else
                    Return "Tag " & FullName & ": Cannot Set Tag Parameter, Invalid Parameter: " & Parameter & vbCrLf
            End Select

            If Target Is Nothing Then Return "Tag " & FullName & ": Cannot Set Tag Parameter, Parameter does not exist: " & Parameter & vbCrLf

            Dim Errors As New StringBuilder
            For PropertyIndex As Integer = 0 To Properties.Length - 1
                Dim PropertyValue As Object = If(Values IsNot Nothing AndAlso PropertyIndex < Values.Length, Values(PropertyIndex), Nothing)
                Dim Result As String = Target.WriteValueForProperty(Properties(PropertyIndex), PropertyValue, CommonTime)
                If Result <> "" Then Errors.Append("Tag ").Append(FullName).Append(": ").Append(Parameter).Append(" ").Append(Result).Append(vbCrLf)
            Next
            Return Errors.ToString

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SetTag_Parameter_Value: " & FullName & " " & Parameter & ": " & ex.Message)
            Return "Tag " & FullName & ": Error Setting " & Parameter & ": " & ex.Message & vbCrLf
        End Try

    End Function

    Private Shared Function EnablesAlarm(ByVal Properties() As String, ByVal Values() As Object) As Boolean
        For PropertyIndex As Integer = 0 To Properties.Length - 1
            If Properties(PropertyIndex) = "AlarmEnable" AndAlso Values IsNot Nothing AndAlso PropertyIndex < Values.Length AndAlso Values(PropertyIndex) IsNot Nothing Then
                Dim Text As String = Values(PropertyIndex).ToString.Trim
                Dim Enabled As Boolean
                If Text = "1" OrElse (Boolean.TryParse(Text, Enabled) AndAlso Enabled) Then Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function HasAlarmLimit(ByVal Tag As ClassTag, ByVal Parameter As String) As Boolean
        Select Case Parameter
            Case "HighHighAlarmLimit" : Return Tag.IsHighHighAlarmLimit
            Case "HighAlarmLimit" : Return Tag.IsHighAlarmLimit
            Case "LowAlarmLimit" : Return Tag.IsLowAlarmLimit
            Case "LowLowAlarmLimit" : Return Tag.IsLowLowAlarmLimit
            Case "DigitalAlarmLimit" : Return Tag.IsDigitalAlarmLimit
            Case "ROCAlarmLimit" : Return Tag.IsROCAlarmLimit
        End Select
        Return False
    End Function

    Private Shared Sub AddAlarmLimit(ByVal Tag As ClassTag, ByVal Parameter As String, ByVal CommonTime As DateTime)
        Select Case Parameter
            Case "HighHighAlarmLimit" : Tag.CheckIfHighHighAlarmLimit(CommonTime)
            Case "HighAlarmLimit" : Tag.CheckIfHighAlarmLimit(CommonTime)
            Case "LowAlarmLimit" : Tag.CheckIfLowAlarmLimit(CommonTime)
            Case "LowLowAlarmLimit" : Tag.CheckIfLowLowAlarmLimit(CommonTime)
            Case "DigitalAlarmLimit" : Tag.CheckIfDigitalAlarmLimit(CommonTime)
            Case "ROCAlarmLimit" : Tag.CheckIfROCAlarmLimit(CommonTime)
        End Select
    End Sub

    Private Shared Function AlarmLimitOf(ByVal Tag As ClassTag, ByVal Parameter As String) As ClassParameter
        Select Case Parameter
            Case "HighHighAlarmLimit" : Return Tag.HighHighAlarmLimit
            Case "HighAlarmLimit" : Return Tag.HighAlarmLimit
            Case "LowAlarmLimit" : Return Tag.LowAlarmLimit
            Case "LowLowAlarmLimit" : Return Tag.LowLowAlarmLimit
            Case "DigitalAlarmLimit" : Return Tag.DigitalAlarmLimit
            Case "ROCAlarmLimit" : Return Tag.ROCAlarmLimit
        End Select
        Return Nothing
    End Function

#End Region

End Class
