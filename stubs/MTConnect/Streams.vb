' Stands in for the streams model of the MTConnect.NET library (MTConnect.Streams): an agent's
' MTConnectStreams document (the answer to current and sample) read from its XML.

Imports System.Globalization
Imports MTConnect.Observations

Namespace MTConnect.Streams

    Public Interface IDeviceStream
        ReadOnly Property Name As String
        ReadOnly Property Uuid As String
        ReadOnly Property Samples As IEnumerable(Of SampleObservation)
        ReadOnly Property Events As IEnumerable(Of EventObservation)
        ReadOnly Property Conditions As IEnumerable(Of ConditionObservation)
    End Interface

    Public Interface IStreamsResponseDocument
        ReadOnly Property Streams As IEnumerable(Of IDeviceStream)
        ReadOnly Property NextSequence As ULong
    End Interface

    Friend Class DeviceStream
        Implements IDeviceStream

        Public Property Name As String Implements IDeviceStream.Name
        Public Property Uuid As String Implements IDeviceStream.Uuid
        Public ReadOnly SampleList As New List(Of SampleObservation)
        Public ReadOnly EventList As New List(Of EventObservation)
        Public ReadOnly ConditionList As New List(Of ConditionObservation)

        Public ReadOnly Property Samples As IEnumerable(Of SampleObservation) Implements IDeviceStream.Samples
            Get
                Return SampleList
            End Get
        End Property

        Public ReadOnly Property Events As IEnumerable(Of EventObservation) Implements IDeviceStream.Events
            Get
                Return EventList
            End Get
        End Property

        Public ReadOnly Property Conditions As IEnumerable(Of ConditionObservation) Implements IDeviceStream.Conditions
            Get
                Return ConditionList
            End Get
        End Property
    End Class

    Friend Class StreamsResponseDocument
        Implements IStreamsResponseDocument

        Public ReadOnly StreamList As New List(Of IDeviceStream)
        Public Property NextSequence As ULong Implements IStreamsResponseDocument.NextSequence

        Public ReadOnly Property Streams As IEnumerable(Of IDeviceStream) Implements IStreamsResponseDocument.Streams
            Get
                Return StreamList
            End Get
        End Property

        ''' <summary>Reads an MTConnectStreams document (any version; namespaces ignored).</summary>
        Public Shared Function Parse(root As XElement) As StreamsResponseDocument
            Dim doc As New StreamsResponseDocument()
            Dim header = Child(root, "Header")
            If header IsNot Nothing Then
                Dim nextSeq As ULong
                If ULong.TryParse(Devices.DevicesResponseDocument.Attr(header, "nextSequence"), nextSeq) Then doc.NextSequence = nextSeq
            End If
            Dim streams = Child(root, "Streams")
            If streams Is Nothing Then Return doc
            For Each ds In streams.Elements().Where(Function(e) e.Name.LocalName = "DeviceStream")
                Dim stream As New DeviceStream() With {
                    .Name = Devices.DevicesResponseDocument.Attr(ds, "name"),
                    .Uuid = Devices.DevicesResponseDocument.Attr(ds, "uuid")}
                ' Component streams are flattened: every observation lands in the device's own
                ' lists and the component it came from is dropped, whereas the library's device
                ' streams keep their component streams.
                For Each cs In ds.Elements().Where(Function(e) e.Name.LocalName = "ComponentStream")
                    For Each group In cs.Elements()
                        Select Case group.Name.LocalName
                            Case "Samples"
                                For Each o In group.Elements()
                                    stream.SampleList.Add(Fill(New SampleObservation(), o))
                                Next
                            Case "Events"
                                For Each o In group.Elements()
                                    stream.EventList.Add(Fill(New EventObservation(), o))
                                Next
                            Case "Condition"
                                For Each o In group.Elements()
                                    Dim c = Fill(New ConditionObservation(), o)
                                    ' The condition's level is the element name (Normal, Warning, Fault,
                                    ' Unavailable); it comes last, after any message text.
                                    c.ValueList.Add(New ObservationValue("Level", o.Name.LocalName.ToUpperInvariant()))
                                    stream.ConditionList.Add(c)
                                Next
                        End Select
                    Next
                Next
                doc.StreamList.Add(stream)
            Next
            Return doc
        End Function

        Private Shared Function Child(e As XElement, localName As String) As XElement
            Return e.Elements().FirstOrDefault(Function(x) x.Name.LocalName = localName)
        End Function

        Private Shared Function Fill(Of T As Observation)(o As T, e As XElement) As T
            o.DataItemId = Devices.DevicesResponseDocument.Attr(e, "dataItemId")
            o.Name = Devices.DevicesResponseDocument.Attr(e, "name")
            o.Type = e.Name.LocalName
            Dim seq As ULong
            If ULong.TryParse(Devices.DevicesResponseDocument.Attr(e, "sequence"), seq) Then o.Sequence = seq
            Dim ts As DateTime
            If DateTime.TryParse(Devices.DevicesResponseDocument.Attr(e, "timestamp"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, ts) Then o.Timestamp = ts
            Dim entries = e.Elements().Where(Function(x) x.Name.LocalName = "Entry").ToList()
            If entries.Count > 0 Then
                ' DATA_SET and TABLE: one value a key.
                For Each entry In entries
                    ' TABLE entries are read like data sets: one DataSet[key] value holds the
                    ' entry's whole text with its Cell children run together, while the library
                    ' gives table cells keys of their own.
                    o.ValueList.Add(New ObservationValue("DataSet[" & Devices.DevicesResponseDocument.Attr(entry, "key") & "]", entry.Value))
                Next
            ElseIf e.Name.LocalName.EndsWith("TimeSeries", StringComparison.Ordinal) Then
                ' TIME_SERIES: the blank-separated samples, one value each.
                Dim parts = e.Value.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                For i As Integer = 0 To parts.Length - 1
                    o.ValueList.Add(New ObservationValue("TimeSeries[" & i & "]", parts(i)))
                Next
            ElseIf e.Value.Length > 0 Then
                o.ValueList.Add(New ObservationValue("Result", e.Value))
            End If
            Return o
        End Function
    End Class

End Namespace
