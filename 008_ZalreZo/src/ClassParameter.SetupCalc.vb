' Turns a parameter's calculation text into an expression and a set of variables for a math
' parser. The flag passed to SetupCalc picks either the main calculation or the alarm-text
' calculation. One left-to-right character scan copies text outside square brackets into the
' expression and treats each top-level bracketed span as a source tag reference, whose cleaned
' name becomes a parser variable. For the main calculation, small state machines also recognise
' AVG and MOVSUM/MOVMIN/MOVMAX calls and record each tag with its trailing number. The scan fills
' parallel lists that are merged, under a lock, into a source-tag dictionary with one entry per
' distinct tag. The parser is then cleared, given one variable per distinct name and assigned the
' expression, after parent-group placeholders are resolved from m_FullTagPath.
Imports System.Runtime.Serialization

Partial Friend Class ClassParameter
    Implements ISerializable

    ''' <summary>
    ''' Rebuilds parser state for one of two calculations. True selects SetAlarmTextCalculation,
    ''' m_SetAlarmTextParser and colSetAlarmTextCalcSourceTags. False selects m_Calculation,
    ''' m_Parser and colCalcSourceTags, plus the average and moving-function tables. Variable names
    ''' and parent-group substitutions come from the calculation text and m_FullTagPath as they
    ''' stand during the call, so later changes to either are not reflected until it runs again.
    ''' </summary>
    Private Sub SetupCalc(ByVal localSetAlarmText As Boolean)

        ' Each mode only proceeds when the parameter is configured for it. Otherwise the method
        ' returns before touching any parser, list or dictionary.
        If localSetAlarmText Then
            If Me.SetAlarmText <> SetAlarmTextTypes.Calculation Then Exit Sub
        Else
            If m_ParameterSource <> ParameterSourceType.Calc Then Exit Sub
        End If

        ' The outer handler covers the setup before the inner Try and anything thrown from inside
        ' the inner handler itself. It only logs, and only when m_LogErrors is set.
        Try

            ' Parallel lists, appended once per closed top-level bracket. Index i of every list
            ' describes the same reference, so they must always be appended together and in the
            ' same order. A tag referenced twice appears twice here.
            Dim tmp_SourceTags As New List(Of Object)
            Dim tmp_AVGTags As New List(Of Object)
            Dim tmp_MOVSUMCalcTags As New List(Of Object)
            Dim tmp_MOVSUMTags As New List(Of Object)
            Dim tmp_MOVMINTags As New List(Of Object)
            Dim tmp_MOVMAXTags As New List(Of Object)
            ' Holds upper-cased parser variable names, one per reference. Duplicates are kept here
            ' and filtered only when the variables are created.
            Dim tmp_VARNAMES As New List(Of Object)

            ' The dictionaries are created on first use but not cleared here. Clearing happens
            ' later under a lock, so an early exit below leaves their previous contents in place.
            If localSetAlarmText Then
                If colSetAlarmTextCalcSourceTags Is Nothing Then
                    colSetAlarmTextCalcSourceTags = New Dictionary(Of String, Object)
                End If
            Else
                If colCalcSourceTags Is Nothing Then
                    colCalcSourceTags = New Dictionary(Of String, Object)
                End If
            End If

            Try

                ' CalcExpression receives the finished parser text. For the reference currently
                ' being closed, VarName holds its cleaned variable name and tmpTagName its raw tag
                ' text.
                Dim CalcExpression As String
                Dim CalcString As String
                Dim VarName As String
                Dim tmpTagName As String
                ' Per-reference flags, set when a closing bracket ends a tag and copied into the
                ' parallel lists. They are reset straight after, and reused later as loop
                ' variables when the lists are read back.
                Dim tmpIsAVGCalc As Boolean
                Dim tmpIsMOVSUMCalc As Boolean
                Dim tmpIsMOVSUM As Boolean
                Dim tmpIsMOVMIN As Boolean
                Dim tmpIsMOVMAX As Boolean
                ' Running indexes for AVG and moving-function entries. They advance only when a
                ' whole call ends at its closing parenthesis. So the suffix appended at the tag's
                ' closing bracket, which uses the current count, carries the same number that the
                ' entry stores.
                Dim tmpAVGCalcCount As Integer
                Dim tmpMOVSUMCalcCount As Integer

                ' Each mode keeps its own parser instance, created lazily and reused on later
                ' calls. Its old variables are removed further down, just before the new ones are
                ' created.
                If localSetAlarmText Then
                    If m_SetAlarmTextParser Is Nothing Then
                        m_SetAlarmTextParser = New Bestcode.MathParser.MathParser
                    End If
                Else
                    If m_Parser Is Nothing Then
                        m_Parser = New Bestcode.MathParser.MathParser
                    End If
                End If

                If localSetAlarmText Then
                    CalcString = SetAlarmTextCalculation
                Else
                    CalcString = m_Calculation
                End If

                ' Empty text is handled differently per mode. The alarm-text calculation simply
                ' stops. The main calculation, and only while OASRuntime.m_InRuntime is set, marks
                ' quality bad, notifies clients and pushes a Nothing value stamped with the
                ' current time.
                If CalcString = "" Then

                    If localSetAlarmText = True Then
                        Exit Sub
                    Else

                        If OASRuntime.m_InRuntime = True Then
                            m_ActualQuality = False
                            m_OPCQuality = Global.OPCQuality.Bad
                            localQualityClientUpdate()
                            Dim TimeStamp As Date
                            ' As with every timestamp taken in this method, the clock follows
                            ' TimeStampIsUTC.
                            If TimeStampIsUTC = True Then
                                TimeStamp = Date.UtcNow
                            Else
                                TimeStamp = Date.Now
                            End If
                            UpdateValue(Nothing, TimeStamp, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If

                        ' Returning here skips the rebuild entirely, so the previous expression,
                        ' parser variables and source-tag entries remain as they were.
                        Exit Sub
                    End If

                End If

                ' CalcVAR_AVGVarName accumulates the whole output expression: text outside
                ' brackets plus cleaned tag names and their suffixes. CalcVAR_AllVars holds only
                ' the current variable name. CalcVAR_ParserVars holds the raw text between the
                ' outer brackets.
                Dim CalcVAR_AVGVarName As New Text.StringBuilder
                Dim CalcVAR_ParserVars As New Text.StringBuilder
                Dim CalcVAR_AllVars As New Text.StringBuilder
                ' Holds the nesting depth of square brackets outside string literals. Zero means
                ' the scan is in expression text; above zero means it is inside a tag reference.
                Dim ArrayBracketCount As Integer = 0
                ' These lists exist only when the matching feature is enabled for the main
                ' calculation. The recognisers that add to them run under the same conditions.
                Dim AVGTagsList As List(Of Object) = Nothing
                Dim MOVSUMTagsList As List(Of Object) = Nothing
                ' The alarm-text calculation skips the recognisers as well. AVG or MOV text there
                ' stays plain expression text, and its bracketed tags get plain variables with no
                ' suffix.
                If localSetAlarmText Then
                    'No averages or moving sums for SetAlarmText calculations
                Else
                    If IsAVGCalc = True Then
                        AVGTagsList = New List(Of Object)
                    End If
                    If IsMOVSUMCalc = True Then
                        MOVSUMTagsList = New List(Of Object)
                    End If
                End If

                ' Each character is first checked by the string toggle, then handled by either the
                ' expression-side branch or the reference-side branch, depending on the bracket
                ' depth.
                Dim CArray() As Char = CalcString.ToCharArray()
                ' AVG recogniser state: 1 to 3 after A, V and G; 4 after '('; 5 after '[' while
                ' inside the tag; 6 after the tag's closing bracket; 7 after ',' while the number
                ' is collected up to ')'. Spaces are skipped between G and '(', between '(' and
                ' '[', and between the bracket and ','.
                Dim AVGState As Integer = 0
                ' Moving-function recogniser state: 1 and 2 after M and O; 3 after V; 4 to 6
                ' through the three letters of SUM, MIN or MAX; 7 after '('; 8 inside the tag; 9
                ' after its closing bracket; 10 after ',' while the number is collected.
                Dim MOVSUMState As Integer = 0
                Dim letterAvalue As Boolean = False
                Dim letterSvalue As Boolean = False
                Dim letterIvalue As Boolean = False
                Dim letterNvalue As Boolean = False
                Dim letterXvalue As Boolean = False
                Dim letterMvalue As Boolean = False
                Dim AVGTagName As String = ""
                Dim MOVSUMTagName As String = ""
                ' The two recognisers use separate buffers so both can run over the same
                ' characters without disturbing each other.
                Dim tmpBuffer As New Text.StringBuilder
                Dim tmpMOVSUMBuffer As New Text.StringBuilder
                ' True while inside a double-quoted literal. Brackets and function names there are
                ' ignored, but the characters are still copied. The toggle runs before the other
                ' checks, so the opening quote itself is already treated as inside the string.
                Dim IsString As Boolean = False
                For i As Integer = 0 To CArray.GetLength(0) - 1
                    ' Each flag means the current character has already moved its machine in this
                    ' iteration, so later state blocks skip it. Without them one character could
                    ' advance several states at once; for example, an 'A' taking state 0 to 1
                    ' would then be tested as the V expected in state 1.
                    Dim AVGGoBackToZero As Boolean = False
                    Dim MOVSUMGoBackToZero As Boolean = False

                    If CArray(i) = """" Then
                        IsString = Not IsString
                    End If

                    ' Outside any tag reference, the recognisers run, for the main calculation and
                    ' outside strings only. The character then goes to the expression, except an
                    ' unquoted '[', which opens a reference.
                    If ArrayBracketCount = 0 Then

                        If localSetAlarmText = False Then

                            If IsString = False Then

                                If Me.IsAVGCalc = True Then
                                    If AVGState = 0 Then
                                        ' Any A restarts matching and discards a partial number
                                        ' and tag name. A mismatch in states 1 to 4 returns to 0,
                                        ' and that same character is not re-examined as a new A.
                                        If CArray(i) = "A" Or CArray(i) = "a" Then
                                            AVGTagName = ""
                                            tmpBuffer.Remove(0, tmpBuffer.Length)
                                            AVGState = 1
                                            AVGGoBackToZero = True
                                        End If
                                    End If
                                    If AVGState = 1 And AVGGoBackToZero = False Then
                                        If CArray(i) = "V" Or CArray(i) = "v" Then
                                            AVGState = 2
                                            AVGGoBackToZero = True
                                        Else
                                            AVGState = 0
                                            AVGGoBackToZero = True
                                        End If
                                    End If
                                    If AVGState = 2 And AVGGoBackToZero = False Then
                                        If CArray(i) = "G" Or CArray(i) = "g" Then
                                            AVGState = 3
                                            AVGGoBackToZero = True
                                        Else
                                            AVGState = 0
                                            AVGGoBackToZero = True
                                        End If
                                    End If
                                    ' The space branches leave the state unchanged, so 'AVG (
                                    ' [Tag]' still matches.
                                    If AVGState = 3 And AVGGoBackToZero = False Then
                                        If CArray(i) = "(" Then
                                            AVGState = 4
                                            AVGGoBackToZero = True
                                        ElseIf CArray(i) = " " Then
                                        Else
                                            AVGState = 0
                                            AVGGoBackToZero = True
                                        End If
                                    End If
                                    If AVGState = 4 And AVGGoBackToZero = False Then
                                        ' The same '[' that sets state 5 also increments
                                        ' ArrayBracketCount below. The closing-bracket handler
                                        ' moves 5 to 6 once the tag name is known.
                                        If CArray(i) = "[" Then
                                            AVGState = 5
                                            AVGGoBackToZero = True
                                        ElseIf CArray(i) = " " Then
                                        Else
                                            AVGState = 0
                                            AVGGoBackToZero = True
                                        End If
                                    End If
                                    ' State 5 has no block here because it only exists inside
                                    ' brackets, where this code does not run.
                                    If AVGState = 6 And AVGGoBackToZero = False Then
                                        If CArray(i) = "," Then
                                            AVGState = 7
                                            AVGGoBackToZero = True
                                        ElseIf CArray(i) = " " Then
                                        Else
                                            AVGState = 0
                                            AVGGoBackToZero = True
                                        End If
                                    End If
                                    ' After the comma, characters accepted by CheckIfLong, and
                                    ' '.', build the number text; a '[' abandons the call. A ')'
                                    ' completes the entry only when something was buffered,
                                    ' otherwise the state stays at 7.
                                    If AVGState = 7 And AVGGoBackToZero = False Then
                                        If CArray(i) = "[" Then
                                            tmpBuffer.Remove(0, tmpBuffer.Length)
                                            AVGState = 0
                                            AVGGoBackToZero = True
                                        End If
                                        If CheckIfLong(CArray(i)) Then
                                            tmpBuffer.Append(CleanTagChar(CArray(i)))
                                        ElseIf CArray(i) = "." Then
                                            tmpBuffer.Append(CleanTagChar(CArray(i)))
                                        End If
                                        ' This check runs even when the '[' test above just reset
                                        ' the state. The buffer was emptied at that point, so no
                                        ' entry is added.
                                        If CArray(i) = ")"c AndAlso tmpBuffer.Length > 0 Then
                                            ' LCID 1033 is en-US, so '.' is read as the decimal
                                            ' separator rather than the current culture's; a
                                            ' buffer of "2.5" becomes 2.5. Text such as "1.2.3"
                                            ' fails to convert and is caught by the inner handler,
                                            ' which ends the setup before either parser is
                                            ' touched.
                                            Dim USCulture As IFormatProvider = New Globalization.CultureInfo(1033, True)
                                            Dim SecondValue As Double = Convert.ToDouble(tmpBuffer.ToString, USCulture)
                                            AVGTagsList.Add(New ClassTagAndTimeFrame(AVGTagName, SecondValue, tmpAVGCalcCount))
                                            tmpAVGCalcCount = tmpAVGCalcCount + 1
                                            tmpBuffer.Remove(0, tmpBuffer.Length)
                                            AVGState = 0
                                        End If
                                    End If
                                End If

                                ' The moving-function recogniser shares M-O-V, then branches.
                                ' Which of SUM, MIN and MAX are accepted depends on the IsMOVSUM,
                                ' IsMOVMIN and IsMOVMAX properties.
                                If Me.IsMOVSUMCalc = True Then
                                    If MOVSUMState = 0 Then
                                        ' Any M at state 0 restarts a match and clears the partial
                                        ' number text and tag name.
                                        If CArray(i) = "M" Or CArray(i) = "m" Then
                                            MOVSUMTagName = ""
                                            tmpMOVSUMBuffer.Remove(0, tmpMOVSUMBuffer.Length)
                                            MOVSUMState = 1
                                            MOVSUMGoBackToZero = True
                                        End If
                                    End If
                                    ' Mismatches before the function letters clear all six letter
                                    ' flags along with the state.
                                    If MOVSUMState = 1 And MOVSUMGoBackToZero = False Then
                                        If CArray(i) = "O" Or CArray(i) = "o" Then
                                            MOVSUMState = 2
                                            MOVSUMGoBackToZero = True
                                        Else
                                            MOVSUMState = 0
                                            letterAvalue = False
                                            letterIvalue = False
                                            letterSvalue = False
                                            letterNvalue = False
                                            letterXvalue = False
                                            letterMvalue = False
                                            MOVSUMGoBackToZero = True
                                        End If
                                    End If
                                    If MOVSUMState = 2 And MOVSUMGoBackToZero = False Then
                                        If CArray(i) = "V" Or CArray(i) = "v" Then
                                            MOVSUMState = 3
                                            MOVSUMGoBackToZero = True
                                        Else
                                            MOVSUMState = 0
                                            letterAvalue = False
                                            letterIvalue = False
                                            letterSvalue = False
                                            letterNvalue = False
                                            letterXvalue = False
                                            letterMvalue = False
                                            MOVSUMGoBackToZero = True
                                        End If
                                    End If
                                    ' When several functions are enabled, their blocks run in turn
                                    ' on the same character. A block that does not own the letter
                                    ' leaves the state alone, so a later block can advance it. For
                                    ' example, with IsMOVSUM and IsMOVMAX on, the SUM block leaves
                                    ' 'MOVMAX' at state 3 on M, and the MAX block then moves it to
                                    ' 4.
                                    If IsMOVSUM = True Then
                                        If MOVSUMState = 3 And MOVSUMGoBackToZero = False Then
                                            If CArray(i) = "S" Or CArray(i) = "s" Then
                                                MOVSUMState = 4
                                                letterAvalue = True
                                                MOVSUMGoBackToZero = True
                                            ElseIf CArray(i) = "M" Or CArray(i) = "m" Then
                                                'don't reset to zero, stay the same
                                                'could be regular MOVMAX or MOVMIN calc
                                            Else
                                                MOVSUMState = 0
                                                letterAvalue = False
                                                letterIvalue = False
                                                letterSvalue = False
                                                letterNvalue = False
                                                letterXvalue = False
                                                letterMvalue = False
                                                MOVSUMGoBackToZero = True
                                            End If
                                        End If
                                        ' At 4 the SUM path needs U.
                                        If MOVSUMState = 4 And MOVSUMGoBackToZero = False Then
                                            If CArray(i) = "U" Or CArray(i) = "u" Then
                                                MOVSUMState = 5
                                                MOVSUMGoBackToZero = True
                                            Else
                                                If (CArray(i) = "A" Or CArray(i) = "a" Or CArray(i) = "I" Or CArray(i) = "i") And letterAvalue = False Then
                                                    'don't reset to zero, stay the same
                                                    'could be regular MOVMAX or MOVMIN calc
                                                Else
                                                    MOVSUMState = 0
                                                    letterAvalue = False
                                                    letterIvalue = False
                                                    letterSvalue = False
                                                    letterNvalue = False
                                                    letterXvalue = False
                                                    letterMvalue = False
                                                    MOVSUMGoBackToZero = True
                                                End If
                                            End If
                                        End If
                                        ' At 5 the SUM path needs M. X or N wait for the MAX or
                                        ' MIN blocks only while no S was taken.
                                        If MOVSUMState = 5 And MOVSUMGoBackToZero = False Then
                                            If CArray(i) = "M" Or CArray(i) = "m" Then
                                                MOVSUMState = 6
                                                MOVSUMGoBackToZero = True
                                                ' letterNvalue marks a completed MOVSUM and later
                                                ' selects the '_movsumCalcVar' suffix.
                                                letterNvalue = True
                                            Else
                                                If (CArray(i) = "X" Or CArray(i) = "x" Or CArray(i) = "N" Or CArray(i) = "n") And letterAvalue = False Then
                                                    'don't reset to zero, stay the same
                                                    'could be regular MOVMAX or MOVMIN calc
                                                Else
                                                    MOVSUMState = 0
                                                    letterAvalue = False
                                                    letterIvalue = False
                                                    letterSvalue = False
                                                    letterNvalue = False
                                                    letterXvalue = False
                                                    letterMvalue = False
                                                    MOVSUMGoBackToZero = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    If IsMOVMIN = True Then
                                        ' At state 3 this block takes M and lets S wait for the
                                        ' SUM block. If the SUM block already kept the state at 3
                                        ' on this M, this block is what advances it.
                                        If MOVSUMState = 3 And MOVSUMGoBackToZero = False Then
                                            If CArray(i) = "M" Or CArray(i) = "m" Then
                                                MOVSUMState = 4
                                                MOVSUMGoBackToZero = True
                                            ElseIf CArray(i) = "S" Or CArray(i) = "s" Then
                                                'don't reset to zero, stay the same
                                                'could be regular MOVSUM calc
                                            Else
                                                MOVSUMState = 0
                                                letterAvalue = False
                                                letterIvalue = False
                                                letterSvalue = False
                                                letterNvalue = False
                                                letterXvalue = False
                                                letterMvalue = False
                                                MOVSUMGoBackToZero = True
                                            End If
                                        End If
                                        If MOVSUMState = 4 And MOVSUMGoBackToZero = False Then
                                            If CArray(i) = "I" Or CArray(i) = "i" Then
                                                letterIvalue = True
                                                MOVSUMState = 5
                                                MOVSUMGoBackToZero = True
                                            Else
                                                ' U or A are left in place for the SUM or MAX
                                                ' blocks, which run on the same character.
                                                If CArray(i) = "U" Or CArray(i) = "u" Or CArray(i) = "A" Or CArray(i) = "a" Then
                                                    'don't reset to zero, stay the same
                                                    'could be regular MOVSUM or MOVMAX calc
                                                Else
                                                    MOVSUMState = 0
                                                    letterAvalue = False
                                                    letterIvalue = False
                                                    letterSvalue = False
                                                    letterNvalue = False
                                                    letterXvalue = False
                                                    letterMvalue = False
                                                    MOVSUMGoBackToZero = True
                                                End If
                                            End If
                                        End If
                                        If MOVSUMState = 5 And MOVSUMGoBackToZero = False Then
                                            If CArray(i) = "N" Or CArray(i) = "n" Then
                                                MOVSUMState = 6
                                                letterMvalue = True
                                                MOVSUMGoBackToZero = True
                                            Else
                                                If (CArray(i) = "M" Or CArray(i) = "m" Or CArray(i) = "X" Or CArray(i) = "x") And letterIvalue = False Then
                                                    'don't reset to zero, stay the same
                                                    'could be regular MOVSUM or MOVMAX calc
                                                Else
                                                    MOVSUMState = 0
                                                    letterAvalue = False
                                                    letterIvalue = False
                                                    letterSvalue = False
                                                    letterNvalue = False
                                                    letterXvalue = False
                                                    letterMvalue = False
                                                    MOVSUMGoBackToZero = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' The MAX path sets letterSvalue at A and letterXvalue at X.
                                    ' letterXvalue selects '_movmaxCalcVar' and MOVTypes.Max.
                                    If IsMOVMAX = True Then
                                        ' If MIN is also enabled, its block has already moved the
                                        ' M to 4 and marked the character handled. This block then
                                        ' only acts from state 4 on.
                                        If MOVSUMState = 3 And MOVSUMGoBackToZero = False Then
                                            If CArray(i) = "M" Or CArray(i) = "m" Then
                                                MOVSUMState = 4
                                                MOVSUMGoBackToZero = True
                                            ElseIf CArray(i) = "S" Or CArray(i) = "s" Then
                                                'don't reset to zero, stay the same
                                                'could be regular MOVSUM calc
                                            Else
                                                MOVSUMState = 0
                                                letterAvalue = False
                                                letterIvalue = False
                                                letterSvalue = False
                                                letterNvalue = False
                                                letterXvalue = False
                                                letterMvalue = False
                                                MOVSUMGoBackToZero = True
                                            End If
                                        End If
                                        If MOVSUMState = 4 And MOVSUMGoBackToZero = False Then
                                            If CArray(i) = "A" Or CArray(i) = "a" Then
                                                letterSvalue = True
                                                MOVSUMState = 5
                                                MOVSUMGoBackToZero = True
                                            Else
                                                If CArray(i) = "I" Or CArray(i) = "i" Or CArray(i) = "U" Or CArray(i) = "u" Then
                                                    'don't reset to zero, stay the same
                                                    'could be regular MOVMIN or MOVSUM calc
                                                Else
                                                    MOVSUMState = 0
                                                    letterAvalue = False
                                                    letterIvalue = False
                                                    letterSvalue = False
                                                    letterNvalue = False
                                                    letterXvalue = False
                                                    letterMvalue = False
                                                    MOVSUMGoBackToZero = True
                                                End If
                                            End If
                                        End If
                                        ' X completes MOVMAX. M or N wait for the other blocks
                                        ' only while the A of MAX was not taken.
                                        If MOVSUMState = 5 And MOVSUMGoBackToZero = False Then
                                            If CArray(i) = "X" Or CArray(i) = "x" Then
                                                MOVSUMState = 6
                                                letterXvalue = True
                                                MOVSUMGoBackToZero = True
                                            Else
                                                If (CArray(i) = "M" Or CArray(i) = "m" Or CArray(i) = "N" Or CArray(i) = "n") And letterSvalue = False Then
                                                    'don't reset to zero, stay the same
                                                    'could be regular MOVSUM or MOVMIN calc
                                                Else
                                                    MOVSUMState = 0
                                                    letterAvalue = False
                                                    letterIvalue = False
                                                    letterSvalue = False
                                                    letterNvalue = False
                                                    letterXvalue = False
                                                    letterMvalue = False
                                                    MOVSUMGoBackToZero = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' From 6 on, the three functions share one path: optional
                                    ' spaces, '(', optional spaces, '['.
                                    If MOVSUMState = 6 And MOVSUMGoBackToZero = False Then
                                        If CArray(i) = "(" Then
                                            MOVSUMState = 7
                                            MOVSUMGoBackToZero = True
                                        ElseIf CArray(i) = " " Then
                                            'don't reset to zero, stay the same
                                            'may be bracket on next letter
                                        Else
                                            MOVSUMState = 0
                                            letterAvalue = False
                                            letterIvalue = False
                                            letterSvalue = False
                                            letterNvalue = False
                                            letterXvalue = False
                                            letterMvalue = False
                                            MOVSUMGoBackToZero = True
                                        End If
                                    End If
                                    ' As with AVG, the '[' that sets 8 also increments
                                    ' ArrayBracketCount. The closing-bracket handler saves
                                    ' MOVSUMTagName and moves 8 to 9.
                                    If MOVSUMState = 7 And MOVSUMGoBackToZero = False Then
                                        If CArray(i) = "[" Then
                                            MOVSUMState = 8
                                            MOVSUMGoBackToZero = True
                                        ElseIf CArray(i) = " " Then
                                            'don't reset to zero, stay the same
                                            'we could have a space before the [ bracket
                                        Else
                                            MOVSUMState = 0
                                            letterAvalue = False
                                            letterIvalue = False
                                            letterSvalue = False
                                            letterNvalue = False
                                            letterXvalue = False
                                            letterMvalue = False
                                            MOVSUMGoBackToZero = True
                                        End If
                                    End If
                                    ' Spaces are allowed between the tag's closing bracket and the
                                    ' comma; anything else abandons the call.
                                    If MOVSUMState = 9 And MOVSUMGoBackToZero = False Then
                                        If CArray(i) = "," Then
                                            MOVSUMState = 10
                                            MOVSUMGoBackToZero = True
                                        ElseIf CArray(i) = " " Then
                                            'don't reset to zero, stay the same
                                            'we may have bracket and then comma on next letter
                                        Else
                                            MOVSUMState = 0
                                            letterAvalue = False
                                            letterIvalue = False
                                            letterSvalue = False
                                            letterNvalue = False
                                            letterXvalue = False
                                            letterMvalue = False
                                            MOVSUMGoBackToZero = True
                                        End If
                                    End If
                                    ' Number collection mirrors AVG state 7, using its own buffer
                                    ' and counter.
                                    If MOVSUMState = 10 And MOVSUMGoBackToZero = False Then
                                        If CArray(i) = "[" Then
                                            tmpMOVSUMBuffer.Remove(0, tmpMOVSUMBuffer.Length)
                                            MOVSUMState = 0
                                            letterAvalue = False
                                            letterIvalue = False
                                            letterSvalue = False
                                            letterNvalue = False
                                            letterXvalue = False
                                            letterMvalue = False
                                            MOVSUMGoBackToZero = True
                                        End If
                                        If CheckIfLong(CArray(i)) Then
                                            tmpMOVSUMBuffer.Append(CleanTagChar(CArray(i)))
                                        ElseIf CArray(i) = "." Then
                                            tmpMOVSUMBuffer.Append(CleanTagChar(CArray(i)))
                                        End If
                                        ' As in the AVG block, a '[' just reset the buffer, so
                                        ' this check cannot add an entry on that character.
                                        If CArray(i) = ")"c AndAlso tmpMOVSUMBuffer.Length > 0 Then
                                            Dim USCulture As IFormatProvider = New Globalization.CultureInfo(1033, True)
                                            Dim SecondValue As Double = Convert.ToDouble(tmpMOVSUMBuffer.ToString, USCulture)

                                            ' Max is chosen first, then Min, and Sum is the
                                            ' fallback when neither letterXvalue nor letterMvalue
                                            ' is set.
                                            Dim tmpMOVTYPE As ClassTagAndTimeFrameMOVSUM.MOVTypes
                                            If letterXvalue = True Then
                                                tmpMOVTYPE = ClassTagAndTimeFrameMOVSUM.MOVTypes.Max
                                            ElseIf letterMvalue = True Then
                                                tmpMOVTYPE = ClassTagAndTimeFrameMOVSUM.MOVTypes.Min
                                            Else
                                                tmpMOVTYPE = ClassTagAndTimeFrameMOVSUM.MOVTypes.Sum
                                            End If

                                            ' Example: 'MOVMIN([Flow],30)' gets the suffix
                                            ' '_movminCalcVar0' at its closing bracket. If the
                                            ' buffer holds "30", it produces an entry for Flow
                                            ' with 30, index 0 and Min, and the counter then moves
                                            ' to 1.
                                            MOVSUMTagsList.Add(New ClassTagAndTimeFrameMOVSUM(MOVSUMTagName, SecondValue, tmpMOVSUMCalcCount, tmpMOVTYPE))
                                            tmpMOVSUMCalcCount = tmpMOVSUMCalcCount + 1
                                            tmpMOVSUMBuffer.Remove(0, tmpMOVSUMBuffer.Length)
                                            MOVSUMState = 0
                                            letterAvalue = False
                                            letterIvalue = False
                                            letterSvalue = False
                                            letterNvalue = False
                                            letterXvalue = False
                                            letterMvalue = False
                                        End If
                                    End If
                                End If
                            End If

                        End If

                        ' The opening '[' of a reference is counted but not copied, so the
                        ' variable name alone takes the reference's place in the expression.
                        ' Quoted brackets are copied as text.
                        If IsString = False AndAlso CArray(i) = "[" Then
                            ArrayBracketCount = ArrayBracketCount + 1
                        Else
                            ' Every other character outside a reference goes to the expression
                            ' as-is, without CleanTagChar. This includes function names,
                            ' parentheses, commas and quoted text.
                            CalcVAR_AVGVarName.Append(CArray(i))
                        End If

                    Else

                        ' Inside a reference, nested unquoted brackets change the depth. Only the
                        ' ']' that brings it back to zero ends the reference. Inner brackets fall
                        ' through to the append branches and stay part of the tag name.
                        If IsString = False AndAlso CArray(i) = "[" Then
                            ArrayBracketCount = ArrayBracketCount + 1
                        End If
                        If IsString = False AndAlso CArray(i) = "]" Then
                            ArrayBracketCount = ArrayBracketCount - 1
                            If ArrayBracketCount = 0 Then
                                ' tmpTagName is the raw text between the outer brackets. It
                                ' becomes the AVG or moving-function tag only when the matching
                                ' machine sits at 5 or 8, the states set by the '[' that completed
                                ' a recognised call prefix.
                                tmpTagName = CalcVAR_ParserVars.ToString
                                If AVGState = 5 Then
                                    AVGTagName = tmpTagName
                                    AVGState = 6
                                End If
                                If MOVSUMState = 8 Then
                                    MOVSUMTagName = tmpTagName
                                    MOVSUMState = 9
                                End If

                                ' Emptied straight away so the next reference starts with no
                                ' leftover text.
                                CalcVAR_ParserVars.Remove(0, CalcVAR_ParserVars.Length)

                                ' A nonzero state here normally means the reference is a function
                                ' argument. The suffix keeps its variable distinct from a plain
                                ' reference to the same tag: '[Tank]' maps to the cleaned 'Tank',
                                ' while 'AVG([Tank],60)' maps to the cleaned 'Tank' plus
                                ' '_avgCalcVar0'. The suffix is added to both the expression and
                                ' the variable name so they match.
                                If AVGState > 0 Then
                                    CalcVAR_AVGVarName.Append("_avgCalcVar" & tmpAVGCalcCount.ToString)
                                    CalcVAR_AllVars.Append("_avgCalcVar" & tmpAVGCalcCount.ToString)
                                    tmpIsAVGCalc = True
                                End If
                                ' Any nonzero moving state flags the reference as a
                                ' moving-function argument. The completion flags then decide which
                                ' suffix is added.
                                If MOVSUMState > 0 Then
                                    tmpIsMOVSUMCalc = True
                                    If letterNvalue = True Then
                                        CalcVAR_AVGVarName.Append("_movsumCalcVar" & tmpMOVSUMCalcCount.ToString)
                                        CalcVAR_AllVars.Append("_movsumCalcVar" & tmpMOVSUMCalcCount.ToString)
                                        tmpIsMOVSUM = True
                                    End If
                                    If letterMvalue = True Then
                                        CalcVAR_AVGVarName.Append("_movminCalcVar" & tmpMOVSUMCalcCount.ToString)
                                        CalcVAR_AllVars.Append("_movminCalcVar" & tmpMOVSUMCalcCount.ToString)
                                        tmpIsMOVMIN = True
                                    End If
                                    If letterXvalue = True Then
                                        CalcVAR_AVGVarName.Append("_movmaxCalcVar" & tmpMOVSUMCalcCount.ToString)
                                        CalcVAR_AllVars.Append("_movmaxCalcVar" & tmpMOVSUMCalcCount.ToString)
                                        tmpIsMOVMAX = True
                                    End If
                                End If

                                ' VarName is the cleaned tag name plus any suffix. CalcVAR_AllVars
                                ' is emptied so the next reference builds its own name.
                                VarName = CalcVAR_AllVars.ToString
                                CalcVAR_AllVars.Remove(0, CalcVAR_AllVars.Length)

                                ' Parent-group placeholders are resolved against m_FullTagPath, in
                                ' both the tag name and the variable name. With a path
                                ' 'Plant.Area1.Pump1', '_parentgroups_' becomes 'Plant.Area1' and
                                ' '_parentgroup_' becomes 'Area1'. Only one kind is replaced per
                                ' reference, and the plural form takes precedence.
                                If tmpTagName.Contains("_parentgroup") Then
                                    If tmpTagName.Contains("_parentgroups_") Then
                                        Dim LastDot As Integer = m_FullTagPath.LastIndexOf(".")
                                        Dim ParentGroups As String = ""
                                        ' A path with no dot, or with only a leading one, gives an
                                        ' empty replacement, so the placeholder is simply removed.
                                        If LastDot > 0 Then
                                            ParentGroups = m_FullTagPath.Substring(0, LastDot)
                                        End If
                                        tmpTagName = tmpTagName.Replace("_parentgroups_", ParentGroups)
                                        If ParentGroups <> "" Then
                                            ' The variable name gets the parent path passed
                                            ' through CleanTagChar, like the rest of the name,
                                            ' while the tag name keeps the raw path.
                                            Dim CleanParentGroups As New Text.StringBuilder
                                            For Each c As Char In ParentGroups.ToCharArray
                                                CleanParentGroups.Append(CleanTagChar(c))
                                            Next
                                            VarName = VarName.Replace("_parentgroups_", CleanParentGroups.ToString)
                                        Else
                                            VarName = VarName.Replace("_parentgroups_", "")
                                        End If
                                    ElseIf tmpTagName.Contains("_parentgroup_") Then
                                        Dim LastDot As Integer = m_FullTagPath.LastIndexOf(".")
                                        Dim ParentGroup As String = ""
                                        ' The text before the last dot is taken first, then the
                                        ' part after its own last dot. For 'Area1.Pump1' there is
                                        ' no second dot, so the whole prefix 'Area1' is used.
                                        If LastDot > 0 Then
                                            ParentGroup = m_FullTagPath.Substring(0, LastDot)
                                            LastDot = ParentGroup.LastIndexOf(".")
                                            If LastDot > 0 Then
                                                ParentGroup = ParentGroup.Remove(0, LastDot + 1)
                                            End If
                                        End If
                                        tmpTagName = tmpTagName.Replace("_parentgroup_", ParentGroup)
                                        ' An empty parent also removes the placeholder from the
                                        ' variable name, keeping it in step with the tag name.
                                        If ParentGroup <> "" Then
                                            Dim CleanParentGroup As New Text.StringBuilder
                                            For Each c As Char In ParentGroup.ToCharArray
                                                CleanParentGroup.Append(CleanTagChar(c))
                                            Next
                                            VarName = VarName.Replace("_parentgroup_", CleanParentGroup.ToString)
                                        Else
                                            VarName = VarName.Replace("_parentgroup_", "")
                                        End If
                                    End If
                                End If

                                'the variable names are saved here for each source tag
                                tmp_SourceTags.Add(tmpTagName)
                                ' Upper-casing makes different casings of the same tag collapse
                                ' into one variable when duplicates are filtered before CreateVar.
                                tmp_VARNAMES.Add(VarName.ToUpper)
                                tmp_AVGTags.Add(tmpIsAVGCalc)
                                tmp_MOVSUMCalcTags.Add(tmpIsMOVSUMCalc)
                                tmp_MOVSUMTags.Add(tmpIsMOVSUM)
                                tmp_MOVMAXTags.Add(tmpIsMOVMAX)
                                tmp_MOVMINTags.Add(tmpIsMOVMIN)

                                ' Resetting here stops one reference's flags leaking into the
                                ' next.
                                tmpIsAVGCalc = False
                                tmpIsMOVSUMCalc = False
                                tmpIsMOVSUM = False
                                tmpIsMOVMIN = False
                                tmpIsMOVMAX = False

                            Else
                                CalcVAR_AVGVarName.Append(CleanTagChar(CArray(i)))
                                CalcVAR_AllVars.Append(CleanTagChar(CArray(i)))
                                CalcVAR_ParserVars.Append(CArray(i))
                            End If

                        Else
                            CalcVAR_AVGVarName.Append(CleanTagChar(CArray(i)))
                            CalcVAR_AllVars.Append(CleanTagChar(CArray(i)))
                            CalcVAR_ParserVars.Append(CArray(i))
                        End If

                    End If

                Next

                ' Both modes take the built expression. Only the main calculation rebuilds the
                ' average and moving-function tables from what the scan recorded.
                If localSetAlarmText Then

                    CalcExpression = CalcVAR_AVGVarName.ToString

                Else

                    CalcExpression = CalcVAR_AVGVarName.ToString

                    If Me.IsAVGCalc = True Then
                        ' m_AVGTags maps each tag name to a list of its ClassTagAndTimeFrame
                        ' entries, rebuilt from scratch while holding its lock. For example,
                        ' 'AVG([T],10)+AVG([T],60)' gives key T with two entries, indexes 0 and 1.
                        SyncLock m_AVGTags
                            m_AVGTags.Clear()
                            ' With no recognised AVG calls the table is left empty instead of
                            ' keeping old entries.
                            If AVGTagsList.Count > 0 Then
                                For Each avgTf As ClassTagAndTimeFrame In AVGTagsList
                                    Dim tmpList As List(Of Object)
                                    If m_AVGTags.ContainsKey(avgTf.TagName) Then
                                        tmpList = m_AVGTags.Item(avgTf.TagName)
                                    Else
                                        tmpList = New List(Of Object)
                                        m_AVGTags.Add(avgTf.TagName, tmpList)
                                    End If
                                    tmpList.Add(avgTf)
                                Next
                            End If
                        End SyncLock
                    End If

                    If Me.IsMOVSUMCalc = True Then
                        ' Uses the same grouping for moving functions. Each of IsMOVSUM, IsMOVMIN
                        ' and IsMOVMAX that is set adds the entry under its tag name.
                        SyncLock m_MOVSUMTags
                            m_MOVSUMTags.Clear()
                            If MOVSUMTagsList.Count > 0 Then
                                For Each MOVSUMTf As ClassTagAndTimeFrameMOVSUM In MOVSUMTagsList
                                    Dim tmpList As List(Of Object)
                                    Dim tmpName As String

                                    If Me.IsMOVSUM = True Then
                                        tmpName = MOVSUMTf.TagName
                                        If m_MOVSUMTags.ContainsKey(tmpName) Then
                                            tmpList = m_MOVSUMTags.Item(tmpName)
                                        Else
                                            tmpList = New List(Of Object)
                                            m_MOVSUMTags.Add(tmpName, tmpList)
                                        End If
                                        tmpList.Add(MOVSUMTf)
                                    End If

                                    If Me.IsMOVMIN = True Then
                                        tmpName = MOVSUMTf.TagName
                                        If m_MOVSUMTags.ContainsKey(tmpName) Then
                                            tmpList = m_MOVSUMTags.Item(tmpName)
                                        Else
                                            tmpList = New List(Of Object)
                                            m_MOVSUMTags.Add(tmpName, tmpList)
                                        End If
                                        tmpList.Add(MOVSUMTf)
                                    End If

                                    If Me.IsMOVMAX = True Then
                                        tmpName = MOVSUMTf.TagName
                                        If m_MOVSUMTags.ContainsKey(tmpName) Then
                                            tmpList = m_MOVSUMTags.Item(tmpName)
                                        Else
                                            tmpList = New List(Of Object)
                                            m_MOVSUMTags.Add(tmpName, tmpList)
                                        End If
                                        tmpList.Add(MOVSUMTf)
                                    End If
                                Next
                            End If
                        End SyncLock
                    End If

                End If

                'update calc tags source list with new/current variables
                Dim tmpTag As ClassClientTagDataForCalcs
                ' Both branches follow the same order: clear the parser's variables, rebuild the
                ' source dictionary under its lock, create one variable per distinct name, resolve
                ' placeholders in the expression, then assign it.
                If localSetAlarmText Then

                    Dim tmpTimeStamp As DateTime
                    If TimeStampIsUTC Then
                        tmpTimeStamp = DateTime.UtcNow
                    Else
                        tmpTimeStamp = DateTime.Now
                    End If

                    ' Clearing first drops variables created for an earlier expression, so the
                    ' parser only holds the names created below.
                    m_SetAlarmTextParser.DeleteAllVars()

                    SyncLock colSetAlarmTextCalcSourceTags

                        ' The dictionary is keyed by resolved tag name. A tag referenced several
                        ' times gets one entry whose flags combine all its references.
                        colSetAlarmTextCalcSourceTags.Clear()

                        For i As Integer = 0 To tmp_SourceTags.Count - 1

                            tmpTagName = tmp_SourceTags.Item(i)
                            tmpIsAVGCalc = CBool(tmp_AVGTags.Item(i))
                            tmpIsMOVSUMCalc = CBool(tmp_MOVSUMCalcTags.Item(i))
                            tmpIsMOVSUM = CBool(tmp_MOVSUMTags.Item(i))
                            tmpIsMOVMAX = CBool(tmp_MOVMAXTags.Item(i))
                            tmpIsMOVMIN = CBool(tmp_MOVMINTags.Item(i))

                            ' Merging only ever sets flags to True. With '[T] + AVG([T],10)', T is
                            ' first added as a regular reference; the second reference then sets
                            ' IsAVGCalc, leaving both set.
                            If colSetAlarmTextCalcSourceTags.ContainsKey(tmpTagName) Then
                                tmpTag = colSetAlarmTextCalcSourceTags.Item(tmpTagName)
                                If tmpIsAVGCalc = True Then
                                    tmpTag.IsAVGCalc = True
                                End If
                                If tmpIsMOVSUMCalc = True Then
                                    tmpTag.IsMOVSUMCalc = True
                                    If tmpIsMOVSUM = True Then
                                        tmpTag.IsMOVSUM = True
                                    End If
                                    If tmpIsMOVMAX = True Then
                                        tmpTag.IsMOVMAX = True
                                    End If
                                    If tmpIsMOVMIN = True Then
                                        tmpTag.IsMOVMIN = True
                                    End If
                                End If
                                If tmpIsAVGCalc = False And tmpIsMOVSUMCalc = False Then
                                    tmpTag.IsRegularCalc = True
                                End If
                            Else
                                ' The comparison uses the raw tag text, after placeholder
                                ' substitution, against the parameter's own path joined with
                                ' m_ParameterType by a dot.
                                Dim IsCurrent As Boolean
                                'the source tag may be this parameter itself
                                If tmpTagName = m_FullTagPath & "." & m_ParameterType Then
                                    IsCurrent = True
                                Else
                                    IsCurrent = False
                                End If
                                ' New entries take the timestamp captured above. The regular-calc
                                ' argument is true only when the reference is neither an AVG nor a
                                ' moving-function argument.
                                colSetAlarmTextCalcSourceTags.Add(tmpTagName, New ClassClientTagDataForCalcs(tmpTagName, 0, False, tmpTimeStamp, Not (tmpIsAVGCalc) And Not (tmpIsMOVSUMCalc), tmpIsAVGCalc, tmpIsMOVSUMCalc, IsCurrent, tmpIsMOVSUM, tmpIsMOVMAX, tmpIsMOVMIN))
                            End If
                        Next

                    End SyncLock

                    ' Serves only as a seen-set, so each distinct upper-cased name is passed to
                    ' CreateVar once.
                    Dim tmpVarNames As New Dictionary(Of String, Object)

                    For Each VarName In tmp_VARNAMES
                        If tmpVarNames.ContainsKey(VarName) = False Then
                            m_SetAlarmTextParser.CreateVar(VarName, 0, Nothing)
                            tmpVarNames.Add(VarName, VarName)
                        End If
                    Next

                    ' Tag text copied into the expression may still contain placeholders. They are
                    ' resolved here the same way as the variable names were, so the two spellings
                    ' agree. If the expression holds both forms, only the plural one is replaced.
                    If CalcExpression.Contains("_parentgroup") Then
                        If CalcExpression.Contains("_parentgroups_") Then
                            Dim LastDot As Integer = m_FullTagPath.LastIndexOf(".")
                            Dim ParentGroups As String = ""
                            If LastDot > 0 Then
                                ParentGroups = m_FullTagPath.Substring(0, LastDot)
                            End If
                            If ParentGroups <> "" Then
                                Dim CleanParentGroups As New Text.StringBuilder
                                For Each c As Char In ParentGroups.ToCharArray
                                    CleanParentGroups.Append(CleanTagChar(c))
                                Next
                                CalcExpression = CalcExpression.Replace("_parentgroups_", CleanParentGroups.ToString)
                            Else
                                CalcExpression = CalcExpression.Replace("_parentgroups_", "")
                            End If
                        ElseIf CalcExpression.Contains("_parentgroup_") Then
                            Dim LastDot As Integer = m_FullTagPath.LastIndexOf(".")
                            Dim ParentGroup As String = ""
                            If LastDot > 0 Then
                                ParentGroup = m_FullTagPath.Substring(0, LastDot)
                                LastDot = ParentGroup.LastIndexOf(".")
                                If LastDot > 0 Then
                                    ParentGroup = ParentGroup.Remove(0, LastDot + 1)
                                End If
                            End If
                            If ParentGroup <> "" Then
                                Dim CleanParentGroup As New Text.StringBuilder
                                For Each c As Char In ParentGroup.ToCharArray
                                    CleanParentGroup.Append(CleanTagChar(c))
                                Next
                                CalcExpression = CalcExpression.Replace("_parentgroup_", CleanParentGroup.ToString)
                            Else
                                CalcExpression = CalcExpression.Replace("_parentgroup_", "")
                            End If
                        End If
                    End If

                    ' The expression is assigned only after the variables exist and its
                    ' placeholders are resolved.
                    m_SetAlarmTextParser.Expression = CalcExpression

                    m_SetAlarmTextParser.OptimizationOn = True

                Else

                    ' Mirrors the alarm-text branch, using m_Parser and colCalcSourceTags; here
                    ' the timestamp is taken inside the lock.
                    m_Parser.DeleteAllVars()

                    SyncLock colCalcSourceTags

                        ' After this clear and refill, the dictionary holds only the tags of the
                        ' current expression.
                        colCalcSourceTags.Clear()

                        Dim TimeStamp As DateTime
                        If TimeStampIsUTC Then
                            TimeStamp = DateTime.UtcNow
                        Else
                            TimeStamp = DateTime.Now
                        End If

                        For i As Integer = 0 To tmp_SourceTags.Count - 1

                            tmpTagName = tmp_SourceTags.Item(i)
                            tmpIsAVGCalc = CBool(tmp_AVGTags.Item(i))
                            tmpIsMOVSUMCalc = CBool(tmp_MOVSUMCalcTags.Item(i))
                            tmpIsMOVSUM = CBool(tmp_MOVSUMTags.Item(i))
                            tmpIsMOVMAX = CBool(tmp_MOVMAXTags.Item(i))
                            tmpIsMOVMIN = CBool(tmp_MOVMINTags.Item(i))

                            ' Applies the same merge rule as the alarm-text branch: repeated tags
                            ' only gain flags.
                            If colCalcSourceTags.ContainsKey(tmpTagName) Then
                                tmpTag = colCalcSourceTags.Item(tmpTagName)
                                If tmpIsAVGCalc = True Then
                                    tmpTag.IsAVGCalc = True
                                End If
                                If tmpIsMOVSUMCalc = True Then
                                    tmpTag.IsMOVSUMCalc = True
                                    If tmpIsMOVSUM = True Then
                                        tmpTag.IsMOVSUM = True
                                    End If
                                    If tmpIsMOVMAX = True Then
                                        tmpTag.IsMOVMAX = True
                                    End If
                                    If tmpIsMOVMIN = True Then
                                        tmpTag.IsMOVMIN = True
                                    End If
                                End If
                                If tmpIsAVGCalc = False And tmpIsMOVSUMCalc = False Then
                                    tmpTag.IsRegularCalc = True
                                End If
                            Else
                                Dim IsCurrent As Boolean
                                'the source tag may be this parameter itself
                                If tmpTagName = m_FullTagPath & "." & m_ParameterType Then
                                    IsCurrent = True
                                Else
                                    IsCurrent = False
                                End If
                                ' Adds one entry per distinct tag, with this parameter's own path
                                ' detected the same way as above.
                                colCalcSourceTags.Add(tmpTagName, New ClassClientTagDataForCalcs(tmpTagName, 0, False, TimeStamp, Not (tmpIsAVGCalc) And Not (tmpIsMOVSUMCalc), tmpIsAVGCalc, tmpIsMOVSUMCalc, IsCurrent, tmpIsMOVSUM, tmpIsMOVMAX, tmpIsMOVMIN))
                            End If

                        Next

                    End SyncLock

                    Dim tmpVarNames As New Dictionary(Of String, Object)

                    ' Each distinct upper-cased name is created once on m_Parser.
                    For Each VarName In tmp_VARNAMES
                        If tmpVarNames.ContainsKey(VarName) = False Then
                            m_Parser.CreateVar(VarName, 0, Nothing)
                            tmpVarNames.Add(VarName, VarName)
                        End If
                    Next

                    ' Resolves placeholders exactly as in the alarm-text branch, using
                    ' m_FullTagPath at this moment.
                    If CalcExpression.Contains("_parentgroup") Then
                        If CalcExpression.Contains("_parentgroups_") Then
                            Dim LastDot As Integer = m_FullTagPath.LastIndexOf(".")
                            Dim ParentGroups As String = ""
                            If LastDot > 0 Then
                                ParentGroups = m_FullTagPath.Substring(0, LastDot)
                            End If
                            If ParentGroups <> "" Then
                                Dim CleanParentGroups As New Text.StringBuilder
                                For Each c As Char In ParentGroups.ToCharArray
                                    CleanParentGroups.Append(CleanTagChar(c))
                                Next
                                CalcExpression = CalcExpression.Replace("_parentgroups_", CleanParentGroups.ToString)
                            Else
                                CalcExpression = CalcExpression.Replace("_parentgroups_", "")
                            End If
                        ElseIf CalcExpression.Contains("_parentgroup_") Then
                            Dim LastDot As Integer = m_FullTagPath.LastIndexOf(".")
                            Dim ParentGroup As String = ""
                            If LastDot > 0 Then
                                ParentGroup = m_FullTagPath.Substring(0, LastDot)
                                LastDot = ParentGroup.LastIndexOf(".")
                                If LastDot > 0 Then
                                    ParentGroup = ParentGroup.Remove(0, LastDot + 1)
                                End If
                            End If
                            If ParentGroup <> "" Then
                                Dim CleanParentGroup As New Text.StringBuilder
                                For Each c As Char In ParentGroup.ToCharArray
                                    CleanParentGroup.Append(CleanTagChar(c))
                                Next
                                CalcExpression = CalcExpression.Replace("_parentgroup_", CleanParentGroup.ToString)
                            Else
                                CalcExpression = CalcExpression.Replace("_parentgroup_", "")
                            End If
                        End If
                    End If

                    ' Assigned last, after the variables and the resolved expression are ready.
                    m_Parser.Expression = CalcExpression

                    m_Parser.OptimizationOn = True

                End If

            Catch ex As Exception
                ' Only the alarm-text path changes quality on failure. For either mode, the parser
                ' and dictionaries keep whatever state they reached before the exception.
                If localSetAlarmText Then
                    m_ActualQuality = False
                    m_OPCQuality = Global.OPCQuality.Bad
                    Quality = False
                    localQualityClientUpdate()
                End If
                If m_LogErrors Then LogError("ClassParameter: SetupCalc: Exception: " & ex.Message)
            End Try

        Catch ex1 As Exception
            ' This handler only logs; it never changes quality.
            If m_LogErrors Then LogError("ClassParameter: SetupCalc: Main Exception: " & ex1.Message)
        End Try

    End Sub

End Class
