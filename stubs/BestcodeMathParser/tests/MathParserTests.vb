Imports Xunit

Public Class MathParserTests

    ''' <summary>
    ''' As ClassParameter sets up a calculation: variables created under upper-cased names, the
    ''' expression in the case it was written, "^" for power, an AVG term whose first argument the
    ''' engine fills with the average; then new source values and a second evaluation.
    ''' </summary>
    <Fact>
    Public Sub EvaluatesACalculationWithTagVariables()
        Dim parser As New Bestcode.MathParser.MathParser
        parser.DeleteAllVars()
        parser.CreateVar("TANK1_LEVEL", 0, Nothing)
        parser.CreateVar("FLOW_AVGCALCVAR0", 0, Nothing)
        parser.Expression = "Tank1_Level ^ 2 + AVG(Flow_avgCalcVar0,60) / 4"
        parser.OptimizationOn = True

        parser.SetVariable("TANK1_LEVEL", 3.0, Nothing)
        parser.SetVariable("FLOW_AVGCALCVAR0", 10.0, Nothing)
        parser.Evaluate()
        Assert.Equal(11.5, parser.ValueAsDouble)

        parser.SetVariable("TANK1_LEVEL", 1, Nothing)
        parser.Evaluate()
        Assert.Equal(3.5, parser.ValueAsDouble)

        parser.Expression = "Round(60 * 60 * 24 * 365 * 1000 * Tank1_Level / 7, 2)"
        parser.Evaluate()
        Assert.Equal(4505142857.14, parser.ValueAsDouble)

        parser.Expression = "if(Tank1_Level > 0, ""Running"", ""Stopped"")"
        parser.Evaluate()
        Assert.Equal("Running", parser.ValueAsString)
    End Sub

End Class
