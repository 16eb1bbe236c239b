' Splits a tag path string into network node, reference group, tag name and parameter name, all
' inside the constructor. Paths starting with "DirectOPC:" only set IsDirectOPC. Paths containing
' ".JSON-" are split at its last occurrence. All other paths are split on periods, after a
' two-digit bit suffix, if present, is rewritten to ".Value".
Imports System
Imports System.Collections.Generic
Public Class ClassTagParameterPaths

    Friend FullTagPath As String = ""
    Friend ReferenceGroup As String = ""
    Friend TagName As String = ""
    Friend TagNameIncludingGroup As String = ""
    Friend ParameterName As String = ""
    Friend IsDirectOPC As Boolean = False
    Friend IsBitItem As Boolean = False
    Friend BitIndex As Integer = 0
    Friend IsLocal As Boolean = False
    Friend NetworkNode As String = ""

    Public Sub New(ByVal NewFullTagPath As String)

        Try

            FullTagPath = NewFullTagPath
            NetworkNode = GetNetworkNodeFromTag(FullTagPath)
            If NetworkNode = "localhost" AndAlso FullTagPath.StartsWith("RemoteSCADAHosting.") = False Then IsLocal = True

            'get reference group
            If FullTagPath.StartsWith("DirectOPC:") Then
                IsDirectOPC = True
            ElseIf FullTagPath.Contains(".JSON-") Then 'file name directly entered
                ' For "Grp.Tag.JSON-x", TagNameIncludingGroup becomes "Grp.Tag" and ParameterName
                ' becomes "JSON-x", while ReferenceGroup and TagName stay empty.
                Dim LastPeriod As Integer = FullTagPath.LastIndexOf(".JSON-")
                TagNameIncludingGroup = FullTagPath.Remove(LastPeriod)
                Dim NewParameterName As String = FullTagPath.Remove(0, LastPeriod + 1)
                ParameterName = NewParameterName
            Else
                If FullTagPath.Length > 8 Then
                    ' The suffix must be ".Bit" plus exactly two characters. For "Pump.Bit05" the
                    ' slice at length-6 is ".Bit", TempString is "05", BitIndex is 5 and the path
                    ' becomes "Pump.Value". A one-digit form such as ".Bit5" is not matched.
                    If FullTagPath.Substring(FullTagPath.Length - 6, 4) = ".Bit" Then
                        Dim TempString As String = FullTagPath.Substring(FullTagPath.Length - 2, 2)
                        If CheckIfLong(TempString) = True Then
                            Try
                                BitIndex = Convert.ToInt32(TempString)
                                If BitIndex >= 0 And BitIndex < 64 Then
                                    IsBitItem = True
                                    'remove the period with bit and all characters after it less the period
                                    FullTagPath = FullTagPath.Substring(0, FullTagPath.Length - 6) & ".Value"
                                End If
                            Catch
                            End Try
                        End If
                    End If

                End If

                Dim i As Integer
                Dim Data() As String = FullTagPath.Split(".")
                Dim DataLength As Integer = Data.GetLength(0)
                ' All segments except the last two form the group, so "Group.Sub.Tag.Value" gives
                ' ReferenceGroup "Group.Sub", TagName "Tag" and ParameterName "Value".
                If DataLength > 2 Then
                    For i = 0 To DataLength - 3
                        If i > 0 Then
                            ReferenceGroup &= "." & Data(i)
                        Else
                            ReferenceGroup &= Data(i)
                        End If
                    Next
                    TagNameIncludingGroup = ReferenceGroup & "."
                End If

                If DataLength > 1 Then
                    TagName = Data(DataLength - 2)
                Else
                    ' With no period in the path, the whole path becomes both TagName and
                    ' ParameterName.
                    TagName = Data(0)
                End If
                TagNameIncludingGroup &= TagName

                ParameterName = Data(DataLength - 1)

            End If


        Catch ex As Exception
            ' Fields assigned before the failure keep their values, and the rest keep their
            ' defaults.
            If m_LogErrors Then LogError("ClassTagParameterPaths: New: Main Exception: " & ex.Message)
        End Try


    End Sub

End Class
