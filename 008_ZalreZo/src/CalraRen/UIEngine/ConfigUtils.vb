' Reads and merges Newtonsoft JSON configuration for projects and screens. populateScreens walks
' each project of a light configuration, finds the project with the same id in a base
' configuration, and hands both to populateSubScreens. populateSubScreens copies each screen's
' content from the base screen that the depth-first locateScreen finds, then recurses into that
' screen's children. The light configuration is changed in place. The value getters turn missing
' keys and failed conversions into sentinel returns, and GetRndStr builds random ids from ALPHA.
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Http.Headers
Imports System.Security.Claims
Imports System.Security.Cryptography
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports Microsoft.AspNetCore.Server.Kestrel.Https
Imports Microsoft.AspNetCore.Authentication.JwtBearer
Imports Microsoft.AspNetCore.Authentication
Imports Microsoft.AspNetCore.HttpOverrides
Imports Microsoft.Extensions.FileProviders
Imports System.Text.Json
Imports Newtonsoft.Json.Linq
Imports ZalreZo.CalraRen.UIEngine
Imports ZalreZo.oBIXDriver

Namespace CalraRen.UIEngine

    Public NotInheritable Class ConfigUtils
        Private Const ALPHA As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"

        Public Shared Function locateProject(ByVal config As JObject, ByVal proj As String) As JToken
            If config Is Nothing Then Return Nothing
            Dim projects As JToken = config.Item("projects")
            ' The exact-type check means "projects" must be a JArray; an object or plain value
            ' there yields Nothing instead of being iterated.
            If Not projects Is Nothing AndAlso projects.GetType Is GetType(JArray) Then
                For Each e As JToken In projects
                    ' The first project in array order whose id matches is returned, so later
                    ' projects with the same id are never reached.
                    If e("id")?.Value(Of String) = proj Then Return e
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Searches depth-first and tests each screen before descending into its own "screens". For
        ''' [A{screens:[B]}, C], a search for C visits A, B, then C, so a nested match wins over a
        ''' later sibling with the same id.
        ''' </summary>
        Public Shared Function locateScreen(ByVal parent As JToken, ByVal scr As String) As JToken
            If parent Is Nothing Then Return Nothing
            Dim screens As JToken = parent("screens")
            If Not screens Is Nothing AndAlso screens.GetType Is GetType(JArray) Then
                For Each e As JToken In screens
                    If e("id")?.Value(Of String) = scr Then Return e
                    Dim ret As JToken = locateScreen(e, scr)
                    If Not ret Is Nothing Then Return ret
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Does nothing when parent has no "screens". Expects every id to resolve in baseProject;
        ''' this is not checked before tmp is dereferenced.
        ''' </summary>
        Public Shared Sub populateSubScreens(ByVal baseProject As JToken, ByVal parent As JToken)
            Dim screens As JToken = parent("screens")
            If screens Is Nothing Then Return
            For Each e As JToken In screens
                Dim tmp As JToken = locateScreen(baseProject, e("id")?.Value(Of String))
                e("config") = tmp("config").DeepClone
                e("title") = tmp("title")
                e("published") = tmp("published")
                e("urlAlias") = tmp("urlAlias")
                e("secgroups") = tmp("secgroups").DeepClone
                e("config") = tmp("config").DeepClone
                e("connectors") = tmp("connectors").DeepClone
                e("items") = tmp("items").DeepClone
                ' Recursing on e after its fields are filled lets screens nested under e be filled
                ' as well, each looked up again across the whole base project.
                populateSubScreens(baseProject, e)
            Next
        End Sub

        Public Shared Function populateScreens(ByVal baseConfig As JToken, ByVal lightConfig As JToken) As JToken
            Dim projects As JToken = lightConfig("projects")
            If Not projects Is Nothing AndAlso projects.GetType Is GetType(JArray) Then
                For Each e As JToken In projects
                    populateSubScreens(locateProject(baseConfig, e("id")?.Value(Of String)), e)
                Next
                ' The same lightConfig object is returned after being updated; Nothing comes back
                ' only when it has no "projects" array.
                Return lightConfig
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function GetStringValue(ByVal parent As JToken, ByVal key As String) As String
            Try
                Dim re As JToken = parent(key)
                If Not re Is Nothing Then
                    ' A string value comes back as its plain text, while an object or array comes
                    ' back as JSON text.
                    Return re.ToString
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Shared Function GetIntValue(ByVal parent As JToken, ByVal key As String) As Integer
            Try
                Dim re As JToken = parent(key)
                If Not re Is Nothing Then
                    Return re.Value(Of Integer)
                End If
            Catch ex As Exception
            End Try
            ' Integer.MinValue is the sentinel for a missing key, a Nothing parent or a value that
            ' won't convert to Integer, so a stored Integer.MinValue can't be told apart from
            ' these.
            Return Integer.MinValue
        End Function

        Public Shared Function GetArrayValue(ByVal parent As JArray, ByVal key As String) As JArray
            Try
                ' key must be an integer index in text form; a non-numeric key, an index out of
                ' range or an element that isn't a JArray throws, is caught and gives Nothing.
                Dim re As JArray = parent(CInt(key))
                If Not re Is Nothing Then
                    Return re
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' RandomNumberGenerator.GetInt32(m) is always 0..35 for the 36-character ALPHA. A len of
        ''' zero or less gives "".
        ''' </summary>
        Public Shared Function GetRndStr(ByVal len As Integer) As String
            Randomize()
            Dim m As Integer = ALPHA.Length
            Dim re As String = ""
            For i = 1 To len
                Dim l As Integer = RandomNumberGenerator.GetInt32(m)
                re = re + ALPHA.Chars(l)
            Next
            Return re
        End Function

        Public Shared Function GetObjId() As String
            ' Eight characters from 36 give 36^8, about 2.8 trillion, possible ids.
            Return GetRndStr(8)
        End Function

    End Class


End Namespace
