' Resolves a tag group from a reference name and returns its sorted tag names and properties,
' passing the caller's credentials, version and override flags through to that group. UseProtobuf
' fixes the reply shape: a Tags_And_Properties message on that path, otherwise a two-element array
' of status text and payload. Errors, including exceptions, come back in whichever shape was
' requested.
Imports System.Text.Json
Imports System.Text.RegularExpressions


Imports Scripting
Imports System.Collections.Concurrent
Imports OASCommon.OASCommon
Imports System.Threading.Thread

Partial Friend Class OASTags


    Private Shared Function localGetTagsAndPropertiesProcess(
        ByVal SecUserName As String,
        ByVal SecPasswordEncrypted As String,
        ByVal ReferenceGroup As String,
        ByVal localGetAllTagNames As Boolean,
        ByVal Version As Integer,
        ByVal OverrideSecurityCheck As Boolean,
        ByVal UseProtobuf As Boolean,
        ByVal localMasterOverride As Boolean) As Object

        ' Dim ReturnValue(1) gives two slots: index 0 holds "Success" or "Error", index 1 holds
        ' the tag data or the error message.
        Dim ReturnValue(1) As Object
        Try

            Dim Temp As Object()
            Dim Group As ClassGroup

            ' An empty reference name selects the base group; if the named lookup yields Nothing,
            ' the checks below turn that into an error reply.
            If ReferenceGroup = "" Then
                Group = BaseGroup
            Else
                'Find appropriate group
                Group = OASTagGroups.GetGroupFromBase(ReferenceGroup)
            End If

            If UseProtobuf = True Then
                If Group Is Nothing Then
                    Dim RVP As New BrilaRel.Tags_And_Properties
                    RVP.Result = "Error"
                    RVP.ErrorString = "Could not return Tag Names, Group does not exist"
                    Return RVP
                Else
                    ' The group's result is returned as is, without being wrapped.
                    Return Group.GetSortedTagNamesAndProperties(SecUserName, SecPasswordEncrypted, localGetAllTagNames, Version, OverrideSecurityCheck, UseProtobuf, localMasterOverride)
                End If
            Else
                If Group Is Nothing Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Could not return Tag Names, Group does not exist"
                    Return ReturnValue
                Else
                    Temp = Group.GetSortedTagNamesAndProperties(SecUserName, SecPasswordEncrypted, localGetAllTagNames, Version, OverrideSecurityCheck, UseProtobuf, localMasterOverride)
                    ' A Nothing result from the group becomes an error reply rather than a success
                    ' carrying no data.
                    If Temp Is Nothing Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Could not return Tag Names"
                        Return ReturnValue
                    Else
                        ReturnValue(0) = "Success"
                        ReturnValue(1) = Temp
                        Return ReturnValue
                    End If
                End If
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localGetTagsAndPropertiesProcess: Main Exception: " & ex.Message)
            ' The error reply matches the requested format, so callers read Result or slot 0 the
            ' same way as on success.
            If UseProtobuf = True Then
                Dim RVP As New BrilaRel.Tags_And_Properties
                RVP.Result = "Error"
                RVP.ErrorString = "Error obtaining Tag Names"
                Return RVP
            Else
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Error obtaining Tag Names"
                Return ReturnValue
            End If
        End Try

    End Function


End Class
