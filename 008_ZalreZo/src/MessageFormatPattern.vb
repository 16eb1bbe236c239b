Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Text

''' <summary>
''' Fully parses a message format that is in local text form.
''' Example is:
''' {{
'''    "Timestamp": {timestampiso},
'''    "Value": {value},
'''    "Quality": {quality}
''' }}
''' </summary>
''' <remarks>
''' The text format mirrors the output JSON message, preserving text such as quotes and spaces.
''' Variables appear within the text as {name} expressions, and double brackets stand for single bracket text.
''' Variable names are matched without regard to case.
''' A property variable carries a property name as an argument, such as {property: LicensePlate}.
''' Numbered variables carry their number in the name, such as {grouplevel1} or {tagidpart2}.
''' - "seq0" is the 0 based sequence count for each item in the array or object message formats.
''' - "seq1" is the 1 based sequence count for each item in the array or object message formats.
''' </remarks>
Friend NotInheritable Class MessageFormatPattern

    ''' <summary>
    ''' Parsed patterns are cached by their exact text and shared across subscribers and topic parsing.
    ''' The cache is cleared when it exceeds this size.
    ''' </summary>
    Private Const MaxCached As Integer = 500

    ''' <summary>
    ''' The exact text of the message format.
    ''' </summary>
    Friend ReadOnly Text As String

    ''' <summary>
    ''' The list of parts of the message format, which are either text or variables.
    ''' </summary>
    Friend ReadOnly Parts As New List(Of Part)

    ''' <summary>
    ''' Contains any variables (parts) that are not recognized or supported.
    ''' </summary>
    Friend ReadOnly UnknownVariables As New List(Of String)

    ''' <summary>
    ''' The distinct property names used by property variables, in order of first use.
    ''' </summary>
    Friend ReadOnly PropertyNames As New List(Of String)

    ''' <summary>
    ''' Set true if any variables use the tag scope, which determines when tags must be populated.
    ''' </summary>
    Friend ReadOnly UsesTagVariable As Boolean

    ''' <summary>
    ''' Set true if any variables use the message-internal entry form .
    ''' </summary>
    Friend ReadOnly UsesEntryVariable As Boolean

    ''' <summary>
    ''' Set true if any variables use the group form group variables.
    ''' </summary>
    Friend ReadOnly UsesGroupVariable As Boolean


    ''' <summary>
    ''' Set true if the pattern uses the tagcount system variable.
    ''' </summary>
    Friend ReadOnly UsesTagCount As Boolean

    ''' <summary>
    ''' The first tag variable expression in the text, such as "{tagname}", for use in reporting.
    ''' </summary>
    Friend ReadOnly FirstTagVariable As String = ""

    ''' <summary>
    ''' The first entry variable expression in the text, such as "{seq0}", for use in reporting.
    ''' </summary>
    Friend ReadOnly FirstEntryVariable As String = ""

    ''' <summary>
    ''' Concurrent by design as it is possible that multiple tasks call Parse() concurrently.
    ''' </summary>
    Private Shared ReadOnly m_Cache As New ConcurrentDictionary(Of String, MessageFormatPattern)(StringComparer.Ordinal)


    'The canonical (lowercased) variable name mapped to its part template
    '(scope, allowed in topic).  The name and argument are set per part from the written
    'form, so the property variable is special cased in ReadVariable since its argument
    'is a property name rather than a key in this dictionary.
    Private Shared ReadOnly m_Variables As Dictionary(Of String, Part) = BuildVariables()

    ''' <summary>
    ''' Builds the variable templates (name to part template) used when a message format
    ''' pattern is parsed.
    ''' </summary>
    Private Shared Function BuildVariables() As Dictionary(Of String, Part)

        Dim localVariables As New Dictionary(Of String, Part)(StringComparer.Ordinal)

        'Tag metadata variables are allowed in the message format topic.
        For Each localName As String In {"tagname", "tagshortname", "variable", "tagpath", "tagpathslash", "tagid"}
            localVariables(localName) = New Part() With {.Scope = VariableScope.Tag, .AllowedInTopic = True}
        Next

        'Tag value variables are part of the message value and are not allowed in the topic.
        For Each localName As String In {"datatype", "value", "quality", "timestampunixms", "timestampunixsec", "timestampiso"}
            localVariables(localName) = New Part() With {.Scope = VariableScope.Tag, .AllowedInTopic = False}
        Next

        'Message-internal tag position variables are not allowed in the topic.
        For Each localName As String In {"seq0", "seq1", "tagseq0", "tagseq1"}
            localVariables(localName) = New Part() With {.Scope = VariableScope.Entry, .AllowedInTopic = False}
        Next

        'Group variables are allowed in the message format topic.
        For Each localName As String In {"grouppath", "grouppathslash", "groupname", "hierarchypath", "hierarchypathslash"}
            localVariables(localName) = New Part() With {.Scope = VariableScope.Group, .AllowedInTopic = True}
        Next

        'The hierarchy level names are allowed in the message format topic and keep their written name as the argument.
        For Each localName As String In {"Enterprise", "Site", "Area", "WorkCenter", "WorkUnit", "EquipmentModule", "ControlModule",
                                         "SiteID", "WorkUnitID", "EquipmentModuleID", "ControlModuleID", "WorkCenterType", "WorkUnitType"}

            ' The key is lowercased for lookup, while the argument keeps the written casing,
            ' so {workcenter} gets Argument "WorkCenter".
            localVariables(localName.ToLowerInvariant()) = New Part() With {.Scope = VariableScope.Group,
                                                                            .AllowedInTopic = True, .Argument = localName}
        Next

        'Publisher variables are allowed in the message format topic.
        For Each localName As String In {"drivername", "hostname", "schemaname"}
            localVariables(localName) = New Part() With {.Scope = VariableScope.Message, .AllowedInTopic = True}
        Next

        'Message variables apply generally to the message.
        For Each localName As String In {"publishtimeunixms", "publishtimeunixsec", "publishtimeiso", "uuid", "tagcount", "topic"}
            localVariables(localName) = New Part() With {.Scope = VariableScope.Message, .AllowedInTopic = False}
        Next

        Return localVariables

    End Function

#Region "Static Constructors"

    ''' <summary>
    ''' Parses a message format pattern, returning a cached pattern if one exists for the exact text.
    ''' </summary>
    Friend Shared Function Parse(ByVal localText As String) As MessageFormatPattern

        ' Nothing is treated as empty text, so the cache key is never null. Empty text gives a
        ' pattern with no parts and no flags set.
        If localText Is Nothing Then localText = ""

        Dim localPattern As MessageFormatPattern = Nothing

        ' A cache hit returns the same instance to every caller, so the Parts and name lists
        ' of a returned pattern must not be modified.
        If (m_Cache.TryGetValue(localText, localPattern)) Then

            Return localPattern

        End If

        localPattern = New MessageFormatPattern(localText)

        ' The whole cache is dropped once it reaches 500 entries, so the next calls parse
        ' again. Two threads that miss at the same time may both parse the same text, which is
        ' harmless because parsing is deterministic and the last write wins.
        If (m_Cache.Count >= MaxCached) Then m_Cache.Clear()

        m_Cache(localText) = localPattern

        Return localPattern

    End Function

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Constructor that parses the message format text.
    ''' </summary>
    Private Sub New(ByVal localText As String)

        Text = localText

        Dim localTextBuilder As New StringBuilder()

        Dim localPosition As Integer = 0

        'Break the message format text into parts of text or variables.
        Do While (localPosition < localText.Length)

            Dim localChar As Char = localText(localPosition)
            ' NullChar stands in past the end, so a bracket in the last position is never read
            ' as doubled.
            Dim localNextChar As Char = If(localPosition + 1 < localText.Length, localText(localPosition + 1), ControlChars.NullChar)

            'If we find double brackets, we add a single bracket to the part text.
            If (localChar = "{"c AndAlso localNextChar = "{"c) Then

                'Add a single bracket to the part text.
                localTextBuilder.Append("{"c)

                localPosition += 2

            ElseIf (localChar = "}"c AndAlso localNextChar = "}"c) Then

                'Add a single bracket to the part text.
                localTextBuilder.Append("}"c)

                localPosition += 2

            Else

                'If we find a single bracket, we may have found a variable.
                If (localChar = "{"c) Then

                    Dim localStartPosition As Integer = localPosition

                    'Find the closing bracket.
                    Dim localEndPosition As Integer = localText.IndexOf("}"c, localStartPosition + 1)

                    'Find the next opening bracket.
                    Dim localNextStartPosition As Integer = localText.IndexOf("{"c, localStartPosition + 1)

                    'If the closing bracket is before any other opening bracket, we have found a variable.
                    If (localEndPosition > localStartPosition AndAlso (localNextStartPosition < 0 OrElse localNextStartPosition > localEndPosition)) Then

                        'Record the variable as written, with its brackets.
                        Dim localWritten As String = localText.Substring(localStartPosition, localEndPosition - localStartPosition + 1)

                        'Get a new part for the variable.
                        Dim localPart As Part = ReadVariable(localText.Substring(localStartPosition + 1, localEndPosition - localStartPosition - 1))

                        'If we have previous text, add it to the parts list.
                        If (localTextBuilder.Length > 0) Then

                            ' Pending text is flushed before the variable part to keep the
                            ' parts in written order. Text parts leave Name as Nothing and
                            ' Scope at its default of Tag, so Scope only has meaning for parts
                            ' that have a Name.
                            Parts.Add(New Part() With {.Text = localTextBuilder.ToString()})

                            localTextBuilder.Clear()

                        End If

                        'If the part is not recognized, record it as unknown.
                        If (localPart Is Nothing) Then

                            'Record the variable name as unknown.
                            UnknownVariables.Add(localWritten)

                            'Add the unknown variable to the parts list as constant text so that it is preserved in the output.
                            Parts.Add(New Part() With {.Text = localWritten})

                        Else

                            ' Text keeps the exact written form, with its case and spaces,
                            ' such as "{ Value }", while Name holds the lowercased name.
                            localPart.Text = localWritten

                            Parts.Add(localPart)

                            'Determine whether the variable uses the tag, entry or group scope.
                            Select Case (localPart.Scope)

                                ' Property variables and tagidpart variables also have the Tag
                                ' scope, so they set UsesTagVariable and can become
                                ' FirstTagVariable.
                                Case VariableScope.Tag

                                    ' Only the first tag variable in the text is recorded, and
                                    ' later ones do not replace it.
                                    If (Not UsesTagVariable) Then

                                        FirstTagVariable = localWritten

                                    End If

                                    UsesTagVariable = True

                                Case VariableScope.Entry

                                    If (Not UsesEntryVariable) Then

                                        FirstEntryVariable = localWritten

                                    End If

                                    UsesEntryVariable = True

                                ' Message scope variables set no flag.
                                Case VariableScope.Group

                                    UsesGroupVariable = True

                            End Select

                            'See if we find tagcount.
                            If (localPart.Name = "tagcount") Then

                                UsesTagCount = True

                            End If

                            'Record each distinct property name used by a property variable exactly once.
                            If (localPart.Name = "property" AndAlso Not PropertyNames.Contains(localPart.Argument, StringComparer.OrdinalIgnoreCase)) Then

                                PropertyNames.Add(localPart.Argument)

                            End If

                        End If

                        'We skip to the position after the end bracket.
                        localPosition = localEndPosition + 1

                        ' This skips the single character append below, because the whole
                        ' variable has already been consumed.
                        Continue Do

                    End If

                End If

                'If we have not found a variable, just add the current character to the part text.
                localTextBuilder.Append(localChar)

                localPosition += 1

            End If

        Loop

        'If we have remaining text, add it to the parts list.
        If (localTextBuilder.Length > 0) Then

            ' Text left after the last variable, or the whole text when there are no
            ' variables, becomes a final text part.
            Parts.Add(New Part() With {.Text = localTextBuilder.ToString()})

        End If

    End Sub

    ''' <summary>
    ''' Reads a variable part, that may be a named variable, a property variable, or a numbered variable.
    ''' </summary>
    Friend Shared Function ReadVariable(ByVal localWritten As String) As Part

        ' A blank variable such as "{ }" returns Nothing and is kept as unknown text.
        Dim localVariableTrimmed As String = localWritten.Trim

        If (localVariableTrimmed = "") Then Return Nothing

        'The property variable carries the property name as an argument, such as {property: LicensePlate}.
        Dim localPosition As Integer = localVariableTrimmed.IndexOf(":"c)

        ' A colon at index 0, such as "{:x}", falls through to the name lookup and fails
        ' there. Any name before a colon other than "property" is unknown.
        If (localPosition > 0) Then

            'If the part before the colon is not "property", the variable is not recognized.
            If (Not String.Equals(localVariableTrimmed.Substring(0, localPosition).Trim(), "property", StringComparison.OrdinalIgnoreCase)) Then

                Return Nothing

            End If

            Dim localPropertyName As String = localVariableTrimmed.Substring(localPosition + 1).Trim()

            If (localPropertyName = "") Then Return Nothing

            ' Property variables are allowed in the topic and keep the property name as
            ' written after trimming.
            Return New Part() With {.Name = "property", .Argument = localPropertyName, .Scope = VariableScope.Tag, .AllowedInTopic = True}

        End If

        ' Matching without regard to case comes from lowercasing here, since the dictionary
        ' keys are lowercase and compared ordinally.
        Dim localCanonicalName As String = localVariableTrimmed.ToLowerInvariant()

        'First look for non-numeric variables in the dictionary.
        Dim localTemplate As Part = Nothing

        If (m_Variables.TryGetValue(localCanonicalName, localTemplate)) Then

            ' A new Part is built on each call because the constructor then sets its Text to
            ' the written form, and changing the shared template in m_Variables would leak one
            ' pattern's text into every other pattern.
            Return New Part() With {.Name = localCanonicalName, .Argument = localTemplate.Argument,
                                    .Scope = localTemplate.Scope, .AllowedInTopic = localTemplate.AllowedInTopic}

        End If

        'The numbered variables are handled with special code to look into the name to find the number.
        For Each localNumberedName As String In {"grouplevel", "tagidpart"}

            ' The length check rejects the bare "grouplevel" or "tagidpart" with no number.
            If (localCanonicalName.StartsWith(localNumberedName, StringComparison.Ordinal) AndAlso localCanonicalName.Length > localNumberedName.Length) Then

                'Get the digits for the number.
                Dim localDigits As String = localCanonicalName.Substring(localNumberedName.Length)

                'If all the characters after the variable name are numbers...
                If (localDigits.All(Function(c) c >= "0"c AndAlso c <= "9"c) AndAlso localDigits.Length <= 4) Then

                    Dim localNumber As Integer

                    If (Integer.TryParse(localDigits, localNumber)) Then

                        'The numbers for group levels and tag ID parts must be one or higher.
                        If (localNumber >= 1) Then

                            'Build a part for the variable, with the group scope for group levels and the tag scope for tag ID parts.
                            Return New Part() With {.Name = localNumberedName, .Number = localNumber, .AllowedInTopic = True,
                                                        .Scope = If(localNumberedName = "grouplevel", VariableScope.Group, VariableScope.Tag)}

                        End If

                    End If

                End If

            End If

        Next

        Return Nothing

    End Function

#End Region

#Region "Internal Classes"

    ''' <summary>
    ''' A part of a message format, which can either contain only text or can be a parsed variable.
    ''' </summary>
    Friend NotInheritable Class Part

        ''' <summary>
        ''' Original text of the part, such as "{variable}" for a variable.
        ''' It is set for all parts of text or variables that have been built from the original text.
        ''' </summary>
        Public Text As String = ""

        ''' <summary>
        ''' Name of the variable.
        ''' It is not used if the part was built as pure text, and does not reference a variable.
        ''' </summary>
        Public Name As String

        ''' <summary>
        ''' Possible argument for the variable.
        ''' It holds the property name of a property variable, or the written name of a hierarchy level variable.
        ''' </summary>
        Public Argument As String = ""

        ''' <summary>
        ''' Number embedded within a numbered variable, such as the level of "grouplevel2".
        ''' </summary>
        Public Number As Integer

        ''' <summary>
        ''' Type of scope of the variable.
        ''' </summary>
        Public Scope As VariableScope

        ''' <summary>
        ''' True if the part is allowed in the message format topic.
        ''' </summary>
        Public AllowedInTopic As Boolean

    End Class

    ''' <summary>
    ''' Defines the scopes of variables that can be used in message formats.
    ''' </summary>
    Friend Enum VariableScope

        ''' <summary>
        ''' Tag variables are available when a tag group is processed.
        ''' </summary>
        Tag

        ''' <summary>
        ''' Entry variables are available when tag values are finally written to the message as tag entries.
        ''' </summary>
        Entry

        ''' <summary>
        ''' Group variables are available as soon as the tag group is identified.
        ''' </summary>
        Group

        ''' <summary>
        ''' Message variables are available at the time the message is published.
        ''' </summary>
        Message

    End Enum

#End Region

End Class
