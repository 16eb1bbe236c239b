Imports System.Collections.Concurrent
Imports System.Threading

Imports ZalreZo.ClassOASProperties
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    '*******************************************************************************************************
    '  Module:         ObixWriteTargets.vb
    '  Description:    Turns the writing tags of a Lobby into write targets.  Each one carries
    '                  a writable object of the remote document - the object a write will change
    '                  and, when the remote object is built of several children, the child the
    '                  value is written into.  The targets are kept by the href of the writable
    '                  object, so a later write can find what to write to without reading
    '                  the document again.
    '*******************************************************************************************************
    Friend NotInheritable Class ObixWriteTargets

        '  The op a writable point is written with.
        Private Const WritePointOp As String = "writePoint"
        '  The names of the children of a writePoint contract.
        Private Const ValueName As String = "value"
        Private Const DurationName As String = "duration"
        '  The prefix of the standard contracts of the oBIX schema.
        Private Const StandardPrefix As String = "obix:"

        '  The oBIX HTTP session this interface does its GETs and POSTs on.
        Private ReadOnly m_Session As IObixTransport
        '  The lobby of the server, whose server is the only one a write may go to.
        Private ReadOnly m_Lobby As ObixLobbyInfo
        '  The ranges already read, reused when the value of a tag is turned.
        Private ReadOnly m_Ranges As ObixRangeCache
        '  Turns a new value into a value object for the remote document.
        Private ReadOnly m_Converter As ObixWriteValueConverter
        Private ReadOnly m_Settings As ObixReadSettings
        '  Counts the errs the server answers with.
        Private ReadOnly m_Counters As ObixDriverCounters
        '  The writable objects of the tags, by the href of the writable object.
        Private ReadOnly m_Targets As New ConcurrentDictionary(Of String, ObixWriteTarget)(StringComparer.Ordinal)
        '  The contracts already read, by the href without its fragment, because a server
        '  answers many ops with one contract.
        Private ReadOnly m_Contracts As New ConcurrentDictionary(Of String, ContractDocument)(StringComparer.Ordinal)
        Private ReadOnly m_Lock As New Object
        '  Whether a batch may be used.  It is given up when the server refuses to take one.
        Private m_UseBatch As Boolean

        '  The document of a contract, the root of the document the contract lives in and
        '  the address the document is read at.
        Private NotInheritable Class ContractDocument
            Public ReadOnly Root As ObixObject
            Public ReadOnly BaseUri As Uri

            Public Sub New(ByVal root As ObixObject, ByVal baseUri As Uri)
                Me.Root = root
                Me.BaseUri = baseUri
            End Sub
        End Class

        '  What was found of a contract: the contract the in of an op names, the root of
        '  its document and the address of the document, or why it was not found.

        Private NotInheritable Class ContractFound
            ''' <summary>
            ''' When Failed is set, the other fields are left empty.
            ''' </summary>
            Public Contract As ObixObject
            Public Root As ObixObject
            Public BaseUri As Uri
            Public Failed As ObixWriteAction
        End Class

        Friend Sub New(ByVal session As IObixTransport, ByVal lobby As ObixLobbyInfo, ByVal ranges As ObixRangeCache,
                       ByVal settings As ObixReadSettings, ByVal useBatch As Boolean, Optional ByVal counters As ObixDriverCounters = Nothing)
            Me.m_Session = session
            Me.m_Lobby = lobby
            Me.m_Ranges = ranges
            Me.m_Converter = New ObixWriteValueConverter(ranges)
            Me.m_Settings = settings
            ' Without a BatchUri on the lobby, batches are never used, whatever useBatch asks.
            Me.m_UseBatch = useBatch AndAlso lobby.BatchUri IsNot Nothing
            Me.m_Counters = If(counters, New ObixDriverCounters())
        End Sub

        '  True while reads may be done as a batch.

        Friend ReadOnly Property UsesBatch As Boolean
            Get
                ' m_UseBatch is read and cleared from concurrent writes, so it is only touched
                ' under m_Lock.
                SyncLock Me.m_Lock
                    Return Me.m_UseBatch
                End SyncLock
            End Get
        End Property

        '  Forgets the writable object of a href and the contracts its ops named, so the
        '  next write reads them again.

        Friend Sub Drop(ByVal href As String)
            Dim uri As Uri = Nothing
            If Me.CheckHref(href, uri) Is Nothing Then
                Dim target As ObixWriteTarget = Nothing
                ' The contracts named by the dropped target's ops are resolved against that
                ' target's base before they are removed.
                If Me.m_Targets.TryRemove(ObixReplies.KeyOf(uri), target) Then
                    For Each child As ObixObject In target.Addressed.Children
                        If child.Kind = ObixKind.Op Then
                            For Each contract As String In child.[In]
                                Dim contractUri As Uri = ObixHrefs.Resolve(target.BaseUri, contract)
                                ' Standard obix: contracts and fragment contracts are never read
                                ' into m_Contracts by href, so only other hrefs are removed. A
                                ' contract key still in use by another target is dropped too and
                                ' read again when needed.
                                If contractUri IsNot Nothing AndAlso Not contract.StartsWith(StandardPrefix, StringComparison.Ordinal) Then
                                    Dim removed As ContractDocument = Nothing
                                    Me.m_Contracts.TryRemove(ContractKey(contractUri), removed)
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End Sub

        '************************************************************************************
        ' Called from:   The interface, at a block of writes.
        ' Calls:         CheckHref, ReadAsync, BuildAsync
        '
        ' Description:   Finds the writable object of every href, reading the tags that
        '                are not known yet, and builds what will change the remote object
        '                of every write.  An href that can't be written gets a failed
        '                action, the others a ready one.
        '************************************************************************************
        Friend Async Function PrepareAsync(ByVal writes As IReadOnlyList(Of ObixWriteRequest), ByVal ct As CancellationToken) As Task(Of ObixWriteAction())
            ' An entry that is still Nothing after the check is a write whose href passed.
            ' Anything else is already its failed action.
            Dim ours(writes.Count - 1) As ObixWriteAction
            Dim keys(writes.Count - 1) As String
            Dim found As New Dictionary(Of String, ObixWriteTarget)(StringComparer.Ordinal)
            Dim failed As New Dictionary(Of String, ObixWriteAction)(StringComparer.Ordinal)

            '  The hrefs already known are kept, the others are read.

            Dim unknown As New Dictionary(Of String, Uri)(StringComparer.Ordinal)
            Dim i As Integer
            For i = 0 To writes.Count - 1
                Dim uri As Uri = Nothing
                ours(i) = Me.CheckHref(writes(i).Href, uri)
                If ours(i) Is Nothing Then
                    ' Duplicate hrefs in one block share a key, so the dictionary reads each one
                    ' only once and every write of it gets the same target.
                    keys(i) = ObixReplies.KeyOf(uri)
                    Dim existing As ObixWriteTarget = Nothing
                    If Me.m_Targets.TryGetValue(keys(i), existing) Then
                        found(keys(i)) = existing
                    Else
                        unknown(keys(i)) = uri
                    End If
                End If
            Next

            '  The tags that are not known yet are read.

            Await Me.ReadAsync(unknown.Values.ToList(), found, failed, ct).ConfigureAwait(False)
            For i = 0 To writes.Count - 1
                If ours(i) Is Nothing Then
                    Dim reason As ObixWriteAction = Nothing
                    ' Every key handed to ReadAsync comes back in found or in failed, so the
                    ' lookup of found below cannot miss; failed is checked first and wins.
                    If Not failed.TryGetValue(keys(i), reason) Then
                        ours(i) = Await Me.BuildAsync(writes(i), found(keys(i)), ct).ConfigureAwait(False)
                    Else
                        ours(i) = reason
                    End If
                End If
            Next
            Return ours
        End Function

        '************************************************************************************
        ' Called from:   The interface, after a block of writes.
        ' Calls:         ReadAsync
        '
        ' Description:   Reads the objects of the hrefs again and gives for every href
        '                either the object read now or the reason the read failed.
        '************************************************************************************
        Friend Async Function ReadAgainAsync(ByVal hrefs As IReadOnlyList(Of String), ByVal ct As CancellationToken) As Task(Of ObixWriteReadback())
            ' This always reads the hrefs, even the ones cached, and Keep replaces the cached
            ' targets with what is read now.
            Dim keys(hrefs.Count - 1) As String
            Dim wrong(hrefs.Count - 1) As ObixWriteAction
            Dim unknown As New Dictionary(Of String, Uri)(StringComparer.Ordinal)
            For i = 0 To hrefs.Count - 1
                Dim uri As Uri = Nothing
                wrong(i) = Me.CheckHref(hrefs(i), uri)
                If wrong(i) Is Nothing Then
                    keys(i) = ObixReplies.KeyOf(uri)
                    unknown(keys(i)) = uri
                End If
            Next
            Dim found As New Dictionary(Of String, ObixWriteTarget)(StringComparer.Ordinal)
            Dim failed As New Dictionary(Of String, ObixWriteAction)(StringComparer.Ordinal)
            Await Me.ReadAsync(unknown.Values.ToList(), found, failed, ct).ConfigureAwait(False)
            Dim readbacks(hrefs.Count - 1) As ObixWriteReadback
            For i = 0 To hrefs.Count - 1
                Dim target As ObixWriteTarget = Nothing
                If wrong(i) IsNot Nothing Then
                    readbacks(i) = New ObixWriteReadback With {.Reason = wrong(i).Reason}
                Else
                    ' The failed lookup relies on every key landing in found or in failed.
                    readbacks(i) = If(found.TryGetValue(keys(i), target),
                                      New ObixWriteReadback With {.Target = target},
                                      New ObixWriteReadback With {.Reason = failed(keys(i)).Reason})
                End If
            Next
            Return readbacks
        End Function

        '  True when the answer of a read carries a document.

        Private Shared Function HasDocument(ByVal reply As ObixResponse) As Boolean
            Return reply.Succeeded AndAlso reply.Document IsNot Nothing
        End Function

        '  The result of a reply that did not get a document.

        Private Shared Function ResultOfRead(ByVal reply As ObixResponse) As Integer
            ' A reply that succeeded yet carried no document gets 20, not the result of the reply.
            Return If(reply.Succeeded, 20, ObixWriteResults.ResultOf(reply))
        End Function

        '  What went wrong with a reply that did not get a document.

        Private Shared Function Trouble(ByVal reply As ObixResponse) As String
            Return If(reply.Succeeded, "the answer was empty", ObixReplies.Describe(reply))
        End Function

        '  Fails every href of a batch.

        Private Shared Sub FailChunk(ByVal chunk As List(Of Uri), ByVal result As Integer, ByVal reason As String, ByVal failed As Dictionary(Of String, ObixWriteAction))
            For Each uri As Uri In chunk
                failed(ObixReplies.KeyOf(uri)) = ObixWriteAction.Failed(result, reason)
            Next
        End Sub

        '  Takes the BatchOut answer of a batch read.  An answer with one result for every
        '  href asked is taken in order, a different answer by the hrefs of its results;
        '  the hrefs not answered go to rest.

        Private Sub TakeAnswer(ByVal chunk As List(Of Uri), ByVal reply As ObixResponse,
                               ByVal found As Dictionary(Of String, ObixWriteTarget),
                               ByVal failed As Dictionary(Of String, ObixWriteAction),
                               ByVal rest As List(Of Uri))

            Dim root As ObixObject = reply.Document.Root
            Dim doc As Uri = ObixReplies.BaseOf(reply)
            ' Example: 3 hrefs asked and 3 results come back, so result i goes to href i. If only
            ' 2 come back, each is matched by its href, and the href left over goes to rest to be
            ' read with its own GET.
            If root.Children.Count = chunk.Count Then
                '  An answer the same length as the question answers it in the same order.
                For i As Integer = 0 To chunk.Count - 1
                    Me.Take(chunk(i), root.Children(i), root, ObixWriteTargets.ResultBase(doc, root.Children(i), chunk(i)), found, failed)
                Next
                Return
            End If

            '  Otherwise each result is matched to the href it names, relative to the
            '  document of the answer.

            Dim asked As Dictionary(Of String, Uri) = chunk.ToDictionary(Function(uri) ObixReplies.KeyOf(uri), StringComparer.Ordinal)
            For Each result As ObixObject In root.Children
                ' A result with no usable href cannot be matched and is passed over.
                Dim resultUri As Uri = ObixWriteTargets.ResultBase(doc, result, Nothing)
                Dim uri As Uri = Nothing
                ' Removing the matched href means a second result for the same href is skipped,
                ' and only the hrefs no result named are left for rest.
                If resultUri IsNot Nothing AndAlso asked.Remove(ObixReplies.KeyOf(resultUri), uri) Then
                    Me.Take(uri, result, root, resultUri, found, failed)
                End If
            Next
            rest.AddRange(asked.Values)
        End Sub

        '  The address of a result: its own href when it gives one, otherwise the href asked.

        Private Shared Function ResultBase(ByVal baseUri As Uri, ByVal result As ObixObject, ByVal asked As Uri) As Uri
            ' A result href that doesn't resolve falls back to the href asked, which is Nothing
            ' when matching by href.
            Return If(String.IsNullOrEmpty(result.Href), asked, If(ObixHrefs.Resolve(baseUri, result.Href), asked))
        End Function

        '  Keeps the writable object of a href found in an answer, or fails the href with
        '  the reason of an err.

        Private Sub Take(ByVal uri As Uri, ByVal result As ObixObject, ByVal root As ObixObject, ByVal baseUri As Uri,
                         ByVal found As Dictionary(Of String, ObixWriteTarget), ByVal failed As Dictionary(Of String, ObixWriteAction))
            If result.Kind = ObixKind.Err Then
                Me.m_Counters.Error()
                failed(ObixReplies.KeyOf(uri)) = ObixWriteAction.Failed(ObixWriteResults.ResultOfErr(result), "the read of " & uri.PathAndQuery & " was answered with an err: " & result.Display)
                Return
            End If
            ' A target found in a batch keeps the BatchOut root as its document root and the
            ' result's own address as its base.
            Me.Keep(uri, New ObixWriteTarget(result, root, baseUri), found)
        End Sub

        '  Keeps the writable object of a href read from the document, so a later
        '  write can find it without reading the document again.

        Private Sub Keep(ByVal uri As Uri, ByVal target As ObixWriteTarget, ByVal found As Dictionary(Of String, ObixWriteTarget))
            Me.m_Targets(ObixReplies.KeyOf(uri)) = target
            found(ObixReplies.KeyOf(uri)) = target
        End Sub

        '  The server would not take a batch, so batches are given up for good.

        Friend Sub RefuseBatch(ByVal reply As ObixResponse)
            SyncLock Me.m_Lock
                ' The check and the clear are made under the lock, so when several callers are
                ' refused at once only the first one logs. The log is written after the lock is
                ' let go.
                If Not Me.m_UseBatch Then Return
                Me.m_UseBatch = False
            End SyncLock
            Me.m_Session.Log.Error("oBIX driver interface " & Me.m_Session.InterfaceName & ": warning, the server refused a batch, using one request per item from now on: " & ObixReplies.Describe(reply))
        End Sub

        '  Nothing when a href is a URI on the Lobby's server, otherwise what was wrong with it.

        Private Function CheckHref(ByVal href As String, ByRef uri As Uri) As ObixWriteAction
            If String.IsNullOrEmpty(href) Then Return ObixWriteAction.Failed(21, "the tag has no oBIX href")
            uri = ObixHrefs.Resolve(Me.m_Lobby.LobbyUri, href)
            If uri Is Nothing Then Return ObixWriteAction.Failed(21, "the href " & href & " is not a URI")
            ' Every href must resolve to the Lobby's server, so a write or read never goes to
            ' another host. Bad hrefs get 21.
            If Not ObixHrefs.SameServer(Me.m_Lobby.LobbyUri, uri) Then Return ObixWriteAction.Failed(21, "the href " & href & " is not on the Lobby's server")
            Return Nothing
        End Function

        '  Nothing when the href of a part of a target is a URI on the Lobby's server,
        '  otherwise what was wrong with it.

        Private Function CheckTarget(ByVal href As String, ByVal target As ObixWriteTarget, ByVal what As String, ByRef uri As Uri) As ObixWriteAction
            If String.IsNullOrEmpty(href) Then Return ObixWriteAction.Failed(21, what & " has no href")
            ' The parts of a target resolve against the address the target was read from, not
            ' against the lobby.
            uri = ObixHrefs.Resolve(target.BaseUri, href)
            If uri Is Nothing Then Return ObixWriteAction.Failed(21, "the href of " & what & ", " & href & ", is not a URI")
            If Not ObixHrefs.SameServer(Me.m_Lobby.LobbyUri, uri) Then Return ObixWriteAction.Failed(21, "the href of " & what & ", " & href & ", is not on the Lobby's server")
            Return Nothing
        End Function

        Private Shared Function NoContract(ByVal result As Integer, ByVal reason As String) As ContractFound
            Return New ContractFound With {.Failed = ObixWriteAction.Failed(result, reason)}
        End Function

        '  The key of a contract document, its address without the fragment.

        Private Shared Function ContractKey(ByVal uri As Uri) As String
            ' GetLeftPart(UriPartial.Query) keeps the scheme, the host, the path and the query and
            ' drops the fragment. For example, /c?q#a and /c?q#b share the key /c?q, so the two
            ' ops read one document.
            Return uri.GetLeftPart(UriPartial.Query)
        End Function

        Private Shared Function NoPlace(ByVal contract As String) As ObixWriteAction
            Return ObixWriteAction.Failed(20, "the op's in, " & contract & ", has no place for a value")
        End Function

        '  A primitive holding only the value.

        Private Shared Function Bare(ByVal value As ObixWriteValue) As ObixObject
            ' Only the kind and the value are set, with no name or href.
            Return (New ObixObjectBuilder(value.Kind) With {.Val = value.Val}).Build()
        End Function

        '  A child of a contract filled with a value.

        Private Shared Function Filled(ByVal child As ObixObject, ByVal value As ObixWriteValue) As ObixObject
            ' The filled child keeps everything else of the contract child. Its kind is set to the
            ' value's kind, it is marked not null, and its children are dropped.
            Dim builder As ObixObjectBuilder = child.ToBuilder()
            builder.Kind = value.Kind
            builder.Val = value.Val
            builder.IsNull = False
            builder.Children.Clear()
            Return builder.Build()
        End Function

        '************************************************************************************
        ' Called from:   PrepareAsync, ReadAgainAsync
        ' Calls:         BatchAsync, Keep
        '
        ' Description:   Reads the objects of the hrefs, as batches while the server takes
        '                them, the rest one request each.
        '************************************************************************************
        Private Async Function ReadAsync(ByVal unknown As List(Of Uri), ByVal found As Dictionary(Of String, ObixWriteTarget),
                                         ByVal failed As Dictionary(Of String, ObixWriteAction), ByVal ct As CancellationToken) As Task
            Dim rest As List(Of Uri) = unknown
            ' A single href is always read with a plain GET, never as a batch.
            If unknown.Count > 1 AndAlso Me.UsesBatch Then
                rest = Await Me.BatchAsync(unknown, found, failed, ct).ConfigureAwait(False)
            End If
            For Each uri As Uri In rest
                Dim reply As ObixResponse = Await Me.m_Session.GetAsync(uri.AbsoluteUri, ct).ConfigureAwait(False)
                If HasDocument(reply) Then
                    ' An object read by itself is its own document root.
                    Me.Keep(uri, New ObixWriteTarget(reply.Document.Root, reply.Document.Root, ObixReplies.BaseOf(reply)), found)
                Else
                    failed(ObixReplies.KeyOf(uri)) = ObixWriteAction.Failed(ResultOfRead(reply), "a read of " & uri.PathAndQuery & " failed: " & Trouble(reply))
                End If
            Next
        End Function

        '  Reads the hrefs in batches of at most the items of a request.  Returns the hrefs
        '  a batch did not answer, and all that are left when the server refuses batches.

        Private Async Function BatchAsync(ByVal unknown As List(Of Uri), ByVal found As Dictionary(Of String, ObixWriteTarget),
                                          ByVal failed As Dictionary(Of String, ObixWriteAction), ByVal ct As CancellationToken) As Task(Of List(Of Uri))
            Dim rest As New List(Of Uri)
            Dim done As Integer = 0
            Do While done < unknown.Count
                ' Batches are checked again on every pass, because this loop or another caller may
                ' have refused them since the last chunk.
                If Not Me.UsesBatch Then
                    rest.AddRange(unknown.Skip(done))
                    Exit Do
                End If
                ' At most MaxItemsPerRequest hrefs go in one batch, and never fewer than one, so a
                ' setting of zero or less cannot give an empty chunk that loops forever. With 7
                ' hrefs and a setting of 3 the chunks are 3, 3 and 1.
                Dim chunk As List(Of Uri) = unknown.GetRange(done, Math.Min(Math.Max(1, Me.m_Settings.MaxItemsPerRequest), unknown.Count - done))
                Dim reply As ObixResponse = Await Me.m_Session.PostAsync(Me.m_Lobby.BatchUri.AbsoluteUri, ObixPollReader.BatchIn(chunk.Select(Function(uri) uri.PathAndQuery)), ct).ConfigureAwait(False)
                ' A refused chunk is not counted as done, so the next pass finds batches off and
                ' sends it, with all after it, to rest to be read one request each.
                If ObixPollReader.IsUnsupported(reply) Then
                    Me.RefuseBatch(reply)
                Else
                    done += chunk.Count
                    If Not reply.Succeeded Then
                        Dim result As Integer = ObixWriteResults.ResultOf(reply)
                        ' A 21 from a failed batch becomes 20 for every href in it. Other results
                        ' are kept as they are.
                        FailChunk(chunk, If(result = 21, 20, result), "a batch read failed: " & ObixReplies.Describe(reply), failed)
                    ElseIf reply.Document Is Nothing OrElse reply.Document.Root.Kind <> ObixKind.List Then
                        FailChunk(chunk, 20, "the answer to a batch read is not a BatchOut", failed)
                    Else
                        Me.TakeAnswer(chunk, reply, found, failed, rest)
                    End If
                End If
            Loop
            Return rest
        End Function

        '  Builds the write of a tag by the method the tag asks for, or by what the
        '  object offers when the tag leaves it open.

        Private Async Function BuildAsync(ByVal write As ObixWriteRequest, ByVal target As ObixWriteTarget, ByVal ct As CancellationToken) As Task(Of ObixWriteAction)
            Dim primitive As ObixObject = ObixValueConverter.FindValueObject(target.Addressed, write.ValueChild)
            ' An err in place of the value primitive is taken as no primitive.
            If primitive IsNot Nothing AndAlso primitive.Kind = ObixKind.Err Then primitive = Nothing
            ' A method the tag names is used as it is, with no fallback when it fails. Any other
            ' method falls through to what the object offers.
            Select Case write.Method
                Case ClassFENREVELProperties.oBIXWriteMethods.PutValue
                    Return Await Me.PutAsync(write, target, primitive, ct).ConfigureAwait(False)
                Case ClassFENREVELProperties.oBIXWriteMethods.Operation
                    Return Await Me.OpAsync(write, target, primitive, write.Operation, ct).ConfigureAwait(False)
                Case ClassFENREVELProperties.oBIXWriteMethods.WritePoint
                    Return Await Me.OpAsync(write, target, primitive, WritePointOp, ct).ConfigureAwait(False)
            End Select
            ' A WritablePoint with a writePoint op is written through the op before a PUT is
            ' tried.
            If ObixContracts.Implements(target.Addressed, "obix:WritablePoint") AndAlso target.FindOp(WritePointOp) IsNot Nothing Then
                Return Await Me.OpAsync(write, target, primitive, WritePointOp, ct).ConfigureAwait(False)
            End If
            ' Only a primitive marked writable is PUT to.
            If primitive IsNot Nothing AndAlso primitive.Writable = True Then
                Return Await Me.PutAsync(write, target, primitive, ct).ConfigureAwait(False)
            End If
            Return ObixWriteAction.Failed(24, "the object has no writePoint op and no writable primitive")
        End Function

        '  A PUT of the value to the value primitive.

        Private Async Function PutAsync(ByVal write As ObixWriteRequest, ByVal target As ObixWriteTarget, ByVal primitive As ObixObject, ByVal ct As CancellationToken) As Task(Of ObixWriteAction)
            If primitive Is Nothing Then Return ObixWriteAction.Failed(24, "the object has no value primitive")
            Dim uri As Uri = Nothing
            ' A value primitive that is the addressed object itself and has no href is PUT to the
            ' address the object was read from.
            Dim wrong As ObixWriteAction = Me.CheckTarget(If(primitive Is target.Addressed AndAlso String.IsNullOrEmpty(primitive.Href), target.BaseUri.AbsoluteUri, primitive.Href), target, "the value primitive", uri)
            If wrong IsNot Nothing Then Return wrong
            Dim value As ObixWriteValue = Await Me.ConvertAsync(write, primitive, target.DocumentRoot, target.BaseUri, ct).ConfigureAwait(False)
            ' A converted value with no Val means the conversion failed, and its Result and Reason
            ' say why.
            If value.Val Is Nothing Then Return ObixWriteAction.Failed(value.Result, value.Reason)
            Return ObixWriteAction.Ready(uri, False, Bare(value), value)
        End Function

        '  A POST to an op of the object, with the in its contract asks for.

        Private Async Function OpAsync(ByVal write As ObixWriteRequest, ByVal target As ObixWriteTarget, ByVal primitive As ObixObject, ByVal name As String, ByVal ct As CancellationToken) As Task(Of ObixWriteAction)
            Dim op As ObixObject = target.FindOp(name)
            If op Is Nothing Then Return ObixWriteAction.Failed(24, "the object has no op named " & name)
            Dim uri As Uri = Nothing
            Dim wrong As ObixWriteAction = Me.CheckTarget(op.Href, target, "the op " & name, uri)
            If wrong IsNot Nothing Then Return wrong
            ' An op with no in gets a POST with no body, and so does an op whose in is obix:Nil.
            If op.[In].Count = 0 Then Return ObixWriteAction.Ready(uri, True, Nothing, Nothing)
            If op.[In].Count > 1 Then Return ObixWriteAction.Failed(20, "the op " & name & " asks for several contracts at once")
            Dim contract As String = op.[In](0)
            If String.Equals(contract, "obix:Nil", StringComparison.Ordinal) Then Return ObixWriteAction.Ready(uri, True, Nothing, Nothing)
            If String.Equals(contract, "obix:WritePointIn", StringComparison.Ordinal) Then
                Return Await Me.WritePointInAsync(write, target, primitive, uri, ct).ConfigureAwait(False)
            End If
            ' The text after the prefix of any other standard contract is parsed as a kind. If it
            ' doesn't parse or isn't a value kind, the write fails with 20.
            If contract.StartsWith(StandardPrefix, StringComparison.Ordinal) Then
                Return Await Me.PrimitiveInAsync(write, target, primitive, contract, uri, ct).ConfigureAwait(False)
            End If
            Dim found As ContractFound = Await Me.FindContractAsync(contract, target, ct).ConfigureAwait(False)
            If found.Failed IsNot Nothing Then Return found.Failed
            Return Await Me.ContractInAsync(write, target, primitive, contract, found, uri, ct).ConfigureAwait(False)
        End Function

        '  The in of a writePoint op: a WritePointIn holding the value.

        Private Async Function WritePointInAsync(ByVal write As ObixWriteRequest, ByVal target As ObixWriteTarget, ByVal primitive As ObixObject, ByVal uri As Uri, ByVal ct As CancellationToken) As Task(Of ObixWriteAction)
            If primitive Is Nothing Then Return ObixWriteAction.Failed(24, "the object has no value primitive")
            Dim value As ObixWriteValue = Await Me.ConvertAsync(write, primitive, target.DocumentRoot, target.BaseUri, ct).ConfigureAwait(False)
            If value.Val Is Nothing Then Return ObixWriteAction.Failed(value.Result, value.Reason)
            Dim body As New ObixObjectBuilder(ObixKind.Obj)
            body.[Is].Add("obix:WritePointIn")
            body.Children.Add((New ObixObjectBuilder(value.Kind) With {.Name = ValueName, .Val = value.Val}).Build())
            Return ObixWriteAction.Ready(uri, True, body.Build(), value)
        End Function

        '  The in of an op that is a standard primitive contract: the value alone.

        Private Async Function PrimitiveInAsync(ByVal write As ObixWriteRequest, ByVal target As ObixWriteTarget, ByVal primitive As ObixObject, ByVal contract As String, ByVal uri As Uri, ByVal ct As CancellationToken) As Task(Of ObixWriteAction)
            Dim kind As ObixKind
            If Not ObixKinds.TryParse(contract.Substring(StandardPrefix.Length), kind) OrElse Not ObixValueConverter.IsValueKind(kind) Then
                Return ObixWriteAction.Failed(20, "the op's in, " & contract & ", has no place for a value")
            End If
            ' The primitive shapes the conversion only when it has the kind the contract asks for.
            ' Otherwise a blank object of that kind is used.
            Dim shape As ObixObject = If(primitive IsNot Nothing AndAlso primitive.Kind = kind, primitive, (New ObixObjectBuilder(kind)).Build())
            Dim value As ObixWriteValue = Await Me.ConvertAsync(write, shape, target.DocumentRoot, target.BaseUri, ct).ConfigureAwait(False)
            If value.Val Is Nothing Then Return ObixWriteAction.Failed(value.Result, value.Reason)
            Return ObixWriteAction.Ready(uri, True, Bare(value), value)
        End Function

        '  Finds the contract an op's in names, in the target's document for a fragment,
        '  otherwise in the document at its href, read once and kept.

        Private Async Function FindContractAsync(ByVal href As String, ByVal target As ObixWriteTarget, ByVal ct As CancellationToken) As Task(Of ContractFound)
            ' A fragment-only in is searched first under the addressed object, then in its
            ' document, with no read.
            If href.StartsWith("#", StringComparison.Ordinal) Then
                Dim inDocument As ObixObject = If(ObixHrefs.FindFragment(target.Addressed, href), ObixHrefs.FindFragment(target.DocumentRoot, href))
                If inDocument Is Nothing Then Return NoContract(20, "the op's in, " & href & ", is not in its document")
                Return New ContractFound With {.Contract = inDocument, .Root = target.DocumentRoot, .BaseUri = target.BaseUri}
            End If
            Dim uri As Uri = ObixHrefs.Resolve(target.BaseUri, href)
            If uri Is Nothing Then Return NoContract(20, "the op's in, " & href & ", is not a URI")
            If Not ObixHrefs.SameServer(Me.m_Lobby.LobbyUri, uri) Then Return NoContract(20, "the op's in, " & href & ", is not on the Lobby's server")
            Dim key As String = ContractKey(uri)
            Dim document As ContractDocument = Nothing
            If Not Me.m_Contracts.TryGetValue(key, document) Then
                ' The document is read once per key, without the fragment. Only a document that
                ' was read is stored, so a failed read is tried again next time. Two calls may
                ' read the same key, and the later store replaces the earlier.
                Dim reply As ObixResponse = Await Me.m_Session.GetAsync(key, ct).ConfigureAwait(False)
                If Not HasDocument(reply) Then
                    Dim result As Integer = ResultOfRead(reply)
                    ' Only 23 and 7 are passed on. Any other read failure becomes 20.
                    If result <> 23 AndAlso result <> 7 Then result = 20
                    Return NoContract(result, "the op's in, " & href & ", could not be read: " & Trouble(reply))
                End If
                document = New ContractDocument(reply.Document.Root, ObixReplies.BaseOf(reply))
                Me.m_Contracts(key) = document
            End If
            ' A contract href with no fragment names the whole document.
            Dim contract As ObixObject = If(String.IsNullOrEmpty(uri.Fragment), document.Root, ObixHrefs.FindFragment(document.Root, uri.Fragment))
            If contract Is Nothing Then Return NoContract(20, "the op's in, " & href & ", is not in its document")
            Return New ContractFound With {.Contract = contract, .Root = document.Root, .BaseUri = document.BaseUri}
        End Function

        '  The in of an op built from its contract: the value child filled with the value,
        '  the duration child with the duration of the write, the other children as they are.

        Private Async Function ContractInAsync(ByVal write As ObixWriteRequest, ByVal target As ObixWriteTarget, ByVal primitive As ObixObject, ByVal contract As String,
                                               ByVal found As ContractFound, ByVal uri As Uri, ByVal ct As CancellationToken) As Task(Of ObixWriteAction)
            If found.Contract.Kind <> ObixKind.Obj Then Return NoPlace(contract)
            Dim valueChild As ObixObject = found.Contract.Child(ValueName)
            If valueChild Is Nothing Then Return NoPlace(contract)
            Dim value As ObixWriteValue
            ' A value child of a value kind is converted against the contract, in the contract's
            ' document. An obj value child takes the target's primitive as its shape.
            If ObixValueConverter.IsValueKind(valueChild.Kind) Then
                value = Await Me.ConvertAsync(write, valueChild, found.Root, found.BaseUri, ct).ConfigureAwait(False)
            ElseIf valueChild.Kind = ObixKind.Obj AndAlso primitive IsNot Nothing Then
                value = Await Me.ConvertAsync(write, primitive, target.DocumentRoot, target.BaseUri, ct).ConfigureAwait(False)
            Else
                Return NoPlace(contract)
            End If
            If value.Val Is Nothing Then Return ObixWriteAction.Failed(value.Result, value.Reason)
            Dim durationChild As ObixObject = found.Contract.Child(DurationName)
            Dim duration As ObixWriteValue = Nothing
            ' The duration is filled only for a positive duration and a contract with a duration
            ' child. Otherwise the duration child goes as the contract gives it.
            If write.DurationSeconds > 0 AndAlso durationChild IsNot Nothing Then
                Select Case durationChild.Kind
                    Case ObixKind.Int, ObixKind.Real, ObixKind.Reltime
                        ' The seconds are converted as an Integer against the duration child, with
                        ' no local enum.
                        duration = Me.m_Converter.Convert(write.DurationSeconds, ClassFENREVELProperties.DataType.Integer, durationChild, found.Root, found.BaseUri, Nothing)
                        If duration.Val Is Nothing Then Return ObixWriteAction.Failed(duration.Result, duration.Reason)
                    Case Else
                        Return ObixWriteAction.Failed(20, "the duration in " & contract & " can't hold a time")
                End Select
            End If
            Dim body As New ObixObjectBuilder(ObixKind.Obj)
            ' The is names the contract as the op wrote it, not resolved.
            body.[Is].Add(contract)
            For Each child As ObixObject In found.Contract.Children
                ' The children are picked by reference, so only the contract's own value and
                ' duration children are filled. The others are copied as they stand.
                If child Is valueChild Then
                    body.Children.Add(Filled(child, value))
                ElseIf child Is durationChild AndAlso duration IsNot Nothing Then
                    body.Children.Add(Filled(child, duration))
                Else
                    body.Children.Add(child)
                End If
            Next
            Return ObixWriteAction.Ready(uri, True, body.Build(), value)
        End Function

        '  Turns the value of a write for a shape, reading the range the shape needs
        '  when it is not known yet.

        Private Async Function ConvertAsync(ByVal write As ObixWriteRequest, ByVal shape As ObixObject, ByVal root As ObixObject, ByVal baseUri As Uri, ByVal ct As CancellationToken) As Task(Of ObixWriteValue)
            Dim value As ObixWriteValue = Me.m_Converter.Convert(write.Value, write.DataType, shape, root, baseUri, write.LocalEnum)
            Dim rangeUri As Uri = value.NeedsRange
            If rangeUri Is Nothing Then Return value
            ' When the converter needs a range it does not know yet, the range is read and the
            ' value is converted again.
            Dim reply As ObixResponse = Await Me.m_Session.GetAsync(rangeUri.AbsoluteUri, ct).ConfigureAwait(False)
            If HasDocument(reply) Then
                Me.m_Ranges.Add(rangeUri, reply.Document.Root)
            ElseIf Not ObixHttpSession.MayCure(reply) Then
                Me.m_Ranges.AddMissing(rangeUri)
            End If
            value = Me.m_Converter.Convert(write.Value, write.DataType, shape, root, baseUri, write.LocalEnum)
            If value.NeedsRange Is Nothing Then Return value
            ' If the range is still needed after the read, the write fails with 23 when the read
            ' gave 23 and with 20 otherwise.
            Return New ObixWriteValue With {.Result = If(ObixWriteResults.ResultOf(reply) = 23, 23, 20), .Reason = "the range " & rangeUri.AbsoluteUri & " could not be read: " & Trouble(reply)}
        End Function

    End Class

End Namespace
