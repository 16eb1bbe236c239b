Imports System.Globalization

Namespace oBIXCore

''' <summary>
''' An immutable oBIX object or operation: one node of an oBIX document.
''' </summary>
''' <remarks>
''' An object is identified by its <see cref="Kind"/>. It carries the oBIX attributes
''' (<see cref="Name"/>, <see cref="Href"/> and the rest) and its own <see cref="Children"/>,
''' which are objects again. The object model uses one type for both plain objects and oBIX
''' <em>operations</em>, so nested structure stays explicit and child lookup works the same way
''' for both.
'''
''' <para>Every instance is created through its
''' <see cref="ObixObject(ObixObjectBuilder)"/> constructor, which is not public on purpose.
''' This keeps every instance immutable: it is validated once and its collections are frozen,
''' so nothing a consumer gets back can be changed unnoticed. The trade off is that creating or
''' changing an object takes an extra step through the mutable <see cref="ObixObjectBuilder"/>.</para>
''' </remarks>
Public NotInheritable Class ObixObject
    Implements IEquatable(Of ObixObject)

    ''' <summary>A shared, read only empty list of strings for an absent attribute.</summary>
    Private Shared ReadOnly NoStrings As IReadOnlyList(Of String) = Array.AsReadOnly(Array.Empty(Of String)())

    ''' <summary>The immutable empty list an object has when it carries no children.</summary>
    Private Shared ReadOnly NoChildren As IReadOnlyList(Of ObixObject) = Array.AsReadOnly(Array.Empty(Of ObixObject)())

    ''' <summary>
    ''' This is the cached hash, with 0 meaning not yet computed. The object is immutable, so two
    ''' threads computing it at once store the same value.
    ''' </summary>
    Private _hash As Integer

    ''' <summary>
    ''' Creates the immutable object from a builder, validating it once.
    ''' This is the one and only constructor, so <see cref="ObixObjectBuilder.Build"/> is the only
    ''' way to obtain an instance.
    ''' </summary>
    Friend Sub New(builder As ObixObjectBuilder)
        _Kind = builder.Kind
        _Name = builder.Name
        _Href = builder.Href
        _Rid = builder.Rid
        ' NameOf yields just the member name, so an error names the attribute, for example "Of".
        _Is = Freeze(builder.Is, NameOf(builder.Is))
        _Of = Freeze(builder.Of, NameOf(builder.Of))
        _In = Freeze(builder.In, NameOf(builder.In))
        _Out = Freeze(builder.Out, NameOf(builder.Out))
        _Ts = Freeze(builder.Ts, NameOf(builder.Ts))
        _Val = builder.Val
        _IsNull = builder.IsNull
        _Display = builder.Display
        _DisplayName = builder.DisplayName
        _Icon = builder.Icon
        _Min = builder.Min
        _Max = builder.Max
        _Precision = builder.Precision
        _Range = builder.Range
        _Status = builder.Status
        _Tz = builder.Tz
        _Unit = builder.Unit
        _Writable = builder.Writable
        ' Children set to Nothing on the builder is accepted and treated like an empty list.
        If builder.Children Is Nothing OrElse builder.Children.Count = 0 Then
            _Children = NoChildren
        Else
            ' Compare, GetHashCode and Child dereference every child, so a Nothing child is
            ' refused here rather than failing later.
            If builder.Children.Contains(Nothing) Then
                Throw New ArgumentException("A child is Nothing.", NameOf(builder))
            End If
            ' The children are copied into a new array, so later changes to the builder's list
            ' cannot reach this object.
            _Children = Array.AsReadOnly(builder.Children.ToArray())
        End If
    End Sub

    ''' <summary>
    ''' Freezes one of the builder's string lists into a read only list (shares the empty one
    ''' when absent).
    ''' </summary>
    Private Shared Function Freeze(items As List(Of String), what As String) As IReadOnlyList(Of String)
        ' A list set to Nothing on the builder counts as absent. Every object with no items shares
        ' the one empty list.
        If items Is Nothing OrElse items.Count = 0 Then Return NoStrings
        ' The whole build fails on a Nothing item; it is never silently dropped.
        If items.Contains(Nothing) Then Throw New ArgumentException($"An item of {what} is Nothing.", what)
        Return Array.AsReadOnly(items.ToArray())
    End Function

    Public ReadOnly Property Kind As ObixKind

    Public ReadOnly Property Name As String

    Public ReadOnly Property Href As String

    Public ReadOnly Property Rid As String

    ''' <summary>
    ''' The contracts this object is an instance of (the <c>is</c> attribute, space separated in
    ''' the document and here as a list); empty when absent.
    ''' </summary>
    Public ReadOnly Property [Is] As IReadOnlyList(Of String)

    ''' <summary>
    ''' The <c>of</c> attribute as a list (list and feed only); empty when absent.
    ''' </summary>
    Public ReadOnly Property [Of] As IReadOnlyList(Of String)

    ''' <summary>
    ''' The <c>in</c> attribute on a link object as a list; empty when absent.
    ''' </summary>
    Public ReadOnly Property [In] As IReadOnlyList(Of String)

    ''' <summary>
    ''' The <c>out</c> attribute on a link object as a list; empty when absent.
    ''' </summary>
    Public ReadOnly Property [Out] As IReadOnlyList(Of String)

    ''' <summary>
    ''' The <c>ts</c> attribute on a time series object as a list; empty when absent.
    ''' </summary>
    Public ReadOnly Property Ts As IReadOnlyList(Of String)

    ''' <summary>
    ''' The <c>val</c> attribute; <c>Nothing</c> when absent. This is the raw string;
    ''' <see cref="BoolValue"/>, <see cref="IntValue"/> and <see cref="RealValue"/> give it as a
    ''' parsed number or truth value.
    ''' </summary>
    Public ReadOnly Property Val As String

    Public ReadOnly Property IsNull As Boolean

    Public ReadOnly Property Display As String

    Public ReadOnly Property DisplayName As String

    Public ReadOnly Property Icon As String

    Public ReadOnly Property Min As String

    Public ReadOnly Property Max As String

    Public ReadOnly Property Precision As Integer?

    Public ReadOnly Property Range As String

    Public ReadOnly Property Status As String

    Public ReadOnly Property Tz As String

    Public ReadOnly Property Unit As String

    Public ReadOnly Property Writable As Boolean?

    ''' <summary>
    ''' The complete children list. Shared immutable empty list if no children were carried.
    ''' </summary>
    Public ReadOnly Property Children As IReadOnlyList(Of ObixObject)

    ''' <summary>
    ''' Returns the direct subobject named <paramref name="childName"/> or <c>Nothing</c> if no
    ''' subobject is present with that name.
    ''' </summary>
    ''' <remarks>Matches the <see cref="Name"/> exactly and case sensitively (ordinal comparison).
    ''' Direct children only, not recursive.</remarks>
    ''' <param name="childName">The value of the <c>name</c> attribute to look for.</param>
    ''' <returns>The first direct child with that name, or <c>Nothing</c>.</returns>
    Public Function Child(childName As String) As ObixObject
        For Each candidate In [Children]
            ' The first match wins when several children share a name. A childName of Nothing
            ' finds the first child without a name.
            If String.Equals(candidate.Name, childName, StringComparison.Ordinal) Then Return candidate
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The <c>val</c> interpreted as a truth value ("true"/"false" or "1"/"0", exact and case
    ''' sensitive), or <c>Nothing</c> when missing or not one of these values.
    ''' </summary>
    Public ReadOnly Property BoolValue As Boolean?
        Get
            Return ParseBool([Val])
        End Get
    End Property

    ''' <summary>
    ''' The <c>val</c> interpreted as a <c>Long</c> integer, or <c>Nothing</c> when missing or not
    ''' a whole number (<c>"1.5"</c> gives <c>Nothing</c>).
    ''' </summary>
    Public ReadOnly Property IntValue As Long?
        Get
            Return ParseInt([Val])
        End Get
    End Property

    ''' <summary>
    ''' The <c>val</c> interpreted as a <c>Double</c> real number, including the oBIX
    ''' <c>INF</c>/<c>-INF</c>/<c>NaN</c>, or <c>Nothing</c> when missing or unparseable.
    ''' </summary>
    Public ReadOnly Property RealValue As Double?
        Get
            Return ParseReal([Val])
        End Get
    End Property


    ''' <summary>
    ''' Interprets an attribute value (text) as truth value: <c>Nothing</c> when it is no recognised truth value,
    ''' otherwise <c>True</c> for <c>true</c> or <c>1</c> and <c>False</c> for <c>false</c> or <c>0</c>,
    ''' case sensitive, after trimming surrounding white space.
    ''' </summary>
    Friend Shared Function ParseBool(text As String) As Boolean?
        ' Trimming accepts " true ", while "True", "yes" and absent text all give Nothing.
        Select Case text?.Trim()
            Case "true", "1" : Return True
            Case "false", "0" : Return False
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Interprets an attribute value (text) as <c>Long</c> integer: <c>Nothing</c> when the text is
    ''' not a valid parseable integer. When parseable returns the value.
    ''' </summary>
    Friend Shared Function ParseInt(text As String) As Long?
        Dim parsed As Long
        ' NumberStyles.Integer allows surrounding white space and a leading sign, but no decimal
        ' point or separators. Text outside the Long range, such as "9223372036854775808", gives
        ' Nothing instead of throwing.
        If text IsNot Nothing AndAlso Long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
            Return parsed
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' oBIX mandates a locale independent text format (the decimal separator is a dot) for values.
    ''' This function interprets an attribute value as <c>Double</c> number: <c>Nothing</c> when the
    ''' text is not a valid parsable number. When it is parseable returns the parsed number value.
    ''' </summary>
    Friend Shared Function ParseReal(text As String) As Double?
        If text Is Nothing Then Return Nothing
        Dim trimmed As String = text.Trim()
        Select Case trimmed
            ' The special names match exactly after trimming. "inf" or "Inf" falls through and is
            ' rejected by the filter below.
            Case "INF" : Return Double.PositiveInfinity
            Case "-INF" : Return Double.NegativeInfinity
            Case "NaN" : Return Double.NaN
            Case Else
                If trimmed.Length = 0 Then Return Nothing
                ' Only bare number characters are accepted; anything else is not an oBIX real.
                For Each ch In trimmed
                    ' This filter rejects forms that Double.TryParse would otherwise take, such as
                    ' "Infinity", so only the oBIX spellings above name a non-finite value.
                    If Not Char.IsAsciiDigit(ch) AndAlso ch <> "+"c AndAlso ch <> "-"c AndAlso ch <> "."c AndAlso
                       ch <> "e"c AndAlso ch <> "E"c Then Return Nothing
                Next
                Dim real As Double
                ' Float allows a sign, a decimal point and an exponent, so "1e3" gives 1000 and
                ' "-.5" gives -0.5. An exponent too large for a Double, such as "1e400", gives
                ' infinity rather than Nothing.
                If Double.TryParse(trimmed, NumberStyles.Float, CultureInfo.InvariantCulture, real) Then Return real
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Returns a mutable copy of this object which can be edited and then made into a new
    ''' object instance with <see cref="ObixObjectBuilder.Build"/>, leaving this one unchanged.
    ''' </summary>
    Public Function ToBuilder() As ObixObjectBuilder
        ' The string lists are copied into the builder's own lists, so editing the builder leaves
        ' this object unchanged. The children are the same immutable instances.
        Dim builder As New ObixObjectBuilder(Kind) With {
            .Name = [Name], .Href = [Href], .Rid = [Rid], .Val = [Val], .IsNull = [IsNull],
            .Display = [Display], .DisplayName = [DisplayName], .Icon = [Icon], .Min = [Min], .Max = [Max],
            .Precision = [Precision], .Range = [Range], .Status = [Status], .Tz = [Tz], .Unit = [Unit], .Writable = [Writable]}
        builder.[Is].AddRange([Is])
        builder.[Of].AddRange([Of])
        builder.[In].AddRange([In])
        builder.Out.AddRange([Out])
        builder.Ts.AddRange([Ts])
        builder.Children.AddRange([Children])
        Return builder
    End Function

    ''' <summary>
    ''' Creates a <c>Nil</c> object: an object of kind <c>Obj</c> whose <see cref="ObixObject.IsNull"/>
    ''' is set.
    ''' </summary>
    ''' <returns>The immutable nil object</returns>
    Public Shared Function CreateNil() As ObixObject
        ' Every nil carries the same attributes, so all nils are equal to each other.
        Return (New ObixObjectBuilder(ObixKind.Obj) With {.IsNull = True}).Build()
    End Function

    ''' <summary>
    ''' Reports the first point where <paramref name="actual"/> does not match
    ''' <paramref name="expected"/> as a path into the object structure followed by what differs and
    ''' by what, or <c>Nothing</c> when the two are equal.
    ''' </summary>
    Public Shared Function FirstDifference(expected As ObixObject, actual As ObixObject) As String
        If expected Is Nothing AndAlso actual Is Nothing Then Return Nothing
        If expected Is Nothing Then Return "/: expected no object, actual one"
        If actual Is Nothing Then Return "/: expected an object, actual none"
        Dim difference As String = Compare(expected, actual)
        ' Compare returns a path without the root slash. An attribute difference on the root
        ' itself comes out as "/: name expected "a", actual "b"".
        Return If(difference Is Nothing, Nothing, "/" & difference)
    End Function

    ''' <summary>
    ''' Compares one object <paramref name="e"/> (expected) to another object <paramref name="a"/> (actual),
    ''' attribute by attribute and child by child (recursive) in a fixed order.
    ''' Reports what differs and by what on the first difference found, or <c>Nothing</c> when they are equal.
    ''' </summary>
    Private Shared Function Compare(e As ObixObject, a As ObixObject) As String
        ' Subtrees shared by both trees, such as children carried over by ToBuilder, are skipped
        ' without walking them.
        If ReferenceEquals(e, a) Then Return Nothing
        ' Kind is checked first, so a kind mismatch hides any other difference.
        If e.Kind <> a.Kind Then Return Differs("kind", ObixKinds.ToName(e.Kind), ObixKinds.ToName(a.Kind))
        Dim difference As String = Same("name", e.Name, a.Name)
        If difference Is Nothing Then difference = Same("href", e.Href, a.Href)
        If difference Is Nothing Then difference = Same("rid", e.Rid, a.Rid)
        If difference Is Nothing Then difference = SameList("is", e.[Is], a.[Is])
        If difference Is Nothing Then difference = SameList("of", e.[Of], a.[Of])
        If difference Is Nothing Then difference = SameList("in", e.[In], a.[In])
        If difference Is Nothing Then difference = SameList("out", e.[Out], a.[Out])
        If difference Is Nothing Then difference = SameList("ts", e.Ts, a.Ts)
        If difference Is Nothing Then difference = Same("val", e.Val, a.Val)
        If difference Is Nothing AndAlso e.IsNull <> a.IsNull Then
            difference = Differs("null", e.IsNull.ToString(), a.IsNull.ToString())
        End If
        If difference Is Nothing Then difference = Same("display", e.Display, a.Display)
        If difference Is Nothing Then difference = Same("displayName", e.DisplayName, a.DisplayName)
        If difference Is Nothing Then difference = Same("icon", e.Icon, a.Icon)
        If difference Is Nothing Then difference = Same("min", e.Min, a.Min)
        If difference Is Nothing Then difference = Same("max", e.Max, a.Max)
        ' Precision and Writable are compared as invariant text. Both absent compare equal, and an
        ' absent value against a present one shows as none.
        If difference Is Nothing Then difference = Same("precision", e.Precision?.ToString(CultureInfo.InvariantCulture), a.Precision?.ToString(CultureInfo.InvariantCulture))
        If difference Is Nothing Then difference = Same("range", e.Range, a.Range)
        If difference Is Nothing Then difference = Same("status", e.Status, a.Status)
        If difference Is Nothing Then difference = Same("tz", e.Tz, a.Tz)
        If difference Is Nothing Then difference = Same("unit", e.Unit, a.Unit)
        If difference Is Nothing Then difference = Same("writable", e.Writable?.ToString(), a.Writable?.ToString())
        ' Children are visited only when every attribute matches, and the first difference ends
        ' the whole comparison.
        If difference IsNot Nothing Then Return difference
        ' Children are compared pairwise over the shorter list before the counts are checked. A
        ' child inserted in the middle reports the shifted pair, while a missing trailing child
        ' reports ": children expected "3 children", actual "2 children"".
        For position = 0 To Math.Min(e.Children.Count, a.Children.Count) - 1
            difference = Compare(e.Children(position), a.Children(position))
            ' The path uses the expected child's name and position, and an unnamed child shows as
            ' just [position]. Example: val "1" against "2" in the third child, named temp, gives
            ' "/temp[2]/: val expected "1", actual "2"".
            If difference IsNot Nothing Then Return $"{e.Children(position).Name}[{position}]/{difference}"
        Next
        If e.Children.Count <> a.Children.Count Then
            Return Differs("children", $"{e.Children.Count} children", $"{a.Children.Count} children")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing when <paramref name="e"/> (expected) and <paramref name="a"/> (actual) are equal on
    ''' <paramref name="attribute"/>, else a clause naming the difference. String comparing is
    ''' exact and case sensitive, with no culture dependence.
    ''' </summary>
    Private Shared Function Same(attribute As String, e As String, a As String) As String
        ' Ordinal comparison also tells absent text from empty text, shown as none and ""
        ' respectively.
        Return If(String.Equals(e, a, StringComparison.Ordinal), Nothing, Differs(attribute, e, a))
    End Function

    ''' <summary>
    ''' Nothing when the two lists are element for element equal on <paramref name="attribute"/>, otherwise a clause naming the difference.
    ''' </summary>
    Private Shared Function SameList(attribute As String, e As IReadOnlyList(Of String), a As IReadOnlyList(Of String)) As String
        ' Order counts, so an is of "a b" and one of "b a" differ. The lists are joined with
        ' spaces for the message.
        Return If(e.SequenceEqual(a, StringComparer.Ordinal), Nothing, Differs(attribute, String.Join(" ", e), String.Join(" ", a)))
    End Function


    ''' <summary>
    ''' The expected/actual wording for <paramref name="attribute"/>, quoted, with <c>none</c> for an absent
    ''' string.
    ''' </summary>
    Private Shared Function Differs(attribute As String, e As String, a As String) As String
        Return $": {attribute} expected {Quote(e)}, actual {Quote(a)}"
    End Function

    ''' <summary>
    ''' Puts quotes around present text, else <c>none</c>.
    ''' </summary>
    Private Shared Function Quote(text As String) As String
        ' Absent text is left unquoted so it cannot be confused with the actual text "none", which
        ' appears quoted.
        Return If(text Is Nothing, "none", """" & text & """")
    End Function

    ''' <summary>
    ''' Value equality: two objects are equal when they are identical in all attributes, the <c>val</c>
    ''' included, recursively in all parts of their children.
    ''' </summary>
    Public Overloads Function Equals(other As ObixObject) As Boolean Implements IEquatable(Of ObixObject).Equals
        If other Is Nothing Then Return False
        If ReferenceEquals(Me, other) Then Return True
        ' This early exit is correct only because GetHashCode hashes nothing that Compare ignores.
        ' An attribute that is hashed but not compared would make equal objects unequal, so both
        ' methods must change together.
        If GetHashCode() <> other.GetHashCode() Then Return False
        Return Compare(Me, other) Is Nothing
    End Function

    ''' <inheritdoc/>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Anything that is not an ObixObject, including Nothing, is unequal.
        Return Equals(TryCast(obj, ObixObject))
    End Function

    ''' <summary>
    ''' Hash over every attribute and the children, so that equal objects have equal hash codes.
    ''' The hash is computed once and cached; <c>0</c> marks "not yet computed", so a computed
    ''' <c>0</c> is stored as <c>1</c>.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If _hash = 0 Then
            Dim hash As New HashCode()
            hash.Add(Kind)
            hash.Add(IsNull)
            For Each text As String In {[Name], [Href], [Rid], [Val], [Display], [DisplayName], [Icon], [Min], [Max],
                              [Range], [Status], [Tz], [Unit]}
                hash.Add(text, StringComparer.Ordinal)
            Next
            For Each list In {[Is], [Of], [In], [Out], [Ts]}
                ' The count keeps list boundaries apart. An is of ["x"] with an empty of then
                ' hashes differently from an empty is with an of of ["x"], which would otherwise
                ' feed the same sequence.
                hash.Add(list.Count)
                For Each value In list
                    hash.Add(value, StringComparer.Ordinal)
                Next
            Next
            hash.Add([Precision])
            hash.Add([Writable])
            hash.Add([Children].Count)
            For Each childObject In [Children]
                ' Each child's hash is cached on the child, so rehashing a parent does not walk
                ' its whole subtree again.
                hash.Add(childObject.GetHashCode())
            Next
            Dim h As Integer = hash.ToHashCode()
            _hash = If(h = 0, 1, h)
        End If
        Return _hash
    End Function
End Class

End Namespace
