' Builds oBIX envelope objects and parses a received root object back into a message record. Each
' envelope is an obj whose is list names one contract, with a rid, an href and at most one body.
' The builders throw on bad arguments. Parse reports every rejection through Problem and leaves
' IsValid false, keeping the kind and rid whenever they could be read so a caller can still answer
' the right request. A lobby, whether bare or wrapped in a rid-less Response or Update, is
' surfaced as its own Lobby kind.
Imports System.Globalization

Namespace oBIXCore
Public NotInheritable Class ObixWsMessage

    Public Const ResponseContract As String = "obix:Response"

    Public Const UpdateContract As String = "obix:Update"

    ''' <summary>
    ''' Parse tests every entry rather than stopping at the first match. A root naming two of these
    ''' contracts is therefore rejected instead of being resolved by list order.
    ''' </summary>
    Private Shared ReadOnly Envelopes As IReadOnlyList(Of KeyValuePair(Of String, ObixWsMessageKind)) =
        Array.AsReadOnly({
            New KeyValuePair(Of String, ObixWsMessageKind)("obix:Read", ObixWsMessageKind.Read),
            New KeyValuePair(Of String, ObixWsMessageKind)("obix:Write", ObixWsMessageKind.Write),
            New KeyValuePair(Of String, ObixWsMessageKind)("obix:Invoke", ObixWsMessageKind.Invoke),
            New KeyValuePair(Of String, ObixWsMessageKind)(ResponseContract, ObixWsMessageKind.Response),
            New KeyValuePair(Of String, ObixWsMessageKind)(UpdateContract, ObixWsMessageKind.Update)})

    Public Shared Function Read(rid As Integer, href As String) As ObixObject
        Return Envelope("obix:Read", rid, RequireHref(href), Nothing)
    End Function

    Public Shared Function Write(rid As Integer, href As String, value As ObixObject) As ObixObject
        ArgumentNullException.ThrowIfNull(value, NameOf(value))
        Return Envelope("obix:Write", rid, RequireHref(href), value)
    End Function

    Public Shared Function Invoke(rid As Integer, href As String, Optional input As ObixObject = Nothing) As ObixObject
        Return Envelope("obix:Invoke", rid, RequireHref(href), input)
    End Function

    Public Shared Function Response(rid As Integer, body As ObixObject) As ObixObject
        ArgumentNullException.ThrowIfNull(body, NameOf(body))
        Return Envelope(ResponseContract, rid, Nothing, body)
    End Function

    ''' <summary>
    ''' Unlike the other builders, an Update carries no rid or href, only the body.
    ''' </summary>
    Public Shared Function Update(body As ObixObject) As ObixObject
        ArgumentNullException.ThrowIfNull(body, NameOf(body))
        Dim envelope As New ObixObjectBuilder(ObixKind.Obj)
        envelope.Is.Add(UpdateContract)
        envelope.Children.Add(body)
        Return envelope.Build()
    End Function

    Public Shared Function Parse(root As ObixObject) As ObixWsMessage
        If root Is Nothing Then Return Failed(Nothing, Nothing, "the message is empty")

        ' The lobby test runs before the envelope test, so a bare lobby is accepted even if it
        ' also names an envelope contract.
        If ObixContracts.Implements(root, "obix:Lobby") Then
            Return New ObixWsMessage(ObixWsMessageKind.Lobby, Nothing, Nothing, root, Nothing)
        End If

        Dim found As List(Of KeyValuePair(Of String, ObixWsMessageKind)) =
            Envelopes.Where(Function(e) ObixContracts.Implements(root, e.Key)).ToList()
        If found.Count = 0 Then
            ' The rid is still read here so the failure can be matched to its request, while Kind
            ' stays Nothing.
            Return Failed(Nothing, ReadRid(root.Rid), "the message is not an envelope: its is names none of " & _
                          String.Join(", ", Envelopes.Select(Function(e) e.Key)))
        End If
        If found.Count > 1 Then
            Return Failed(Nothing, ReadRid(root.Rid), "the message names more than one envelope: " & _
                          String.Join(", ", found.Select(Function(e) e.Key)))
        End If

        Dim kind As ObixWsMessageKind = found(0).Value
        Dim contract As String = found(0).Key

        ' A rid-less Response or Update wrapping exactly one lobby is unwrapped as a Lobby
        ' message. An obix:Response with rid "7" around a lobby falls through and is parsed as an
        ' ordinary Response.
        If root.Rid Is Nothing AndAlso
           (kind = ObixWsMessageKind.Response OrElse kind = ObixWsMessageKind.Update) AndAlso
           root.Children.Count = 1 AndAlso ObixContracts.Implements(root.Children(0), "obix:Lobby") Then
            Return New ObixWsMessage(ObixWsMessageKind.Lobby, Nothing, Nothing, root.Children(0), Nothing)
        End If

        ' Update is handled before any rid check, so it needs no rid, and a rid it does carry is
        ' dropped from the result.
        If kind = ObixWsMessageKind.Update Then
            If root.Children.Count <> 1 Then _
                Return Failed(kind, Nothing, BodyCount(contract, "one", root.Children.Count))
            Return New ObixWsMessage(kind, Nothing, Nothing, root.Children(0), Nothing)
        End If

        ' Reading the rid first lets the two failures differ: a missing rid gives "has no rid",
        ' while "abc" or "3000000000" (past Int32 range) gives the not-an-xs:int message.
        Dim rid As Integer? = ReadRid(root.Rid)
        If root.Rid Is Nothing Then Return Failed(kind, Nothing, contract & " has no rid")
        If Not rid.HasValue Then _
            Return Failed(kind, Nothing, String.Format("{0} has rid '{1}', which is not an xs:int", contract, root.Rid))

        Dim href As String = Nothing
        ' Only Response may omit the href, so its Href stays Nothing.
        If kind <> ObixWsMessageKind.Response Then
            href = root.Href
            If String.IsNullOrEmpty(href) Then Return Failed(kind, rid, contract & " has no href")
        End If

        Dim bodies As Integer = root.Children.Count
        Select Case kind
            Case ObixWsMessageKind.Read
                If bodies <> 0 Then Return Failed(kind, rid, BodyCount(contract, "no", bodies))
                Return New ObixWsMessage(kind, rid, href, Nothing, Nothing)

            Case ObixWsMessageKind.Invoke
                If bodies > 1 Then Return Failed(kind, rid, BodyCount(contract, "at most one", bodies))
                Dim input As ObixObject = If(bodies = 0, Nothing, root.Children(0))
                ' An op body is unwrapped to its single input. An op with no children means no
                ' input, and an op with two children is rejected.
                If input IsNot Nothing AndAlso input.Kind = ObixKind.Op Then
                    If input.Children.Count > 1 Then
                        Return Failed(kind, rid, String.Format(
                            "{0} has an op with {1} inputs; it takes at most one", contract, input.Children.Count))
                    End If
                    input = If(input.Children.Count = 0, Nothing, input.Children(0))
                End If
                Return New ObixWsMessage(kind, rid, href, input, Nothing)
        End Select

        ' Only Write and Response reach this point, and each needs exactly one body.
        If bodies <> 1 Then Return Failed(kind, rid, BodyCount(contract, "one", bodies))
        Return New ObixWsMessage(kind, rid, href, root.Children(0), Nothing)
    End Function

    Private Shared Function Envelope(contract As String, rid As Integer,
                                     href As String, body As ObixObject) As ObixObject
        ' The rid is written with the invariant culture so ReadRid's invariant parse reads back
        ' the same number.
        Dim builder As New ObixObjectBuilder(ObixKind.Obj) With {
            .Href = href,
            .Rid = rid.ToString(CultureInfo.InvariantCulture)}
        builder.Is.Add(contract)
        If body IsNot Nothing Then builder.Children.Add(body)
        Return builder.Build()
    End Function

    Private Shared Function RequireHref(href As String) As String
        ArgumentNullException.ThrowIfNull(href, NameOf(href))
        ' Rejecting an empty href here matches Parse, which fails any non-Response envelope whose
        ' href is empty.
        If href.Length = 0 Then Throw New ArgumentException("An envelope's href is required.", NameOf(href))
        Return href
    End Function

    Private Shared Function ReadRid(text As String) As Integer?
        Dim rid As Integer
        ' NumberStyles.Integer permits surrounding whitespace and a leading sign, so " -5 " parses
        ' as -5.
        If text IsNot Nothing AndAlso
           Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, rid) Then Return rid
        Return Nothing
    End Function

    Private Shared Function BodyCount(contract As String, expected As String, count As Integer) As String
        Return String.Format("{0} takes {1} body but has {2}", contract, expected, count)
    End Function

    ''' <summary>
    ''' A failure keeps whatever kind and rid were known but never carries an href or body.
    ''' </summary>
    Private Shared Function Failed(kind As ObixWsMessageKind?, rid As Integer?, problem As String) As ObixWsMessage
        Return New ObixWsMessage(kind, rid, Nothing, Nothing, problem)
    End Function

    Public ReadOnly Property Kind As ObixWsMessageKind?

    Public ReadOnly Property Rid As Integer?

    Public ReadOnly Property Href As String

    Public ReadOnly Property Body As ObixObject

    Public ReadOnly Property Problem As String

    Public ReadOnly Property IsValid As Boolean
        Get
            ' Every successful path passes Nothing as the problem, so validity rests on this field
            ' alone.
            Return Problem Is Nothing
        End Get
    End Property

    Private Sub New(kind As ObixWsMessageKind?, rid As Integer?,
                    href As String, body As ObixObject, problem As String)
        Me.Kind = kind
        Me.Rid = rid
        Me.Href = href
        Me.Body = body
        Me.Problem = problem
    End Sub

End Class
End Namespace
