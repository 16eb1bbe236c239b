' Stands in for Bestcode.MathParser, the expression parser behind calculated tags and alarm-text calculations
' (ClassParameter) and the calculation function list of the web configuration (ConfigAppController): the members
' the engine calls, evaluated by NCalc in Double. Variable names are not case-sensitive, "^" is the power operator, and
' AVG, MOVSUM, MOVMIN and MOVMAX return their first argument, the variable into which the engine itself writes
' the average or moving value over the time frame given as the second argument.
Imports System.Globalization
Imports NCalc

Namespace Bestcode.MathParser

    Public Class MathParser

        Private Shared ReadOnly WindowFunctions As String() = {"AVG", "MOVSUM", "MOVMIN", "MOVMAX"}
        Private Shared ReadOnly BuiltInFunctions As String() = {"Abs", "Acos", "Asin", "Atan", "Atan2", "Ceiling", "Cos", "Exp", "Floor",
            "IEEERemainder", "Ln", "Log", "Log10", "Max", "Min", "Pow", "Round", "Sign", "Sin", "Sqrt", "Tan", "Truncate", "if", "ifs", "in"}

        Private ReadOnly m_Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private m_Expression As String = ""
        Private m_Parsed As NCalc.Expression
        Private m_Value As Object

        ''' <summary>Kept for the callers; the parsed expression is always kept until Expression changes.</summary>
        Public Property OptimizationOn As Boolean

        Public Property Expression As String
            Get
                Return m_Expression
            End Get
            Set(value As String)
                m_Expression = value
                m_Parsed = Nothing
            End Set
        End Property

        Public Sub CreateVar(name As String, value As Object, unit As Object)
            SetVariable(name, value, unit)
        End Sub

        ''' <summary>A string stays text; any other value is held as a Double.</summary>
        Public Sub SetVariable(name As String, value As Object, unit As Object)
            If TypeOf value Is String Then
                m_Vars(name) = value
            Else
                m_Vars(name) = CDbl(value)
            End If
        End Sub

        Public Sub DeleteAllVars()
            m_Vars.Clear()
        End Sub

        ''' <summary>Evaluates Expression with the current variables; throws on a syntax error or an unknown variable.</summary>
        Public Sub Evaluate()
            If m_Parsed Is Nothing Then
                Dim parsed As New NCalc.Expression(ToNCalc(m_Expression), ExpressionOptions.IgnoreCaseAtBuiltInFunctions)
                parsed.CultureInfo = CultureInfo.InvariantCulture
                AddHandler parsed.EvaluateParameter, Sub(name, args)
                                                         Dim v As Object = Nothing
                                                         If m_Vars.TryGetValue(name, v) Then args.Result = v
                                                     End Sub
                For Each f In WindowFunctions
                    parsed.Functions(f) = Function(data) data.Evaluate(0)
                Next
                m_Parsed = parsed
            End If
            m_Value = m_Parsed.Evaluate()
        End Sub

        Public ReadOnly Property ValueAsDouble As Double
            Get
                Return Convert.ToDouble(m_Value)
            End Get
        End Property

        Public ReadOnly Property ValueAsString As String
            Get
                Return Convert.ToString(m_Value)
            End Get
        End Property

        Public Function GetFunctions() As String()
            Return BuiltInFunctions.Concat(WindowFunctions).ToArray()
        End Function

        ''' <summary>
        ''' Outside quoted text, "^" becomes NCalc's power operator "**", and a whole-number literal gets
        ''' ".0", so that the arithmetic is in Double, as with variables, and does not wrap at Int32.
        ''' </summary>
        Private Shared Function ToNCalc(expr As String) As String
            Dim sb As New Text.StringBuilder
            Dim quote As Char = Nothing
            Dim prev As Char = " "c
            Dim i As Integer = 0
            expr = If(expr, "")
            Do While i < expr.Length
                Dim c As Char = expr(i)
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = """"c OrElse c = "'"c Then
                    quote = c
                ElseIf c = "^"c Then
                    sb.Append("**")
                    prev = c
                    i += 1
                    Continue Do
                ElseIf Char.IsDigit(c) AndAlso Not (Char.IsLetterOrDigit(prev) OrElse prev = "_"c OrElse prev = "."c) Then
                    Dim start As Integer = i
                    Do While i < expr.Length AndAlso Char.IsDigit(expr(i))
                        i += 1
                    Loop
                    sb.Append(expr, start, i - start)
                    If i >= expr.Length OrElse Not (expr(i) = "."c OrElse expr(i) = "e"c OrElse expr(i) = "E"c) Then sb.Append(".0")
                    prev = expr(i - 1)
                    Continue Do
                End If
                sb.Append(c)
                prev = c
                i += 1
            Loop
            Return sb.ToString()
        End Function

    End Class

End Namespace
