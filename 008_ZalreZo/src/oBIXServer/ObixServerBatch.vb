Imports System.Globalization
Imports ZalreZo.oBIXCore

Namespace oBIXServer

    ''' <summary>
    ''' POST of a BatchIn list, answered with a BatchOut list. Each item is an obix:Read, obix:Write or
    ''' obix:Invoke taken at its href. The reads between the writes and invokes are served together,
    ''' and the BatchOut items are the results, in the order of the items.
    ''' </summary>
    Friend NotInheritable Class ObixServerBatch

        'The message of a tag read that cannot be served.
        Private Const CouldNotReadTag As String = "The server could not read the tag."

        ''' <summary>
        ''' Only shared members are used, so no instance is ever made.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The batch POST. Every item gets a result; an item that cannot be served gets an error
        ''' object. Reads are served in runs between the Writes and Invokes, and the writes and
        ''' invokes are run as they are met, all against one tag tree.
        ''' </summary>
        Friend Shared Function Post(target As ObixServerTarget, request As ObixServerRequest, rootSegment As String, body As ObixObject, engine As ObixServerEngine, encoding As ObixEncoding) As ObixServerResponse
            ArgumentNullException.ThrowIfNull(target, "target")
            ArgumentNullException.ThrowIfNull(request, "request")
            ArgumentNullException.ThrowIfNull(engine, "engine")
            Dim version As ObixVersion = target.Version

            'No body, or one that is not a BatchIn, is refused.
            If body Is Nothing Then
                ' Batch failures come back as an err object with status 200, not as an HTTP error
                ' status.
                Return ObixServerHandler.ErrAnswer(200, Nothing, "The POST has no body.", version, encoding)
            ElseIf body.Kind <> ObixKind.List OrElse Not body.[Is].Contains("obix:BatchIn") Then
                Return ObixServerHandler.ErrAnswer(200, Nothing, "The body is not a BatchIn.", version, encoding)
            End If

            'A batch over the engine's item cap is refused in full.
            Dim items As IReadOnlyList(Of ObixObject) = body.Children
            ' An empty BatchIn gives a zero-length array and an empty BatchOut.
            Dim results(items.Count - 1) As ObixObject
            Dim maxItems As Integer = engine.MaxBatchItems
            ' Nothing runs when the batch is over the cap. Every item still gets its own refusal,
            ' so the BatchOut has one child per BatchIn item.
            If items.Count > maxItems Then
                Dim message As String = "The batch has more items than this server's limit of " & maxItems.ToString(CultureInfo.InvariantCulture) & "."
                For index As Integer = 0 To items.Count - 1
                    Dim refusal As ObixObject = Refused(Nothing, message, version, encoding)
                    results(index) = AtVal(refusal, items(index))
                Next
                Return ObixServerHandler.ObjectAnswer(BatchOut(results), version, encoding)
            End If

            'The reads are served in runs between the writes and invokes, all in this one tree.
            Dim tree As New ObixServerTree(engine, request.User)
            Dim runStart As Integer = 0
            ' The loop runs one step past the last item on purpose. At index = items.Count it
            ' flushes the last run of reads. Without that extra step, reads after the final Write
            ' or Invoke, or a batch of reads only, would get no result.
            For index As Integer = 0 To items.Count
                Dim kind As String = If(index < items.Count, KindOf(items(index)), Nothing)
                If index = items.Count OrElse kind = "obix:Write" OrElse kind = "obix:Invoke" Then
                    ' The reads before a Write or Invoke are served before it runs, so they see
                    ' the state from before it. The run covers runStart up to, but not including,
                    ' index.
                    ReadRun(items, runStart, index, results, request, rootSegment, version, engine, encoding, tree)
                    If index < items.Count Then
                        Dim ownHref As Boolean = False
                        Dim answer As ObixObject = WriteItem(items(index), kind, request, rootSegment, version, engine, encoding, tree, ownHref)
                        ' A successful watch make keeps the watch's own href. Every other result,
                        ' errors included, takes the item's href.
                        results(index) = If(ownHref, answer, AtVal(answer, items(index)))
                        runStart = index + 1
                    End If
                End If
            Next
            Return ObixServerHandler.ObjectAnswer(BatchOut(results), version, encoding)
        End Function


        ''' <summary>
        ''' The operation a batch item carries in Is: obix:Read, obix:Write or obix:Invoke; Nothing
        ''' when the item is not an obix:uri or carries none of these.
        ''' </summary>
        Private Shared Function KindOf(item As ObixObject) As String
            ' Items other than obix:uri carry no operation, so they are refused as unsupported.
            If item.Kind <> ObixKind.Uri Then Return Nothing
            For Each contract As String In item.[Is]
                If contract = "obix:Read" OrElse contract = "obix:Write" OrElse contract = "obix:Invoke" Then Return contract
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' A batch item's result with the item's own href set on it; an item with no href gives a
        ''' result with no href.
        ''' </summary>
        Private Shared Function AtVal(result As ObixObject, item As ObixObject) As ObixObject
            'The result's href is the item's own href.
            Dim builder As ObixObjectBuilder = result.ToBuilder()
            ' A null item has no href to give, so the result gets none.
            builder.Href = If(item.IsNull, Nothing, item.Val)
            Return builder.Build()
        End Function

        ''' <summary>
        ''' The BatchOut holding the results: an obix:list with Is obix:BatchOut and Of obix:obj, its
        ''' children the results, in order.
        ''' </summary>
        Private Shared Function BatchOut(results As ObixObject()) As ObixObject
            'A BatchOut's Of is always obix:obj.
            Dim builder As New ObixObjectBuilder(ObixKind.List)
            builder.[Is].Add("obix:BatchOut")
            builder.[Of].Add("obix:obj")
            For Each result As ObixObject In results
                builder.Children.Add(result)
            Next
            Return builder.Build()
        End Function

        ''' <summary>
        ''' An item's own request: the batch request's scheme, authority, user and session, with the
        ''' given method, toward the item's href.
        ''' </summary>
        Friend Shared Function RequestFor(request As ObixServerRequest, method As String, val As String) As ObixServerRequest
            ' Only the method and target change. The user and session carry over, so each item
            ' runs as the batch's caller.
            Return New ObixServerRequest() With {
                .Method = method,
                .Scheme = request.Scheme,
                .Authority = request.Authority,
                .RawTarget = val,
                .User = request.User,
                .Session = request.Session
            }
        End Function

        ''' <summary>
        ''' A batch item's target, by the item's own href against the tag tree. Nothing when the item
        ''' has no href, the tree cannot be read or no object has the href, with the failure beside it.
        ''' </summary>
        Private Shared Function TargetOf(item As ObixObject, itemRequest As ObixServerRequest, rootSegment As String, version As ObixVersion, engine As ObixServerEngine, encoding As ObixEncoding, tree As ObixServerTree, ByRef failure As ObixObject) As ObixServerTarget
            failure = Nothing
            'An item with no href has no target.
            If item.IsNull OrElse String.IsNullOrEmpty(item.Val) Then
                failure = Refused(Nothing, "The batch item has no href.", version, encoding)
                Return Nothing
            End If
            Dim tgt As ObixServerTarget
            Try
                tgt = ObixServerHandler.Resolve(itemRequest, version, rootSegment, engine, tree)
            Catch itemError As Exception
                ' A resolve failure is logged and turned into this item's refusal. The rest of the
                ' batch goes on.
                engine.LogError("The tag tree could not be read for a batch item's href: " & itemError.Message)
                failure = Refused(Nothing, "The server could not read the tag tree.", version, encoding)
                Return Nothing
            End Try
            'An href no object has is a BadUriErr.
            If tgt Is Nothing Then failure = Refused("obix:BadUriErr", "No object has this href.", version, encoding)
            'A target's standing watch has its lease renewed.
            tgt?.Watch?.Renew(engine.LeaseClock)
            Return tgt
        End Function

        ''' <summary>
        ''' A batch Write or Invoke item, at the item's href: a Write puts its in, an Invoke posts its
        ''' in. An Invoke of a batch is refused. ownHref is set when an Invoke made a watch, whose
        ''' result then keeps its own href.
        ''' </summary>
        Private Shared Function WriteItem(item As ObixObject, kind As String, request As ObixServerRequest, rootSegment As String, version As ObixVersion, engine As ObixServerEngine, encoding As ObixEncoding, tree As ObixServerTree, ByRef ownHref As Boolean) As ObixObject
            Dim isWrite As Boolean = (kind = "obix:Write")
            ' A Write is sent as a PUT and an Invoke as a POST, each toward the item's href.
            Dim itemRequest As ObixServerRequest = RequestFor(request, If(isWrite, "PUT", "POST"), item.Val)
            'An item whose href is no target gets its own failure, not the whole batch.
            Dim failure As ObixObject = Nothing
            Dim tgt As ObixServerTarget = TargetOf(item, itemRequest, rootSegment, version, engine, encoding, tree, failure)
            If tgt Is Nothing Then Return failure
            Dim input As ObixObject = item.Child("in")
            If isWrite Then Return ObixServerWrites.Put(tgt, itemRequest, input, engine, encoding, "The Write item has no in.").Root
            'An Invoke item posts its in to its href.
            If tgt.Kind = ObixServerTargetKind.Batch Then Return Refused("obix:UnsupportedErr", "A batch item may not invoke batch.", version, encoding)
            Dim answer As ObixObject = ObixServerWrites.Post(tgt, itemRequest, rootSegment, input, engine, encoding, "The Invoke item has no in.").Root
            'A watch made by an Invoke keeps its own href.
            ownHref = tgt.Kind = ObixServerTargetKind.WatchMake AndAlso answer.Kind <> ObixKind.Err
            Return answer
        End Function

        ''' <summary>
        ''' True for the target kinds whose reads are batched: the tag and its range, write point and
        ''' alarm limit views.
        ''' </summary>
        Private Shared Function IsTagKind(kind As ObixServerTargetKind) As Boolean
            Return kind = ObixServerTargetKind.Tag OrElse kind = ObixServerTargetKind.TagRange OrElse kind = ObixServerTargetKind.TagWritePoint OrElse kind = ObixServerTargetKind.TagAlarmLimit
        End Function

        ''' <summary>
        ''' A run of Read items. The tags they name are looked up together, each tag once under its
        ''' full name, and their points read in one call. When the tags cannot be looked up, every tag
        ''' item of the run is refused.
        ''' </summary>
        Private Shared Sub ReadRun(items As IReadOnlyList(Of ObixObject), fromIndex As Integer, toIndex As Integer, results As ObixObject(), request As ObixServerRequest, rootSegment As String, version As ObixVersion, engine As ObixServerEngine, encoding As ObixEncoding, tree As ObixServerTree)
            If toIndex <= fromIndex Then Return
            'The tag items are gathered, the rest are answered on their own.
            Dim targets(toIndex - fromIndex - 1) As ObixServerTarget
            Dim requests(toIndex - fromIndex - 1) As ObixServerRequest
            Dim tagNames As New List(Of String)
            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
            For i As Integer = fromIndex To toIndex - 1
                Dim item As ObixObject = items(i)
                ' Writes and Invokes split the runs, so a non-Read item here carries no known
                ' operation, or is not an obix:uri.
                If KindOf(item) <> "obix:Read" Then
                    results(i) = AtVal(Refused("obix:UnsupportedErr", "The batch item is not a Read, Write or Invoke.", version, encoding), item)
                    Continue For
                End If
                Dim readRequest As ObixServerRequest = RequestFor(request, "GET", item.Val)
                Dim failure As ObixObject = Nothing
                Dim itemTarget As ObixServerTarget = TargetOf(item, readRequest, rootSegment, version, engine, encoding, tree, failure)
                If itemTarget Is Nothing Then
                    results(i) = AtVal(failure, item)
                ElseIf itemTarget.Kind = ObixServerTargetKind.HistoryDownload Then
                    'A CSV download is a stream, not an object.
                    results(i) = AtVal(Refused("obix:UnsupportedErr", "A CSV download is not an oBIX object; GET its href.", version, encoding), item)
                ElseIf IsTagKind(itemTarget.Kind) Then
                    targets(i - fromIndex) = itemTarget
                    requests(i - fromIndex) = readRequest
                    Dim fullName As String = ObixServerTags.FullName(itemTarget.GroupRef, itemTarget.TagName)
                    ' The dedupe uses ordinal comparison, so names differing only in case count as
                    ' different tags. Each full name is looked up once, however many items name
                    ' it.
                    If seen.Add(fullName) Then tagNames.Add(fullName)
                Else
                    ' Targets that are not tags are answered one by one, at once, and are left out
                    ' of the grouped read.
                    Dim answer As ObixServerResponse = ObixServerHandler.AnswerGet(itemTarget, readRequest, engine, encoding)
                    results(i) = AtVal(answer.Root, item)
                End If
            Next
            ' A run with no tag items makes no engine call.
            If tagNames.Count = 0 Then Return

            'The point infos of the run's tags, looked up together.
            Dim infos As IReadOnlyDictionary(Of String, ObixServerPointInfo) = Nothing
            Try
                infos = engine.PointInfos(request.User, tagNames)
                ' A Nothing answer is logged here and leaves infos Nothing. Every tag item of the
                ' run is then refused, the same as after an exception.
                If infos Is Nothing Then engine.LogError("A batch's tags could not be read: the engine gave no answer.")
            Catch readError As Exception
                engine.LogError("A batch's tags could not be read: " & readError.Message)
                infos = Nothing
            End Try
            ' The starts and counts slots line up with the targets slots. Each Tag item owns a
            ' slice of pointNames. For example, tag A with 2 points and tag B with 3 give starts 0
            ' and 2, counts 2 and 3, and 5 names in all. A slot that stays at zero reads nothing.
            Dim starts(targets.Length - 1) As Integer
            Dim counts(targets.Length - 1) As Integer
            Dim pointNames As New List(Of String)
            If infos IsNot Nothing Then
                'The points each tag item reads, in one list.
                For i As Integer = 0 To targets.Length - 1
                    Dim target As ObixServerTarget = targets(i)
                    ' Only plain Tag targets read points. Range, write point and alarm limit views
                    ' are answered from the info alone.
                    If target Is Nothing OrElse target.Kind <> ObixServerTargetKind.Tag Then Continue For
                    Dim fullName As String = ObixServerTags.FullName(target.GroupRef, target.TagName)
                    Dim info As ObixServerPointInfo = Nothing
                    ' A tag missing from infos keeps a count of 0 and reads no points. Its item
                    ' still reaches AnswerTag, with a Nothing info.
                    If infos.TryGetValue(fullName, info) AndAlso info IsNot Nothing Then
                        ' Each item appends its own names, even for a tag already seen. Two Reads
                        ' of one tag therefore get two separate slices.
                        Dim names As IReadOnlyList(Of String) = ObixServerPoints.ReadNamesOf(fullName, info)
                        starts(i) = pointNames.Count
                        counts(i) = names.Count
                        pointNames.AddRange(names)
                    End If
                Next
            End If

            Dim readings As IReadOnlyList(Of ObixServerReading) = Nothing
            Dim readFailed As Boolean = False
            If pointNames.Count > 0 Then
                Try
                    readings = engine.Read(request.User, pointNames)
                    ' A Nothing answer and a short answer fail the same way as an exception. Every
                    ' Tag item of the run is then refused.
                    If readings Is Nothing OrElse readings.Count < pointNames.Count Then
                        engine.LogError("A batch's points could not be read: the engine gave too few readings.")
                        readFailed = True
                    End If
                Catch readError As Exception
                    engine.LogError("A batch's points could not be read: " & readError.Message)
                    readFailed = True
                End Try
            End If
            'Every tag item of the run is answered from the one read's readings.
            For i As Integer = 0 To targets.Length - 1
                Dim target As ObixServerTarget = targets(i)
                If target Is Nothing Then Continue For
                Dim item As ObixObject = items(fromIndex + i)
                If infos Is Nothing Then
                    'Without the tags' infos, every tag item of the run is refused.
                    results(fromIndex + i) = AtVal(Refused(Nothing, CouldNotReadTag, version, encoding), item)
                Else
                    'The tag's info, if any.
                    Dim info As ObixServerPointInfo = Nothing
                    infos.TryGetValue(ObixServerTags.FullName(target.GroupRef, target.TagName), info)
                    Dim tagReadings As ObixServerReading() = Nothing
                    ' A non-Tag view is still answered when the point read failed, because it
                    ' needs only the info. Its tagReadings stays Nothing.
                    If info IsNot Nothing AndAlso target.Kind = ObixServerTargetKind.Tag Then
                        If readFailed Then
                            'A tag whose points could not be read has no value to answer.
                            results(fromIndex + i) = AtVal(Refused(Nothing, CouldNotReadTag, version, encoding), item)
                            Continue For
                        End If
                        ' When counts(i) is 0, this makes an empty array.
                        tagReadings = New ObixServerReading(counts(i) - 1) {}
                        For n As Integer = 0 To counts(i) - 1
                            ' The slices assume the readings come back one per name, in pointNames
                            ' order. Fewer readings than names is treated as a failed read. Extra
                            ' readings are never used.
                            tagReadings(n) = readings(starts(i) + n)
                        Next
                    End If
                    results(fromIndex + i) = AtVal(ObixServerHandler.AnswerTag(target, requests(i), info, tagReadings, engine, encoding).Root, item)
                End If
            Next
        End Sub

        ''' <summary>
        ''' A batch item's failure: the root of an error answer carrying the contract and message.
        ''' </summary>
        Private Shared Function Refused(contract As String, display As String, version As ObixVersion, encoding As ObixEncoding) As ObixObject
            Return ObixServerHandler.ErrAnswer(200, contract, display, version, encoding).Root
        End Function
    End Class

    ''' <summary>
    ''' The state of a port's listener, as the settings page and the startup log report it: whether
    ''' it runs, and why not.
    ''' </summary>
    Friend NotInheritable Class ObixServerPortState
        ''' <summary>
        ''' The state, a missing problem set to the empty string.
        ''' </summary>
        Friend Sub New(port As Integer, https As Boolean, listening As Boolean, problem As String)
            Me.Port = port
            Me.Https = https
            Me.Listening = listening
            ' Problem is never Nothing, so callers can test it for emptiness.
            Me.Problem = If(problem, "")
        End Sub

        ''' <summary>
        ''' The port.
        ''' </summary>
        Friend ReadOnly Property Port As Integer

        ''' <summary>
        ''' True when the port is secured.
        ''' </summary>
        Friend ReadOnly Property Https As Boolean

        ''' <summary>
        ''' True while the listener is up.
        ''' </summary>
        Friend ReadOnly Property Listening As Boolean

        ''' <summary>
        ''' Why the port does not listen, the empty string when it does.
        ''' </summary>
        Friend ReadOnly Property Problem As String
    End Class

    ''' <summary>
    ''' A certificate choice, for the settings page and the startup log: whether it comes from a
    ''' file, the certificate's subject, thumbprint and end date, or the reason there is none.
    ''' </summary>
    Friend NotInheritable Class ObixServerCertState
        ''' <summary>
        ''' The state, missing strings set to the empty string.
        ''' </summary>
        Friend Sub New(fromFile As Boolean, subject As String, thumbprint As String, notAfter As Date?, problem As String)
            Me.FromFile = fromFile
            Me.Subject = If(subject, "")
            Me.Thumbprint = If(thumbprint, "")
            Me.NotAfter = notAfter
            Me.Problem = If(problem, "")
        End Sub

        ''' <summary>
        ''' Builds the state of a choice.
        ''' </summary>
        Friend Shared Function [Of](choice As ObixServerCertChoice) As ObixServerCertState
            'Without a certificate the state carries the choice's problem.
            If choice.Certificate Is Nothing Then Return New ObixServerCertState(choice.FromFile, "", "", Nothing, choice.Problem)
            Return New ObixServerCertState(choice.FromFile, choice.Certificate.Subject, choice.Certificate.Thumbprint, choice.Certificate.NotAfter, "")
        End Function

        ''' <summary>
        ''' True when a file is chosen.
        ''' </summary>
        Friend ReadOnly Property FromFile As Boolean

        ''' <summary>
        ''' The certificate's subject, empty when there is no certificate.
        ''' </summary>
        Friend ReadOnly Property Subject As String

        ''' <summary>
        ''' The certificate's thumbprint, empty when there is no certificate.
        ''' </summary>
        Friend ReadOnly Property Thumbprint As String

        ''' <summary>
        ''' The certificate's end date, Nothing when there is no certificate.
        ''' </summary>
        Friend ReadOnly Property NotAfter As Date?

        ''' <summary>
        ''' Why there is no certificate, the empty string when there is one.
        ''' </summary>
        Friend ReadOnly Property Problem As String
    End Class

End Namespace
