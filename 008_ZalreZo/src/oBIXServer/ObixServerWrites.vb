Imports System.Globalization
Imports ZalreZo.oBIXCore

Namespace oBIXServer
    '  The PUT and POST operations for writing values.

    '  A PUT writes the val of an obix:WritablePoint. A POST writes through
    '  that point's own writePoint operation, or adds members to a watch, or
    '  does the one write step an obix:Alarm leaves unstandardised.
    Friend NotInheritable Class ObixServerWrites
        ''' <summary>
        ''' Built once when the type is first used. The order does not matter, since membership is
        ''' tested with Array.IndexOf, which matches names exactly, case included.
        ''' </summary>
        Private Shared _PointChildren As String() = New String() {"writePoint"}.Concat(
                    ObixServerPoints.LimitChildren).Concat(
                    New String() {"description", "oas_units", "oas_timestamp"
                    }).ToArray()

        '  The children that a normal write by a client may add to, or change
        '  in, an obix:Point without making a failure write a rejection: the
        '  member of obix:WritablePoint, the limits that can be added to an
        '  obix:Point, and the descriptive children many clients send. Any other
        '  child of the written object is assumed to make that object something
        '  it is not, so the write is rejected instead.
        '
        Friend Shared ReadOnly Property PointChildren() As String()
            Get
                Return _PointChildren
            End Get
        End Property

        ''' <summary>
        ''' No instance is ever made; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function [Put](ByVal target As ObixServerTarget, ByVal request As ObixServerRequest, ByVal body As ObixObject, ByVal engine As ObixServerEngine, ByVal encoding As ObixEncoding, Optional ByVal noBody As String = "The PUT has no body.") As ObixServerResponse
            If target Is Nothing Then Throw New ArgumentNullException("target")
            If request Is Nothing Then Throw New ArgumentNullException("request")
            If engine Is Nothing Then Throw New ArgumentNullException("engine")

            Dim v As ObixVersion = target.Version

            '  A member of a watch is changed by a PUT as well.
            If target.Kind = ObixServerTargetKind.WatchMember AndAlso target.Member = "lease" Then
                ' The lease and bufferDelay of a watch are routed before the writability and body
                ' checks, so their handlers get a missing body along with the noBody text and
                ' judge it themselves.
                Return ObixServerWatches.PutLease(target, request, body, engine, encoding, noBody)
            End If
            If target.Kind = ObixServerTargetKind.WatchMember AndAlso target.Member = "bufferDelay" Then
                Return ObixServerWatches.PutBufferDelay(target, request, body, engine, encoding, noBody)
            End If

            '  Only a tag, and the limit of an alarm, is written through here.
            If target.Kind <> ObixServerTargetKind.Tag AndAlso target.Kind <> ObixServerTargetKind.TagAlarmLimit Then
                Return Refused("obix:UnsupportedErr", "This object is not writable.", v, encoding)
            End If
            ' The body is checked only after the kind, so a PUT with no body to an object that is
            ' not writable gets UnsupportedErr, not the no-body text.
            If body Is Nothing Then Return Refused(Nothing, noBody, v, encoding)

            If target.Kind = ObixServerTargetKind.TagAlarmLimit Then Return WriteLimit(target, request, body, engine, encoding)

            Return Write(target, request, body, False, engine, encoding)
        End Function

        Friend Shared Function Post(ByVal target As ObixServerTarget, ByVal request As ObixServerRequest, ByVal rootSegment As String, ByVal body As ObixObject, ByVal engine As ObixServerEngine, ByVal encoding As ObixEncoding, Optional ByVal noBody As String = "The POST has no body.") As ObixServerResponse
            If target Is Nothing Then Throw New ArgumentNullException("target")
            If request Is Nothing Then Throw New ArgumentNullException("request")
            If engine Is Nothing Then Throw New ArgumentNullException("engine")

            ' Making a watch takes no body, so none is passed on.
            If target.Kind = ObixServerTargetKind.WatchMake Then Return ObixServerWatches.PostMake(target, request, engine, encoding)

            If target.Kind = ObixServerTargetKind.WatchMember Then
                ' A watch member not named here falls through the later checks and ends at the
                ' "not served yet" refusal, since its kind is not TagWritePoint.
                Select Case target.Member
                    Case "add" : Return ObixServerWatches.PostAdd(target, request, rootSegment, body, engine, encoding, noBody)
                    Case "remove" : Return ObixServerWatches.PostRemove(target, body, engine, encoding, noBody)
                    Case "pollChanges" : Return ObixServerWatches.PostPoll(target, request, rootSegment, False, engine, encoding)
                    Case "pollRefresh" : Return ObixServerWatches.PostPoll(target, request, rootSegment, True, engine, encoding)
                    Case "delete" : Return ObixServerWatches.PostDelete(target, engine, encoding)
                End Select
            End If

            '  The query of an obix:AlarmSubject, and the ack of an
            '  obix:Alarm's acknowledgeAlarms step.
            If target.Kind = ObixServerTargetKind.AlarmSubjectMember AndAlso target.Member = "query" Then
                Return ObixServerAlarms.PostQuery(target, request, body, engine, encoding)
            End If
            If target.Kind = ObixServerTargetKind.AlarmAck Then Return ObixServerAlarms.PostAck(target, request, body, engine, encoding)

            '  The query of the alarm log.
            If target.Kind = ObixServerTargetKind.AlarmLogQuery Then Return ObixServerAlarmLogs.PostQuery(target, request, body, engine, encoding)

            '  A feed is read by adding it to a watch, not by invoking it on
            '  the alarms or on the history.
            If (target.Kind = ObixServerTargetKind.AlarmSubjectMember AndAlso target.Member = "feed") OrElse
               (target.Kind = ObixServerTargetKind.HistoryMember AndAlso target.Member = "feed") Then
                Return Refused("obix:UnsupportedErr", "A feed is read by adding it to a watch.", target.Version, encoding)
            End If
            '  The query, rollup and append of an obix:History.
            If target.Kind = ObixServerTargetKind.HistoryMember AndAlso target.Member = "query" Then
                Return ObixServerHistories.PostQuery(target, request, body, engine, encoding)
            End If
            If target.Kind = ObixServerTargetKind.HistoryMember AndAlso target.Member = "rollup" Then Return ObixServerHistories.PostRollup(target, request, body, engine, encoding)
            ' An append is handed no body from here.
            If target.Kind = ObixServerTargetKind.HistoryMember AndAlso target.Member = "append" Then Return ObixServerHistories.PostAppend(target, request, engine, encoding)
            '  A CSV download is a GET of the result href, not an operation.
            If target.Kind = ObixServerTargetKind.HistoryDownload Then Return Refused("obix:UnsupportedErr", "A CSV download is not an operation.", target.Version, encoding)

            '  Only the writePoint of an obix:WritablePoint is served here, so
            '  any other contract is declined as unsupported.
            If target.Kind <> ObixServerTargetKind.TagWritePoint Then
                Return Refused("obix:UnsupportedErr", "Invoking an operation is not served yet.", target.Version, encoding)
            End If
            ' As in Put, a missing body is judged only once the target is known to be a
            ' writePoint.
            If body Is Nothing Then Return Refused(Nothing, noBody, target.Version, encoding)

            '  The body is an obj whose value child holds the val.
            Return Write(target, request, body, True, engine, encoding)
        End Function

        '  Writes the val of the tag of a target, and reads it back.
        '
        Private Shared Function Write(ByVal target As ObixServerTarget, ByVal request As ObixServerRequest, ByVal body As ObixObject, ByVal isOp As Boolean, ByVal engine As ObixServerEngine, ByVal encoding As ObixEncoding) As ObixServerResponse
            Dim v As ObixVersion = target.Version
            Dim name As String = ObixServerTags.FullName(target.GroupRef, target.TagName)

            Dim info As ObixServerPointInfo
            Try
                ' A thrown failure is logged with its message, and the client gets only a generic
                ' text. Nothing back means the user may not read the tag.
                info = engine.PointInfo(request.User, name)
            Catch ex As Exception
                engine.LogError("A tag could not be read for a write: " & ex.Message)
                Return Refused(Nothing, "The server could not read the tag.", v, encoding)
            End Try
            If info Is Nothing Then Return Refused("obix:PermissionErr", "The user may not read this tag.", v, encoding)

            ' Taken before the isOp branch, because the PUT branch refuses enum and list tags by
            ' this kind.
            Dim kind As ObixKind = ObixServerPoints.KindOf(info)      '  Used for the val.
            If isOp Then
                '  The writePoint of an obix:WritablePoint writes a settable
                '  tag. Any other point has no writePoint operation, so the
                '  write is declined as one that does not exist.
                If Not ObixServerTags.ContractsOf(info.Details, True).Contains(
                        "obix:WritablePoint") Then
                    ' BadUriErr rather than UnsupportedErr: for a point that is not writable, the
                    ' writePoint href names nothing, so it is answered as an unknown href.
                    Return Refused("obix:BadUriErr", "No object has this href.", v, encoding)
                End If
            Else
                '  A point that is read only accepts no write, and an enum tag
                '  is read as an int, and a list tag as a str.
                If info.Details.IsReadOnly OrElse kind = ObixKind.Enum OrElse kind = ObixKind.List Then
                    Return Refused("obix:UnsupportedErr", "This tag is not writable.", v, encoding)
                End If
            End If

            ' The server-wide switch is checked after existence and writability, so those refusals
            ' win over this one.
            If Not engine.AllowWrites Then Return Refused("obix:PermissionErr", "Writes are turned off on this server.", v, encoding)

            '  The val is pulled out and made the kind of the tag. The
            '  writePoint operation holds it in the child named value.
            Dim problem As String = Nothing
            Dim valueObject As ObixObject = body
            If isOp Then
                valueObject = ValueChildOf(body, problem)
                If problem IsNot Nothing Then Return Refused(Nothing, problem, v, encoding)
            End If
            ' The subject only changes the wording of a problem, naming the value child for an
            ' operation and the body for a PUT.
            Dim val As Object = ValueOf(valueObject, kind, info.Details.DataType, v, problem, If(isOp, "value", "body"))
            If problem IsNot Nothing Then Return Refused(Nothing, problem, v, encoding)

            ' The val goes to the tag's Value parameter. Any refusal from the engine ends the
            ' write here, with no readback.
            Dim refusal As ObixServerResponse = EngineWrite(request.User, name & ".Value", val, engine, v, encoding)
            If refusal IsNot Nothing Then Return refusal

            '  The tag is read back, so the answer is the point as it now reads,
            '  bad value or not.
            Dim point As ObixObject
            Try
                Dim subject As String = target.Href
                ' This strips the operation's name and the one separator before it. For example,
                ' "/obix/tags/T1/writePoint" has 24 characters, less 10 and 1 leaves
                ' "/obix/tags/T1".
                If isOp Then subject = subject.Substring(0, subject.Length - "writePoint".Length - 1)
                point = ObixServerPoints.Point(request.User, name, target.TagName, info, ObixServerHandler.AbsoluteHref(request, subject), engine)
            Catch ex As Exception
                engine.LogError("A written tag could not be read back: " & ex.Message)
                ' At this point the engine has confirmed the write, so this err does not mean the
                ' value is unchanged.
                Return Refused(Nothing, "The tag was written, but the server could not read it back.", v, encoding)
            End Try

            Return ObixServerHandler.ObjectAnswer(point, v, encoding)
        End Function

        '  Writes the val of one alarm limit of a tag, named by the last part
        '  of the href, and reads the limit back.
        '
        Private Shared Function WriteLimit(ByVal target As ObixServerTarget, ByVal request As ObixServerRequest, ByVal body As ObixObject, ByVal engine As ObixServerEngine, ByVal encoding As ObixEncoding) As ObixServerResponse
            Dim v As ObixVersion = target.Version
            Dim limit As String = target.Limit
            Dim name As String = ObixServerTags.FullName(target.GroupRef, target.TagName)

            Dim info As ObixServerPointInfo
            Try
                info = engine.PointInfo(request.User, name)
            Catch ex As Exception
                engine.LogError("A tag could not be read for a write: " & ex.Message)
                Return Refused(Nothing, "The server could not read the tag.", v, encoding)
            End Try
            If info Is Nothing Then Return Refused("obix:PermissionErr", "The user may not read this tag.", v, encoding)
            ' A limit that is not shown for this tag has no href, so it is answered as unknown,
            ' just as a missing writePoint is.
            If Not ObixServerPoints.IsLimitShown(info, limit) Then Return Refused("obix:BadUriErr", "No object has this href.", v, encoding)
            If info.LimitOf(limit).IsReadOnly Then Return Refused("obix:UnsupportedErr", "This alarm limit is not writable.", v, encoding)

            If Not engine.AllowWrites Then Return Refused("obix:PermissionErr", "Writes are turned off on this server.", v, encoding)

            '  The val of the limit, as a bool, or as a number.
            Dim problem As String = Nothing
            Dim kind As ObixKind = ObixServerPoints.LimitKindOf(limit)
            ' "Float" is not "Single", so a numeric limit is written as a Double with no
            ' narrowing. Passing True for limit refuses any child at all.
            Dim val As Object = ValueOf(body, kind, If(kind = ObixKind.Bool, "Boolean", "Float"), v, problem, "body", True)
            If problem IsNot Nothing Then Return Refused(Nothing, problem, v, encoding)

            Dim refusal As ObixServerResponse = EngineWrite(request.User, name & "." & ObixServerPoints.ParameterOf(limit), val, engine, v, encoding)
            If refusal IsNot Nothing Then Return refusal

            '  The limit is read back, so the answer is the limit as it now
            '  reads.
            Dim child As ObixObject
            Try
                ' The point info is fetched again, because info predates the write and would not
                ' show the new limit.
                Dim point As ObixServerPointInfo = engine.PointInfo(request.User, name)
                If point Is Nothing OrElse Not ObixServerPoints.IsLimitShown(point, limit) Then
                    ' Thrown into its own Catch, so a limit that vanished is logged and refused
                    ' like any other failed readback.
                    Throw New ObixServerEngineException("The readback had no such alarm limit.")
                End If
                child = ObixServerPoints.LimitChildOf(request.User, name, point, limit, ObixServerHandler.AbsoluteHref(request, target.Href), engine)
            Catch ex As Exception
                engine.LogError("A written alarm limit could not be read back: " & ex.Message)
                Return Refused(Nothing, "The alarm limit was written, but the server could not read it back.", v, encoding)
            End Try

            Return ObixServerHandler.ObjectAnswer(child, v, encoding)
        End Function

        '  Runs the one write step of the engine, and returns its refusal, or
        '  nothing where the engine confirmed the write.
        '
        Private Shared Function EngineWrite(ByVal user As ObixServerUser, ByVal parameter As String, ByVal value As Object, ByVal engine As ObixServerEngine, ByVal version As ObixVersion, ByVal encoding As ObixEncoding) As ObixServerResponse
            Dim results As IReadOnlyList(Of Int32)
            Try
                ' One parameter and one value go in, and only the first result is read.
                results = engine.Write(user, New String() {parameter}, New Object() {value})
            Catch ex As Exception
                engine.LogError("A tag could not be written: " & ex.Message)
                Return Refused(Nothing, "The server could not write the tag.", version, encoding)
            End Try
            ' An empty or missing result counts as a failure, never as a confirmed write.
            If results Is Nothing OrElse results.Count < 1 Then
                engine.LogError("The engine's write gave no result.")
                Return Refused(Nothing, "The server could not write the tag.", version, encoding)
            End If

            Dim contract As String = Nothing
            Dim problem As String = ResultText(results(0), contract)
            If problem IsNot Nothing Then Return Refused(contract, problem, version, encoding)

            Return Nothing
        End Function

        '  The val of a point object, as the kind of the tag, reported as a
        '  problem instead where the val is not of the kind or the size of the
        '  tag.
        '
        Friend Shared Function ValueOf(ByVal body As ObixObject, ByVal kind As ObixKind,
                                       ByVal dataType As String, ByVal version As ObixVersion,
                                       ByRef problem As String,
                                       Optional ByVal subject As String = "body",
                                       Optional ByVal limit As Boolean = False) As Object
            ' Callers check the body first, so Nothing here is a misuse, not a client error.
            If body Is Nothing Then Throw New ArgumentNullException("body")
            problem = Nothing

            '  A 1.0 client writes an integer value as a real, so an obj written
            '  to an int point that contains a real is accepted as well, the
            '  whole part sent forward, where the real is a whole number.
            Dim realInt As Boolean = kind = ObixKind.Int AndAlso body.Kind = ObixKind.Real AndAlso version = ObixVersion.V1_0
            ' The kind is checked before null, so a null of the wrong kind is reported as a kind
            ' mismatch.
            If body.Kind <> kind AndAlso Not realInt Then
                problem = "The " & subject & " is " & ObixKinds.ToName(body.Kind) &
                    ", but " & If(limit, "the alarm limit", "the tag") & " is " & ObixKinds.ToName(kind) & "."
                Return Nothing
            End If
            If body.IsNull Then
                problem = "A null val is not written."
                Return Nothing
            End If
            If body.Val Is Nothing Then
                problem = "The " & subject & " has no val to write."
                Return Nothing
            End If

            '  An alarm limit takes no children, and a point object only the
            '  named children listed in PointChildren.
            For Each child As ObixObject In body.Children
                ' An unnamed child is refused as well, since it cannot be matched against
                ' PointChildren.
                If limit OrElse String.IsNullOrEmpty(child.Name) OrElse Array.IndexOf(PointChildren, child.Name) < 0 Then
                    problem = "A write may not add children to " & If(limit, "an alarm limit.", "a point.")
                    Return Nothing
                End If
            Next

            Select Case kind
                Case ObixKind.Real
                    Dim number As Double? = body.RealValue
                    If number Is Nothing Then
                        problem = "The val is not a real."
                        Return Nothing
                    End If
                    '  A Single tag is written a Single, refused where the
                    '  number is too large to be one.
                    If dataType = "Single" Then
                        ' Converting a finite Double beyond the Single range gives infinity. So
                        ' 1e39 is refused, while 1e38 is kept, at Single precision. An input that
                        ' is already infinite, or NaN, passes through unchanged.
                        Dim narrow As Single = CSng(number.Value)
                        If Single.IsInfinity(narrow) AndAlso Not Double.IsInfinity(number.Value) Then
                            problem = "The val is outside the range of the tag's data type, Single."
                            Return Nothing
                        End If
                        Return narrow
                    End If
                    Return number.Value

                Case ObixKind.Int
                    ' A real from a 1.0 client is read from its text by WholeOf. An int is read by
                    ' IntValue.
                    Dim number As Long? = If(realInt, WholeOf(body.Val), body.IntValue)
                    If number Is Nothing Then
                        problem = "The val is not an int."
                        Return Nothing
                    End If
                    '  The integer is made a whole number of the data type of
                    '  the tag, as told by the name.
                    Dim whole As Object = IntegerOf(number.Value, dataType)
                    If whole Is Nothing Then
                        ' Returns Nothing with the problem set, so the caller refuses the write.
                        problem = "The val is outside the range of the tag's data type, " & dataType & "."
                    End If
                    Return whole

                Case ObixKind.Bool
                    Dim flag As Boolean? = body.BoolValue
                    If flag Is Nothing Then
                        problem = "The val is not a bool."
                        Return Nothing
                    End If
                    Return flag.Value

                '  Any other kind is written as its text.
                Case Else
                    ' A str or other text kind is not checked here; the engine judges its text.
                    Return body.Val
            End Select
        End Function

        '  The child named value of the input of an operation, reported as a
        '  problem instead where the input is not an obj or has no such child.
        '
        Friend Shared Function ValueChildOf(ByVal input As ObixObject, ByRef problem As String) As ObixObject
            If input Is Nothing Then Throw New ArgumentNullException("input")
            problem = Nothing
            If input.Kind <> ObixKind.Obj Then
                problem = "The input is not an obj."
                Return Nothing
            End If
            For Each child As ObixObject In input.Children
                ' The first child named value is taken, and any later one is ignored.
                If child.Name = "value" Then Return child
            Next
            problem = "The input has no value child."
            Return Nothing
        End Function

        '  The whole part of a text, as the whole of an integer written as a
        '  real that is a whole number. Nothing where the text is not a number,
        '  the number is not whole, or the number cannot be an integer.
        '
        Private Shared Function WholeOf(ByVal val As String) As Long?
            Dim number As Decimal
            ' The text is parsed with the invariant culture and float style, after trimming. So
            ' "4.2E1" gives 42, "1,000" fails, and a number beyond the Decimal range fails to
            ' parse.
            If Decimal.TryParse(val.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, number) = False Then Return Nothing
            '  Only a whole number that can be an integer is taken as a whole.
            If number <> Decimal.Truncate(number) OrElse number < Long.MinValue OrElse number > Long.MaxValue Then Return Nothing
            Return CLng(number)
        End Function

        '  A whole number written as a number of the data type of the tag, as
        '  told by the name, or nothing where the number is outside the range
        '  of the type.
        '
        Private Shared Function IntegerOf(ByVal number As Long, ByVal dataType As String) As Object
            ' The names are matched exactly, so a differently cased name falls to Case Else and is
            ' written as a Long.
            Select Case dataType
                Case "Integer"
                    If number < Integer.MinValue OrElse number > Integer.MaxValue Then Return Nothing
                    Return CInt(number)
                Case "SByte"
                    If number < SByte.MinValue OrElse number > SByte.MaxValue Then Return Nothing
                    Return CSByte(number)
                Case "Byte"
                    If number < Byte.MinValue OrElse number > Byte.MaxValue Then Return Nothing
                    Return CByte(number)
                Case "Short"
                    If number < Int16.MinValue OrElse number > Int16.MaxValue Then Return Nothing
                    Return CShort(number)
                Case "UShort"
                    If number < UInt16.MinValue OrElse number > UInt16.MaxValue Then Return Nothing
                    Return CUShort(number)
                Case "UInteger"
                    If number < UInt32.MinValue OrElse number > UInt32.MaxValue Then Return Nothing
                    Return CUInt(number)
                Case "ULong"
                    ' The number arrives as a Long, so ULong takes only 0 up to Long.MaxValue.
                    If number < 0 Then Return Nothing
                    Return CULng(number)
                Case Else
                    Return number   '  A Long, or a type outside the numbers, as passed.
            End Select
        End Function

        '  The text of a refusal for a result of the engine's write, with the
        '  contract of the err where one fits, or nothing where the engine
        '  confirmed the write (result zero).
        '
        Friend Shared Function ResultText(ByVal result As Int32, ByRef contract As String) As String
            contract = Nothing
            Select Case result
                ' Result 0 is the engine's confirmation. Results 6 to 9 are read here, and any
                ' other result goes to ReasonOf. For example, 12 gives "The engine refused the
                ' write: the value is out of range.", and an unlisted 99 gives "The engine refused
                ' the write (result 99)."
                Case 0 : Return Nothing
                Case 7 : contract = "obix:PermissionErr" : Return "The user may not write this tag."
                Case 8, 9 : contract = "obix:BadUriErr" : Return "No object has this href."
                ' A timeout carries no err contract, so it is answered as a plain err.
                Case 6 : Return "The engine did not confirm the write within 60 seconds."
                Case Else
                    Dim reason As String = ReasonOf(result)
                    If reason Is Nothing Then Return "The engine refused the write (result " & result.ToString(CultureInfo.InvariantCulture) & ")."
                    Return "The engine refused the write: " & reason & "."
            End Select
        End Function

        '  The reason of a refusal by the tag write step, and nothing where
        '  the result carries no known reason.
        '
        Private Shared Function ReasonOf(ByVal result As Int32) As String
            Select Case result
                Case 5 : Return "it is not in runtime"
                Case 10 : Return "it had an internal exception"
                Case 11 : Return "the tag is read only"
                Case 12 : Return "the value is out of range"
                Case 13 : Return "the quality is bad"
                Case 14 : Return "it was skipped, as only the latest value is written"
                Case 15 : Return "the tag's source is not valid for a driver interface write"
                Case 16 : Return "a null value is not allowed"
                Case 17 : Return "the integer's previous value, needed for a bit write, is not available"
                Case 18 : Return "the memory type is not writable"
                Case 19 : Return "a write of false is disabled"
                Case 20 : Return "the write failed"
                Case 21 : Return "the address is invalid or does not allow writes"
                Case 22 : Return "the license is invalid"
                Case 23 : Return "the source is offline or not in runtime"
                Case 24 : Return "the tag parameter is not writable"
                Case 25 : Return "the driver interface is invalid"
                Case Else : Return Nothing
            End Select
        End Function

        Private Shared Function Refused(ByVal contract As String, ByVal display As String, ByVal version As ObixVersion, ByVal encoding As ObixEncoding) As ObixServerResponse
            ' Every refusal is an oBIX err object sent with HTTP status 200, not an HTTP error
            ' status.
            Return ObixServerHandler.ErrAnswer(200, contract, display, version, encoding)
        End Function
    End Class
End Namespace
