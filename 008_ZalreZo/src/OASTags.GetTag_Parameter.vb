' Looks up a tag in the shared m_Tags dictionary and returns one of its parameter objects, chosen
' by name: either the live Value or one of six alarm limits. The first two methods differ only in
' how they build the dictionary key. One takes a group and a tag name separately; the other splits
' a dotted full path whose last segment names the parameter. If a tag lacks the requested alarm
' limit, the result is Nothing unless the caller forces it, in which case the tag's matching
' CheckIf method runs before the limit is read. Exceptions are logged when OASLogs.m_LogErrors is
' set, and become Nothing or, in the third method, a two-element error array.
Partial Friend Class OASTags

    ''' <summary>
    ''' Returns Nothing when the key isn't in m_Tags, when the parameter name matches none of the
    ''' seven cases, or when the tag lacks the alarm limit and ForceAlarmParameter is False.
    ''' </summary>
    Friend Shared Function GetTag_Parameter(Parameter As String, TagName As String, ReferenceGroup As String, ForceAlarmParameter As Boolean) As ClassParameter
        Try
            Dim TagKey As String
            ' An empty group means the key is the bare tag name. For example, group "Plant1" and
            ' name "Pump" give the key "Plant1.Pump". In VB a Nothing string also compares equal
            ' to "", so a missing group takes this branch too.
            If ReferenceGroup = "" Then
                TagKey = TagName
            Else
                TagKey = ReferenceGroup & "." & TagName
            End If
            Dim Tag As ClassTag
            ' The lock covers only the lookup and fetch. The tag object is read after the lock is
            ' released, so the parameter reads below are not held under m_Tags.
            SyncLock m_Tags
                If m_Tags.ContainsKey(TagKey) Then
                    Tag = CType(m_Tags(TagKey), ClassTag)
                Else
                    Return Nothing
                End If
            End SyncLock
            Dim ParameterObject As ClassParameter
            ' This inner Try separates failures while reading the tag's parameters from the rest.
            ' Those failures are logged with the request details and give Nothing.
            Try
                Select Case Parameter
                    Case "Value"
                        ParameterObject = Tag.Value
                    Case "HighHighAlarmLimit"
                        ' Each alarm case follows the same pattern. If the tag reports no such
                        ' limit, forcing calls the matching CheckIf method and then reads the
                        ' property; without forcing, the request ends with Nothing.
                        If Not Tag.IsHighHighAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfHighHighAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.HighHighAlarmLimit
                    Case "HighAlarmLimit"
                        If Not Tag.IsHighAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfHighAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.HighAlarmLimit
                    Case "LowAlarmLimit"
                        If Not Tag.IsLowAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfLowAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.LowAlarmLimit
                    Case "LowLowAlarmLimit"
                        If Not Tag.IsLowLowAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfLowLowAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.LowLowAlarmLimit
                    Case "DigitalAlarmLimit"
                        If Not Tag.IsDigitalAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfDigitalAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.DigitalAlarmLimit
                    Case "ROCAlarmLimit"
                        If Not Tag.IsROCAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfROCAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.ROCAlarmLimit
                    ' Unrecognized parameter names return Nothing without logging anything.
                    Case Else
                        Return Nothing
                End Select
            Catch ex As Exception
                ParameterObject = Nothing
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("GetTag_Parameter: Parameter: " & Parameter & " TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup & " Exception: " & ex.Message)
                End If
            End Try
            Return ParameterObject
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("Tags: GetTag_Parameter: Main Exception: " & ex.Message)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expects a path of the form [group segments.]TagName.Parameter. When ValuesOnly is True, any
    ''' parameter other than "Value" is refused.
    ''' </summary>
    Friend Shared Function GetTag_Parameter_ByFullTagPath(FullTagPath As String, ForceAlarmParameter As Boolean, ValuesOnly As Boolean) As ClassParameter
        Try
            Dim PathParts() As String
            Dim Group As String = ""
            ' Empty entries are kept, so "A..Value" splits into three parts with an empty tag
            ' name, and that key is then looked up as is.
            PathParts = FullTagPath.Split(".", StringSplitOptions.None)
            If PathParts Is Nothing Then
                Return Nothing
            End If
            Dim ParameterName As String
            Dim TagNamePart As String
            Dim Index As Integer
            Dim PartCount As Integer = PathParts.GetLength(0)
            ' A single segment such as "Value" holds no separate tag and parameter, so it yields
            ' Nothing.
            If PartCount < 2 Then
                Return Nothing
            End If
            Dim TagKey As String
            Dim Tag As ClassTag
            Dim ParameterObject As ClassParameter
            ' Every segment except the last two forms the group. For example,
            ' "Area.Line1.Pump.Value" has 4 parts, so Index runs from 0 to 1 and gives the group
            ' "Area.Line1", the tag "Pump" and the parameter "Value". With exactly two parts, as
            ' in "Pump.Value", the group stays "".
            If PartCount > 2 Then
                For Index = 0 To PartCount - 3
                    If Index > 0 Then
                        Group &= "."
                    End If
                    Group &= PathParts(Index)
                Next
            End If
            TagNamePart = PathParts(PartCount - 2)
            ParameterName = PathParts(PartCount - 1)
            ' This test runs before the dictionary lookup, so refused alarm-limit paths never take
            ' the m_Tags lock.
            If ValuesOnly AndAlso ParameterName <> "Value" Then
                Return Nothing
            End If
            ' The rebuilt key equals the original path without its final segment. This matches the
            ' key GetTag_Parameter builds from the same group and tag name.
            If Group = "" Then
                TagKey = TagNamePart
            Else
                TagKey = Group & "." & TagNamePart
            End If
            SyncLock m_Tags
                If m_Tags.ContainsKey(TagKey) Then
                    Tag = CType(m_Tags(TagKey), ClassTag)
                Else
                    Return Nothing
                End If
            End SyncLock
            Try
                ' This switch duplicates the one in GetTag_Parameter, so any change to the
                ' supported parameter names must be made in both.
                Select Case ParameterName
                    Case "Value"
                        ParameterObject = Tag.Value
                    Case "HighHighAlarmLimit"
                        If Not Tag.IsHighHighAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfHighHighAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.HighHighAlarmLimit
                    Case "HighAlarmLimit"
                        If Not Tag.IsHighAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfHighAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.HighAlarmLimit
                    Case "LowAlarmLimit"
                        If Not Tag.IsLowAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfLowAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.LowAlarmLimit
                    Case "LowLowAlarmLimit"
                        If Not Tag.IsLowLowAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfLowLowAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.LowLowAlarmLimit
                    Case "DigitalAlarmLimit"
                        If Not Tag.IsDigitalAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfDigitalAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.DigitalAlarmLimit
                    Case "ROCAlarmLimit"
                        If Not Tag.IsROCAlarmLimit() Then
                            If ForceAlarmParameter Then
                                Tag.CheckIfROCAlarmLimit()
                            Else
                                Return Nothing
                            End If
                        End If
                        ParameterObject = Tag.ROCAlarmLimit
                    Case Else
                        Return Nothing
                End Select
            Catch ex As Exception
                ParameterObject = Nothing
                If OASLogs.m_LogErrors Then
                    ' The log shows the parsed pieces, which makes it clear how the path was
                    ' divided into group, tag and parameter.
                    OASLogs.LogError("GetTag_Parameter_ByFullTagPath: Parameter: " & ParameterName & " TagName: " & TagNamePart & " ReferenceGroup: " & Group & " Exception: " & ex.Message)
                End If
            End Try
            Return ParameterObject
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("Tags: GetTag_Parameter_ByFullTagPath: Main Exception: " & ex.Message)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The result of localGetTag_Parameter_ValueProcess is passed back unchanged. Only exceptions
    ''' thrown out of that call are handled here, and they turn into the error array below.
    ''' </summary>
    Friend Shared Function localGetTag_Parameter_Value(Parameter As String, ParameterType As String, TagName As String, ReferenceGroup As String, CallDirectly As Boolean) As Object()
        ' An upper bound of 1 gives two slots. Index 0 holds the marker "Error" and index 1 holds
        ' a fixed message, so callers can detect failure by the first element.
        Dim ErrorValues(1) As Object
        Try
            Return localGetTag_Parameter_ValueProcess(Parameter, ParameterType, TagName, ReferenceGroup)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("Tags: localGetTag_Parameter_Value: Main Exception: " & ex.Message)
            End If
            ErrorValues(0) = "Error"
            ErrorValues(1) = "Error obtaining parameter value"
            Return ErrorValues
        End Try
    End Function

End Class
