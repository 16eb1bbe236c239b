' Looks up one named option by fetching the whole option set through SecureGetOptions and scanning
' it for a match. Each exit returns a two-element array: "Success" with the option value, or
' "Error" with a message.
Imports ZalreZo.OASGeneral
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.Json
Imports System.Xml.XPath
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Runtime.CompilerServices
Imports System.Net.Mail
Imports System.Security

Partial Friend Class OASOptions
    Friend Shared Function SecureGetOption(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal OptionName As String) As Object()
        Dim GetOptionsReply() As Object
        Dim OptionNames() As String
        Dim DefaultOptionNames() As String
        Dim OptionsValues() As Object
        Dim i As Integer

        ' VB string equality treats Nothing as "", so a Nothing name is rejected here too.
        If OptionName = "" Then
            SecureGetOption = New Object() {"Error", "Option name is blank."}
            Exit Function
        End If

        ' A successful reply is read as {status, current names, default names, values}, with the
        ' three arrays parallel by index.
        GetOptionsReply = SecureGetOptions(SecUserName, SecPasswordEncrypted, Version, False, False, ConvertPropertiesVersion, True, True, False)

        If GetOptionsReply Is Nothing Then
            SecureGetOption = New Object() {"Error", "Options could not be obtained."}
            Exit Function
        End If

        Try
            If GetOptionsReply(0) = "Success" Then
                OptionNames = GetOptionsReply(1)
                DefaultOptionNames = GetOptionsReply(2)
                OptionsValues = GetOptionsReply(3)

                For i = 0 To OptionNames.GetLength(0) - 1
                    ' Both names at an index are compared, and the first match wins. With names
                    ' {"A","B"} and defaults {"X","Y"}, asking for "Y" returns OptionsValues(1).
                    If OptionNames(i) = OptionName Or DefaultOptionNames(i) = OptionName Then
                        SecureGetOption = New Object() {"Success", OptionsValues(i)}
                        Exit Function
                    End If
                Next
                SecureGetOption = New Object() {"Error", "Option " & OptionName & " was not found in the service."}
                Exit Function
            End If
            ' A reply that is not "Success" is passed back unchanged, so the caller gets the
            ' original status and message.
            SecureGetOption = GetOptionsReply
            Exit Function
        Catch ex As Exception
            Dim ErrorString As String
            ErrorString = "Error Getting Options" & vbCrLf & ex.Message
            ' The message is returned whether or not it is logged.
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ModuleCommon: SecureGetOption: Main Exception: " & ErrorString)
            End If
            SecureGetOption = New Object() {"Error", ErrorString}
            Exit Function
        End Try

    End Function

End Class
