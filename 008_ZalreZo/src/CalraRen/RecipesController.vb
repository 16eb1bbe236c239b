' Maps the recipe routes for create, update, delete, read, connection test and table verification
' onto RecipesControllerCore. Each call passes the optional networknode and ldc query values
' through unchanged. Every route with a {name} segment runs that segment through RouteValue first,
' and the core receives that result. Both GET routes share GetGroupProperties and differ only in
' its flag and name: True with an empty name for all recipes, False with the route name for one.
Imports Google.Protobuf
Imports Google.Protobuf.Reflection
Imports Microsoft.AspNetCore.Mvc
Imports Newtonsoft.Json.Linq

Namespace CalraRen
Public Class RecipesController
    Inherits RESTControllerBase

    '--Set new recipe
    <HttpPost()>
    <Route("recipes")>
    Public Function CreateGroups(<FromBody> groups As List(Of Messages.Recipes), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The posted list lets several recipes be created in one request; the per-recipe work is
        ' done by the core.
        Return RecipesControllerCore.CreateGroups(session, groups, networknode, ldc)
    End Function

    '--Set new recipe
    <HttpPost()>
    <Route("recipes/{name}")>
    Public Function CreateGroup(name As String, <FromBody> group As Messages.Recipes, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The core sees RouteValue's result, not the raw segment; every named route applies the
        ' same call, so create, update, delete and get resolve a name identically.
        name = RouteValue(name)
        Return RecipesControllerCore.CreateGroup(session, name, group, networknode, ldc)
    End Function

    '--Update existing recipe
    <HttpPut()>
    <Route("recipes")>
    Public Function UpdateGroups(<FromBody> groups As List(Of Messages.Recipes), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The bulk update mirrors bulk create, but on PUT and through UpdateGroups.
        Return RecipesControllerCore.UpdateGroups(session, groups, networknode, ldc)
    End Function

    '--Update existing recipe
    <HttpPut()>
    <Route("recipes/{name}")>
    Public Function UpdateGroup(name As String, <FromBody> group As Messages.Recipes, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' The name comes from the route, not from the body, and is passed separately alongside the
        ' posted recipe.
        Return RecipesControllerCore.UpdateGroup(session, name, group, networknode, ldc)
    End Function

    '--Delete recipe
    <HttpDelete()>
    <Route("recipes/{name}")>
    Public Function DeleteGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' Deletion needs only the converted name and the target node and LDC; no body is read.
        Return RecipesControllerCore.DeleteGroup(session, name, networknode, ldc)
    End Function

    '--Get properties for a particular recipe
    <HttpGet()>
    <Route("recipes/{name}")>
    Public Function GetGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' Unlike the other routes, this passes the session's username and encrypted password
        ' rather than the session object; the flag False with a name selects a single recipe.
        Return RecipesControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
    End Function

    '--Tests connection to the recipe's database
    <HttpPost()>
    <Route("recipes/{name}/testconnection")>
    Public Function TestConnection(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' This is a POST with no body; the recipe is identified only by its route name.
        Return RecipesControllerCore.TestConnection(session, name, networknode, ldc)
    End Function

    '--Verifies if a table with the same name as the recipe exists and is properly formed
    <HttpPost()>
    <Route("recipes/{name}/verifytable")>
    Public Function VerifyTable(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' Like the connection test, this checks the recipe named in the route and takes no body.
        Return RecipesControllerCore.VerifyTable(session, name, networknode, ldc)
    End Function

    '--Get properties for the Recipes
    <HttpGet()>
    <Route("recipes")>
    Public Function GetGroups(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The flag True with an empty name asks GetGroupProperties for every recipe instead of
        ' one.
        Return RecipesControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
    End Function

End Class
End Namespace
