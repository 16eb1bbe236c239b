' Holds the Sparkplug B tag, topic, value and sequence records that the rest of the driver passes
' around, plus a module that keeps one sequence number per driver name. The record classes only
' store what their constructors are given. The topic classes wrap each initial value in an
' SpBValue. SetSpBSeq updates the shared in-memory table and then rewrites the whole table to a
' file in the config directory. LoaDSpBSeq rebuilds the table from that file, so the file layout
' written by one must match what the other reads: a leading version entry followed by name and
' sequence pairs.
Imports System.IO
Imports Com.Cirruslink.Sparkplug.Protobuf

Friend Class ClassMQTTSparkplugTag
    ''' <summary>
    '''   Tag name and its Sparkplug B topic elements.
    ''' </summary>
    ''' <remarks></remarks>
    Friend TagName As String = ""
    Friend DataType As String = "Object"
    Friend SpBClientGroupID As String = ""
    Friend SpBClientEdgeNodeID As String = ""
    Friend SpBClientDeviceID As String = ""
    Friend SpBClientMetricName As String = ""

#Region "Constructors"

    ''' <summary>
    '''   Creates a new instance
    ''' </summary>
    ''' <param name="NewTagName">tagname to set topic for</param>
    ''' <param name="NewDataType">DataType for this tag Object is no change</param>
    ''' <param name="NewSpBClientGroupID">SpB Client Group ID</param>
    ''' <param name="NewSpBClientEdgeNodeID">SpB Client Edge Node ID </param>
    ''' <param name="NewSpBClientDeviceID">SpB Client Device ID</param>
    ''' <param name="NewSpBClientMetricName">SpB Client Metric Name</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal NewTagName As String, ByVal NewDataType As String, ByVal NewSpBClientGroupID As String, ByVal NewSpBClientEdgeNodeID As String, ByVal NewSpBClientDeviceID As String, ByVal NewSpBClientMetricName As String)

        ' TagName is taken as given, even when empty; the other fields keep their defaults unless
        ' a non-empty value is passed.
        TagName = NewTagName
        ' VB string comparison treats Nothing as equal to "", so a Nothing argument also keeps the
        ' default, which for DataType is "Object".
        If NewDataType <> "" Then
            DataType = NewDataType
        End If
        If NewSpBClientGroupID <> "" Then
            SpBClientGroupID = NewSpBClientGroupID
        End If
        If NewSpBClientEdgeNodeID <> "" Then
            SpBClientEdgeNodeID = NewSpBClientEdgeNodeID
        End If
        If NewSpBClientDeviceID <> "" Then
            SpBClientDeviceID = NewSpBClientDeviceID
        End If
        If NewSpBClientMetricName <> "" Then
            SpBClientMetricName = NewSpBClientMetricName
        End If

    End Sub

#End Region

End Class

''' <summary>
'''   Stores the topic elements and metric to use.
''' </summary>
''' <remarks></remarks>
Friend Class SpBTopicAndMetric
    Friend NodeBirthTopic As String
    Friend DeviceBirthTopic As String
    Friend NodeDeathTopic As String
    Friend DeviceDeathTopic As String
    Friend IsDevice As Boolean
    Friend Topic As String
    Friend BirthTopic As String
    Friend DeathTopic As String
    Friend Metric As String
    Friend InitalSpBValue As SpBValue
    ''' <summary>
    ''' Every field is copied as given, with no check that IsDevice agrees with the birth and death
    ''' topics chosen; only the value fields are combined into a new SpBValue.
    ''' </summary>
    Friend Sub New(ByVal NewNodeBirthTopic As String, ByVal NewDeviceBirthTopic As String, ByVal NewNodeDeathTopic As String, ByVal NewDeviceDeathTopic As String, ByVal NewTopic As String, ByVal NewBirthTopic As String, ByVal NewDeathTopic As String, ByVal NewIsDevice As Boolean, ByVal NewMetric As String, ByVal NewDataType As UInteger, ByVal NewValue As Object, ByVal NewQuality As Boolean, ByVal NewULongTimestamp As ULong)
        NodeBirthTopic = NewNodeBirthTopic
        DeviceBirthTopic = NewDeviceBirthTopic
        NodeDeathTopic = NewNodeDeathTopic
        DeviceDeathTopic = NewDeviceDeathTopic
        Topic = NewTopic
        IsDevice = NewIsDevice
        BirthTopic = NewBirthTopic
        DeathTopic = NewDeathTopic
        Metric = NewMetric
        InitalSpBValue = New SpBValue(NewDataType, NewValue, NewQuality, NewULongTimestamp)
    End Sub
End Class

Friend Class SpBNodeDeathTopicToPublish
    Friend NodeDeathTopic As String
    ''' <summary>
    ''' Starts empty and is filled by callers; keys are unique, so each device death topic can
    ''' appear only once per node.
    ''' </summary>
    Friend DeviceDeathList As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

    Friend Sub New(ByVal NewNodeDeathTopic As String)
        NodeDeathTopic = NewNodeDeathTopic
    End Sub
End Class

Friend Class SpBNodeBirthTopicToPublish
    Friend NodeBirthTopic As String
    Friend DeviceBirthList As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

    Friend Sub New(ByVal NewNodeBirthTopic As String)
        NodeBirthTopic = NewNodeBirthTopic
    End Sub
End Class

Friend Class SpBTopicToPublish
    Friend Topic As String
    Friend NodeBirthTopic As String
    Friend BirthTopic As String
    Friend DeathTopic As String
    ''' <summary>
    ''' Metrics are kept in key order by metric name, so iterating the list gives a stable order
    ''' from one publish to the next.
    ''' </summary>
    Friend MetricsList As SortedList(Of String, Object) = New SortedList(Of String, Object)
    ''' <summary>
    '''   Save a ready to send protobuf list saves having to process it every time
    '''   Each time a send is done set this to false.
    '''   if a write is done set this to true
    '''   This way I do not have metric even for some values that only change once an hour. Thus network load goes way down.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Metrics As Google.Protobuf.Collections.RepeatedField(Of Payload.Types.Metric)
    ''' <summary>
    ''' Both flags start True, so a newly created topic entry has its metric list built and is
    ''' published at least once.
    ''' </summary>
    Friend NeedsMetricUpdate As Boolean = True
    Friend NeedsPublish As Boolean = True
    Friend Sub New(ByVal NewTopic As String, ByVal NewNodeBirthTopic As String, ByVal NewBirthTopic As String, ByVal NewDeathTopic As String, ByVal NewMetricName As String, ByVal NewDataType As UInteger, ByVal NewValue As Object, ByVal NewQuality As Boolean, ByVal NewULongTimestamp As ULong)
        Topic = NewTopic
        NodeBirthTopic = NewNodeBirthTopic
        BirthTopic = NewBirthTopic
        DeathTopic = NewDeathTopic
        ' The constructor seeds the list with exactly one metric; further metrics are added by
        ' callers, and adding a name that is already present makes SortedList throw.
        Call MetricsList.Add(NewMetricName, New SpBValue(NewDataType, NewValue, NewQuality, NewULongTimestamp))
    End Sub
End Class

Friend Class SpBValue
    Friend Value As Object
    Friend Quality As Boolean
    Friend DataType As UInteger
    ''' <summary>
    '''   ULong as *nix time stamp from 19700101-000000000.
    ''' </summary>
    ''' <remarks></remarks>
    Friend ULongTimestamp As ULong
    Friend Sub New(ByVal NewDataType As UInteger, ByVal NewValue As Object, ByVal NewQuality As Boolean, ByVal NewULongTimestamp As ULong)

        DataType = NewDataType
        Value = NewValue
        Quality = NewQuality ' True = good, False = bad
        ULongTimestamp = NewULongTimestamp

    End Sub
End Class

Friend Class SpBTopic_MetricName
    Friend Topic As String
    Friend MetricName As String
    Friend Sub New(ByVal NewTopic As String, ByVal NewMetricName As String)
        Topic = NewTopic
        MetricName = NewMetricName
    End Sub
End Class

Friend Class SpBBirthAndDeathTopics
    Friend BirthTopic As String
    Friend NodeBirthTopic As String
    Friend DeathTopic As String
    Friend Sub New(ByVal NewBirthTopic As String, ByVal NewNBirthTopic As String, ByVal NewDeathTopic As String)
        BirthTopic = NewBirthTopic
        NodeBirthTopic = NewNBirthTopic
        DeathTopic = NewDeathTopic
    End Sub
End Class

Friend Class SpBTopicAndValue
    Friend Topic As String
    Friend Value As Object
    Friend Sub New(ByVal NewTopic As String, ByVal NewValue As Object)
        Topic = NewTopic
        Value = NewValue
    End Sub
End Class

Friend Class SpBNodeSeqQueue
    Friend RebirthTopicNode As String
    Friend NextSeq As ULong = 0
    ''' <summary>
    ''' Keyed by sequence number, so each sequence can be held at most once; NextSeq starts at 0 for
    ''' a new node.
    ''' </summary>
    Friend PrevSeqs As Dictionary(Of ULong, Object) = New Dictionary(Of ULong, Object)
    Friend LastCorrectSeqTime As Date
    Friend Sub New(ByVal NewTime As Date, ByVal NewRebirthTopicNode As String)
        LastCorrectSeqTime = NewTime
        RebirthTopicNode = NewRebirthTopicNode
    End Sub
End Class

Friend Class SpBSeqAndPayload
    Friend Seq As ULong
    ''' <summary>
    ''' Pairs a received payload with its sequence number and the topic split into its elements, so
    ''' it can be held and handled out of order.
    ''' </summary>
    Friend ThePayload As Payload
    Friend TopicElements As String()
    Friend Sub New(ByVal NewSeq As ULong, ByVal NewPayload As Payload, ByVal NewTopicElements As String())
        Seq = NewSeq
        ThePayload = NewPayload
        TopicElements = NewTopicElements
    End Sub
End Class

Friend Module Module_Sparkplug

    ''' <summary>
    ''' Shared by every caller in the process and locked on itself; values are boxed Long sequence
    ''' numbers keyed by driver name.
    ''' </summary>
    Private SpBbdSeqList As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

    ''' <summary>
    ''' A driver with no stored entry gets 0 rather than an error, so the first sequence for a new
    ''' driver starts from zero.
    ''' </summary>
    Friend Function GetSpBSeq(ByVal DriverName As String) As Long
        SyncLock SpBbdSeqList
            If SpBbdSeqList.ContainsKey(DriverName) Then
                Return CType(SpBbdSeqList.Item(DriverName), Long)
            Else
                Return 0
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Inserts or replaces the driver's sequence, then persists the whole table; every call
    ''' rewrites the file, not just the changed entry.
    ''' </summary>
    Friend Sub SetSpBSeq(ByVal DriverName As String, ByVal SeqVal As Long)
        Dim Driver1 As String
        Dim Seq As Long
        Dim WriteThisDrivers As List(Of Object)
        Try
            SyncLock SpBbdSeqList
                If SpBbdSeqList.ContainsKey(DriverName) Then
                    SpBbdSeqList.Item(DriverName) = SeqVal
                Else
                    SpBbdSeqList.Add(DriverName, SeqVal)
                End If
                WriteThisDrivers = New List(Of Object)
                ' The leading 1 is the version entry that LoaDSpBSeq reads first and steps over
                ' before reading pairs.
                WriteThisDrivers.Add(1)
                ' Monitor locks are re-entrant, so taking the same lock again on this thread does
                ' not block.
                SyncLock SpBbdSeqList
                    For Each CurrentEntry As KeyValuePair(Of String, Object) In SpBbdSeqList
                        Driver1 = CType(CurrentEntry.Key, String)
                        Seq = CType(CurrentEntry.Value, Long)
                        WriteThisDrivers.Add(Driver1)
                        WriteThisDrivers.Add(Seq)
                    Next
                End SyncLock
                ''! save to a file.
                Try
                    ' If the write fails, the memory table is still updated, and the file catches
                    ' up on the next successful call to SetSpBSeq.
                    File.WriteAllBytes(OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".SparkplugB-Seqs", ClassByteConvertOldVersion.ToByte(WriteThisDrivers.ToArray()))
                Catch ex As Exception
                    ''! do nothing it will come back next time.
                End Try
            End SyncLock
        Catch ex As Exception
            ''!do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the in-memory table with the file's contents; if the file does not exist, the table
    ''' is left as it is.
    ''' </summary>
    Friend Sub LoaDSpBSeq()
        Dim Index As Integer
        Dim Index1 As Integer
        Dim Version As Integer
        Dim LoadThis As Object()
        Dim FileName As String
        Dim DriverName1 As String
        Dim Seq As Long

        Try
            FileName = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".SparkplugB-Seqs"
            If File.Exists(FileName) Then
                LoadThis = ClassByteConvertOldVersion.FromByte(File.ReadAllBytes(FileName))
                Index = 0
                Index1 = LoadThis.GetLength(0)
                Version = CType(LoadThis(Index), Integer)
                Index += 1
                SyncLock SpBbdSeqList
                    ' Cleared before loading, so a bad cast or a repeated driver name part way
                    ' through leaves only the pairs read up to that point, and the exception is
                    ' swallowed.
                    SpBbdSeqList.Clear()
                    ' Stops once fewer than two entries remain. For example, with 5 entries
                    ' (version plus two pairs), pairs are read at positions 1–2 and 3–4, then
                    ' Index is 5 and the loop ends. With 4 entries, one pair is read and the stray
                    ' last entry is ignored.
                    Do Until Index >= Index1 - 1
                        DriverName1 = CType(LoadThis(Index), String)
                        Index += 1
                        Seq = CType(LoadThis(Index), Long)
                        Index += 1
                        SpBbdSeqList.Add(DriverName1, Seq)
                    Loop
                End SyncLock
            End If
        Catch ex As Exception
            ''!do nothing
        End Try

    End Sub

End Module
