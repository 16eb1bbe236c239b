' Checks that BaseClass.GetPropValue finds a ClassProperty's value by exact, case-sensitive
' PropName, so "port" misses "Port". It also checks that an unknown name or a Nothing list gives
' Nothing.
Imports Xunit

Public Class BaseClassTests
    ' The engine reads each driver setting with BaseClass.GetPropValue(DriverConfig, "Name").
    <Fact>
    Public Sub GetPropValue_FindsByNameAndGivesNothingOtherwise()
        Dim props As New List(Of BrateRa.ClassProperty) From {
            New BrateRa.ClassProperty With {.PropName = "IPAddress", .PropValue = "127.0.0.1"},
            New BrateRa.ClassProperty With {.PropName = "Port", .PropValue = 502}}
        Assert.Equal(Of Object)(502, BrateRa.BaseClass.GetPropValue(props, "Port"))
        Assert.Equal(Of Object)("127.0.0.1", BrateRa.BaseClass.GetPropValue(props, "IPAddress"))
        Assert.Null(BrateRa.BaseClass.GetPropValue(props, "port"))
        Assert.Null(BrateRa.BaseClass.GetPropValue(Nothing, "Port"))
    End Sub
End Class
