''' <summary>
''' Collects the answers to one multi-item read until every requested item has reported or a
''' deadline passes, then returns each value with a quality code in request order. The expected
''' order of calls is: construct with the item list and timeout, feed results through UpdateValue,
''' poll CheckIfAllIn and CheckIfTimeout, and finally call GetAllValuesAndQualities. The other
''' classes here carry request parameters, gather items and groups to be added, or hold one item's
''' latest value. ClassOPCClientValue also passes each new value to every callback registered for
''' the item and tracks the update rates those callbacks asked for.
''' </summary>
Public Class ClassReadOPCItems
    Friend InstanceGUID As String

    ''' <summary>
    ''' Holds the requested names that have not yet had any UpdateValue; it drains as results
    ''' arrive, and CheckIfAllIn and the quality code 2 both rest on it.
    ''' </summary>
    Private tagsNotInHashtable As New Dictionary(Of String, Object)
    Private tagValuesHashtable As New Dictionary(Of String, Object)
    Private tagQualitiesHashtable As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Keeps request order, including duplicate names, so result positions match the caller's
    ''' input, while the three dictionaries hold one entry per distinct name.
    ''' </summary>
    Private arrayOfOPCItems As New List(Of Object)
    Friend StartedTime As Date
    Friend StartedTimePlusTimeout As Date
    Public Sub New(ByVal localInstanceGUID As String, ByVal localOPCItems As String(), localTimeout As Integer)
        Try
            StartedTime = Date.UtcNow
            ' The deadline is fixed at construction; for example, a localTimeout of 5000 started
            ' at 10:00:00.000 UTC expires after 10:00:05.000 UTC.
            StartedTimePlusTimeout = StartedTime.AddMilliseconds(localTimeout)
            Dim localOPCItem As String
            For Each localOPCItem In localOPCItems
                arrayOfOPCItems.Add(localOPCItem)
                ' A name that appears twice is added to the list twice but to the dictionaries
                ' once, so both copies later report the same value and quality.
                If Not tagsNotInHashtable.ContainsKey(localOPCItem) Then
                    tagsNotInHashtable.Add(localOPCItem, localOPCItem)
                    tagValuesHashtable.Add(localOPCItem, Nothing)
                    tagQualitiesHashtable.Add(localOPCItem, False)
                End If
            Next
        Catch ex As Exception
            ' If localOPCItems is Nothing, the For Each throws and the exception is logged here.
            ' The dictionaries stay empty, so CheckIfAllIn reports True immediately.
            If m_LogErrors Then LogError("ClassReadOPCItems: New: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reports a timeout once the UTC clock passes the deadline, and also when the clock reads
    ''' earlier than StartedTime, so a backward clock change ends the wait instead of extending it.
    ''' </summary>
    Friend Function CheckIfTimeout() As Boolean
        Dim localUTCNow As Date = Date.UtcNow
        If Date.Compare(localUTCNow, StartedTimePlusTimeout) > 0 Then
            Return True
        ElseIf Date.Compare(localUTCNow, StartedTime) < 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Records one item's result. A value counts as good only when bits 128 and 64 of the quality
    ''' are both set and the value is not Nothing; the timestamp argument is not used.
    ''' </summary>
    Friend Sub UpdateValue(ByVal localOPCItemName As String, ByVal localValue As Object, ByVal localTimeStamp As DateTime, localQuality As Integer)
        Try
            Dim badQuality As Integer = 128
            Dim uncertainQuality As Integer = 64
            Dim localGoodQuality As Boolean = False
            ' A quality outside the Short range makes CShort throw; the catch logs it and the item
            ' stays unanswered.
            Dim localQualityShort As Short = CShort(localQuality)
            ' For example, 192 sets both bits and counts as good, while 64 alone, 128 alone or 0
            ' does not.
            If ((localQualityShort And badQuality) <> 0) AndAlso ((localQualityShort And uncertainQuality) <> 0) Then
                localGoodQuality = True
                If localValue Is Nothing Then localGoodQuality = False
            End If
            ' Any result, good or bad, marks the item as answered; a name that was not requested
            ' fails every ContainsKey check and changes nothing.
            If tagsNotInHashtable.ContainsKey(localOPCItemName) Then tagsNotInHashtable.Remove(localOPCItemName)
            If tagQualitiesHashtable.ContainsKey(localOPCItemName) Then tagQualitiesHashtable(localOPCItemName) = localGoodQuality
            If tagValuesHashtable.ContainsKey(localOPCItemName) Then tagValuesHashtable(localOPCItemName) = localValue
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassReadOPCItems: UpdateValue: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' True once every distinct requested name has had at least one UpdateValue call.
    ''' </summary>
    Friend Function CheckIfAllIn() As Boolean
        If tagsNotInHashtable.Count > 0 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds the results in request order with quality codes: 0 for a good result, 1 for a
    ''' received but not good result, and 2 for an item never answered. A received but not good
    ''' result also gets 2 when setAsTimeout is True.
    ''' </summary>
    Friend Function GetAllValuesAndQualities(ByVal setAsTimeout As Boolean, ByVal UseProtoBuf As Boolean) As Object
        If UseProtoBuf Then
            'Protobuf Version
            Dim localOPCItem As String
            Dim localReadOPCItemsResults As New BrilaRel.Read_OPCItems_Results
            Try
                ' Both arrays are sized from arrayOfOPCItems, so duplicate names produce repeated
                ' entries rather than one.
                Dim localQualities(arrayOfOPCItems.Count - 1) As Integer
                Dim localValues(arrayOfOPCItems.Count - 1) As BrilaRel.OAS_Value
                Dim loopcounter As Integer = 0
                For loopcounter = 0 To arrayOfOPCItems.Count - 1
                    localOPCItem = CStr(arrayOfOPCItems.Item(loopcounter))
                    localValues(loopcounter) = New BrilaRel.OAS_Value(tagValuesHashtable(localOPCItem))
                    ' An unanswered item gets 2 whatever setAsTimeout says; its value is still the
                    ' Nothing stored by the constructor.
                    Dim IsInHashtable As Boolean = tagsNotInHashtable.ContainsKey(localOPCItem)
                    If IsInHashtable Then
                        localQualities(loopcounter) = 2
                    Else
                        Dim goodQuality As Boolean = CBool(tagQualitiesHashtable(localOPCItem))
                        If goodQuality Then
                            localQualities(loopcounter) = 0
                        Else
                            ' This is the only place setAsTimeout matters: it turns a received bad
                            ' result into the same code as a missing one.
                            If setAsTimeout Then
                                localQualities(loopcounter) = 2
                            Else
                                localQualities(loopcounter) = 1
                            End If
                        End If
                    End If
                Next
                localReadOPCItemsResults.Result = "Success"
                localReadOPCItemsResults.OASValues = localValues
                localReadOPCItemsResults.QualityAsInt = localQualities
            Catch ex As Exception
                ' On any exception the protobuf branch still returns an object, with Result set to
                ' "Error" and the message in ErrorString; the values and qualities are not set.
                localReadOPCItemsResults.Result = "Error"
                localReadOPCItemsResults.ErrorString = "Error obtaining results.  Exception: " & ex.Message
            End Try
            Return localReadOPCItemsResults
        Else
            'array approach ==> each value followed by its quality
            Try
                Dim localOPCItem As String
                ' The flat layout puts each value at index 2i and its quality at 2i+1. For
                ' example, items {"A","B"} give {valueA, qA, valueB, qB}, with length 4.
                Dim localArray((arrayOfOPCItems.Count * 2) - 1) As Object
                Dim loopCounter As Integer = 0
                For Each localOPCItem In arrayOfOPCItems
                    localArray(loopCounter) = tagValuesHashtable(localOPCItem)
                    loopCounter += 1
                    Dim IsInHashtable As Boolean = tagsNotInHashtable.ContainsKey(localOPCItem)
                    If IsInHashtable Then
                        localArray(loopCounter) = 2
                    Else
                        Dim goodQuality As Boolean = CBool(tagQualitiesHashtable(localOPCItem))
                        If goodQuality Then
                            localArray(loopCounter) = 0
                        Else
                            If setAsTimeout Then
                                localArray(loopCounter) = 2
                            Else
                                localArray(loopCounter) = 1
                            End If
                        End If
                    End If
                    loopCounter += 1
                Next
                Return localArray
            Catch ex As Exception
                ' Unlike the protobuf branch, this branch returns Nothing on failure, so callers
                ' must check for it.
                If m_LogErrors Then LogError("ClassReadOPCItems: GetAllValuesAndQualities: Main Exception: " & ex.Message)
                Return Nothing
            End Try
        End If
    End Function
End Class

''' <summary>
''' Carries one write request: the item path, the value, and an optional quality that is meant to be
''' applied only when IncludeQuality is True.
''' </summary>
Public Class ClassWriteOPCItemAndValue
    Friend Value As Object
    Friend FullOPCItemPath As String
    Friend IncludeQuality As Boolean
    Friend OPCQuality As Short
    Public Sub New(ByVal localFullOPCItemPath As String, ByVal localValue As Object, ByVal localIncludeQuality As Boolean, localOPCQuality As Short)
        FullOPCItemPath = localFullOPCItemPath
        Value = localValue
        IncludeQuality = localIncludeQuality
        OPCQuality = localOPCQuality
    End Sub
End Class

''' <summary>
''' Pairs an item path with the Boolean outcome of a write to it.
''' </summary>
Public Class ClassWriteOPCItem
    Friend WriteQualityResult As Boolean
    Friend FullOPCItemPath As String
    Public Sub New(ByVal localFullOPCItemPath As String, ByVal localWriteQualityResult As Boolean)
        FullOPCItemPath = localFullOPCItemPath
        WriteQualityResult = localWriteQualityResult
    End Sub
End Class

Public Class ClassGetListOfOPCServersData
    Friend KeyInstanceGUID As String
    Friend KeyName As String
    Friend NodeName As String
    Friend AppGUID As String
    Friend SpecVersion As String
    Friend TypeOfCall As Integer
    Public Sub New(ByVal NewKeyInstanceGUID As String, ByVal NewKeyName As String, ByVal NewNodeName As String, ByVal NewAppGUID As String,
                   ByVal NewSpecVersion As Integer, ByVal NewTypeOfCall As Integer)
        KeyInstanceGUID = NewKeyInstanceGUID
        KeyName = NewKeyName
        NodeName = NewNodeName
        AppGUID = NewAppGUID
        ' The spec version arrives as an Integer but is kept as its decimal string, for example 2
        ' becomes "2".
        SpecVersion = CStr(NewSpecVersion)
        TypeOfCall = NewTypeOfCall
    End Sub
End Class
Public Class ClassGetOPCPropertiesData
    Friend KeyInstanceGUID As String
    Friend KeyName As String
    Friend NodeName As String
    Friend AppGUID As String
    Friend ServerName As String
    Friend FullItemPath As String
    Friend PropertiesToReturn() As Boolean
    Public Sub New(ByVal NewKeyInstanceGUID As String, ByVal NewKeyName As String, ByVal NewNodeName As String, ByVal NewAppGUID As String,
                   ByVal NewServerName As String, ByVal NewFullItemPath As String, ByVal NewPropertiesToReturn() As Boolean)
        KeyInstanceGUID = NewKeyInstanceGUID
        KeyName = NewKeyName
        NodeName = NewNodeName
        AppGUID = NewAppGUID
        ServerName = NewServerName
        FullItemPath = NewFullItemPath
        ' Makes a private copy, so later changes to the caller's array do not reach this object.
        ' Nothing leaves the field Nothing, and a zero-length input gives a zero-length array
        ' because ReDim to -1 allocates no elements.
        If Not IsNothing(NewPropertiesToReturn) Then
            ReDim PropertiesToReturn(NewPropertiesToReturn.GetLength(0) - 1)
            If NewPropertiesToReturn.GetLength(0) > 0 Then
                NewPropertiesToReturn.CopyTo(PropertiesToReturn, 0)
            End If
        End If
    End Sub
End Class
Public Class ClassGetOPCPropertiesForOPCItemsData
    Friend KeyInstanceGUID As String
    Friend KeyName As String
    Friend NodeName As String
    Friend AppGUID As String
    Friend ServerName As String
    Friend FullItemPaths() As String
    Friend PropertiesToReturn() As Boolean
    Public Sub New(ByVal NewKeyInstanceGUID As String, ByVal NewKeyName As String, ByVal NewNodeName As String, ByVal NewAppGUID As String,
                   ByVal NewServerName As String, ByVal NewFullItemPaths() As String, ByVal NewPropertiesToReturn() As Boolean)
        KeyInstanceGUID = NewKeyInstanceGUID
        KeyName = NewKeyName
        NodeName = NewNodeName
        AppGUID = NewAppGUID
        ServerName = NewServerName
        ' The path array is stored by reference and shared with the caller, while
        ' PropertiesToReturn below is copied.
        FullItemPaths = NewFullItemPaths
        If Not IsNothing(NewPropertiesToReturn) Then
            ReDim PropertiesToReturn(NewPropertiesToReturn.GetLength(0) - 1)
            If NewPropertiesToReturn.GetLength(0) > 0 Then
                NewPropertiesToReturn.CopyTo(PropertiesToReturn, 0)
            End If
        End If
    End Sub
End Class

Public Class ClassGetOPCBranchesData
    Friend KeyInstanceGUID As String
    Friend KeyName As String
    Friend NodeName As String
    Friend AppGUID As String
    Friend TypeOfCall As Integer
    Friend ServerName As String
    Friend ReferencePath As String
    Public Sub New(ByVal NewKeyInstanceGUID As String, ByVal NewKeyName As String, ByVal NewNodeName As String, ByVal NewAppGUID As String,
                   ByVal NewTypeOfCall As Integer, ByVal NewServerName As String, ByVal NewReferencePath As String)
        KeyInstanceGUID = NewKeyInstanceGUID
        KeyName = NewKeyName
        NodeName = NewNodeName
        AppGUID = NewAppGUID
        TypeOfCall = NewTypeOfCall
        ServerName = NewServerName
        ReferencePath = NewReferencePath
    End Sub
End Class

Public Class ClassGetOPCItemsData
    Friend KeyInstanceGUID As String
    Friend KeyName As String
    Friend NodeName As String
    Friend AppGUID As String
    Friend TypeOfCall As Integer
    Friend ServerName As String
    Friend ReferencePath As String
    Public Sub New(ByVal NewKeyInstanceGUID As String, ByVal NewKeyName As String, ByVal NewNodeName As String, ByVal NewAppGUID As String,
                   ByVal NewTypeOfCall As Integer, ByVal NewServerName As String, ByVal NewReferencePath As String)
        KeyInstanceGUID = NewKeyInstanceGUID
        KeyName = NewKeyName
        NodeName = NewNodeName
        AppGUID = NewAppGUID
        TypeOfCall = NewTypeOfCall
        ServerName = NewServerName
        ReferencePath = NewReferencePath
    End Sub
End Class

Public Class ClassOPCItemAndPath
    Friend ItemName As String
    Friend ItemPath As String
    Public Sub New(ByVal NewItemName As String, ByVal NewItemPath As String)
        ItemName = NewItemName
        ItemPath = NewItemPath
    End Sub
End Class

''' <summary>
''' Describes one tag to be created from an item: the tag name, group, parameter type text, full
''' item name and access path.
''' </summary>
Friend Class ClassOPCItemToAdd
    Friend TagName As String
    Friend ReferenceGroup As String
    Friend ParameterTypeString As String
    Friend FullOPCItem As String
    Friend OPCAccessPath As String
    Public Sub New(ByVal newTagName As String, ByVal newReferenceGroup As String, ByVal newParameterTypeString As String, ByVal newFullOPCItem As String,
                   ByVal newOPCAccessPath As String)
        TagName = newTagName
        ReferenceGroup = newReferenceGroup
        ParameterTypeString = newParameterTypeString
        FullOPCItem = newFullOPCItem
        OPCAccessPath = newOPCAccessPath
    End Sub
End Class

''' <summary>
''' Accumulates items in insertion order; GetOPCItemsToAdd returns a new array, so items added after
''' the call do not appear in it.
''' </summary>
Friend Class ClassOPCItemsToBeAdded
    Private m_ListOfItems As New List(Of ClassOPCItemToAdd)
    Friend Sub AddItem(ByVal TagName As String, ByVal ReferenceGroup As String, ByVal ParameterTypeString As String, ByVal FullOPCItem As String,
                       ByVal OPCAccessPath As String)
        m_ListOfItems.Add(New ClassOPCItemToAdd(TagName, ReferenceGroup, ParameterTypeString, FullOPCItem, OPCAccessPath))
    End Sub
    Friend Function GetOPCItemsToAdd() As ClassOPCItemToAdd()
        Return m_ListOfItems.ToArray
    End Function
End Class

''' <summary>
''' Groups pending items under one server and node; AddItem only forwards to the shared
''' ClassOPCItemsToBeAdded list.
''' </summary>
Friend Class ClassOPCServerToBeAdded
    Friend ServerName As String
    Friend NodeName As String
    Friend OPCItemsToBeAdded As New ClassOPCItemsToBeAdded
    Public Sub New(ByVal newServerName As String, ByVal newNodeName As String)
        ServerName = newServerName
        NodeName = newNodeName
    End Sub
    Friend Sub AddItem(ByVal TagName As String, ByVal ReferenceGroup As String, ByVal ParameterTypeString As String, ByVal FullOPCItem As String,
                       ByVal OPCAccessPath As String)
        OPCItemsToBeAdded.AddItem(TagName, ReferenceGroup, ParameterTypeString, FullOPCItem, OPCAccessPath)
    End Sub
End Class

''' <summary>
''' Five parallel lists, where index i across all of them describes one item. AddItem appends to
''' every list at once, which keeps the lists the same length.
''' </summary>
Public Class ClassOPCGroupToAdd
    Friend NodeName As String
    Friend ServerName As String
    Friend UpdateRates As New List(Of Integer)
    Friend OPCItems As New List(Of String)
    Friend OPCAccessPaths As New List(Of String)
    Friend OPCClientHandles As New List(Of Integer)
    Friend RemoveRegulars As New List(Of Boolean)
    Public Sub New()
    End Sub
    Friend Sub AddItem(ByVal OPCItem As String, ByVal OPCAccessPath As String, ByVal OPCClientHandle As Integer, ByVal OPCUpdateRate As Integer,
                       ByVal RemoveRegular As Boolean)
        OPCItems.Add(OPCItem)
        OPCAccessPaths.Add(OPCAccessPath)
        OPCClientHandles.Add(OPCClientHandle)
        UpdateRates.Add(OPCUpdateRate)
        RemoveRegulars.Add(RemoveRegular)
    End Sub
End Class

''' <summary>
''' Holds the latest value, quality and timestamp of one item, plus a set of callbacks keyed by
''' parameter path, each with the update rate it asked for. Every UpdateValue is fanned out to all
''' of those callbacks.
''' </summary>
Friend Class ClassOPCClientValue
    Friend NodeName As String
    Friend ServerName As String
    Friend OPCItemName As String
    Friend OPCAccessPath As String
    ''' <summary>
    ''' colTagParameters maps a parameter path to its callback, and colTagParameterUpdates maps the
    ''' same path to its update rate; the add and remove methods change both together.
    ''' </summary>
    Private colTagParameters As New Dictionary(Of String, Object)
    Private colTagParameterUpdates As New Dictionary(Of String, Object)
    Private m_ClientHandle As Integer
    Private m_FullOPCItemAndOPCAccessPath As String
    ''' <summary>
    ''' A plain placeholder object stands in for the value until the first UpdateValue replaces it.
    ''' </summary>
    Private m_Value As Object = New Object
    Private m_Quality As Integer = 0
    Private m_TimeStamp As Date = Date.Now
    Private m_IncludesDeviceRead As Boolean = False

    ''' <summary>
    ''' Registers the first parameter with its callback and rate. The initial timestamp uses UTC or
    ''' local time according to TimeStampIsUTC, and the quality starts at 0.
    ''' </summary>
    Public Sub New(ByVal NewNodeName As String, ByVal NewServerName As String, ByVal NewOPCItemName As String, ByVal NewOPCAccessPath As String,
                   ByVal FullOPCItemAndOPCAccessPath As String, ByVal FullParameterPath As String, ByVal OPCUpdateDelegate As DelegateOPCUpdateValues,
                   ByVal ClientHandle As Integer, ByVal UpdateRate As Integer)
        Try
            NodeName = NewNodeName
            ServerName = NewServerName
            OPCItemName = NewOPCItemName
            OPCAccessPath = NewOPCAccessPath
            If TimeStampIsUTC Then
                m_TimeStamp = Date.UtcNow
            Else
                m_TimeStamp = Date.Now
            End If
            m_FullOPCItemAndOPCAccessPath = FullOPCItemAndOPCAccessPath
            m_ClientHandle = ClientHandle
            m_Quality = 0
            colTagParameters.Add(FullParameterPath, OPCUpdateDelegate)
            colTagParameterUpdates.Add(FullParameterPath, UpdateRate)
            ' An update rate of -1000 is the value that sets the device-read flag.
            If UpdateRate = -1000 Then m_IncludesDeviceRead = True
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassOPCClientValue: New: Main Exception: " & ex.Message)
        End Try
    End Sub
    Public ReadOnly Property ClientHandle() As Integer
        Get
            Return m_ClientHandle
        End Get
    End Property
    Public ReadOnly Property Value() As Object
        Get
            Return m_Value
        End Get
    End Property
    Public ReadOnly Property Quality() As Integer
        Get
            Return m_Quality
        End Get
    End Property
    Public ReadOnly Property TimeStamp() As Date
        Get
            Return m_TimeStamp
        End Get
    End Property
    ''' <summary>
    ''' Returns the smallest non-negative rate among the registered parameters. Through
    ''' IncludesDeviceRead it also reports whether any parameter has the rate -1000. For example,
    ''' rates {500, 100, -1000} return 100 with the flag True, and rates {-1000} alone return
    ''' Integer.MaxValue.
    ''' </summary>
    Friend Function LowestUpdateRate(ByRef IncludesDeviceRead As Boolean) As Integer
        Try
            IncludesDeviceRead = False
            Dim localLowestUpdateRate As Integer = Integer.MaxValue
            Dim localUpdateRate As Integer
            SyncLock colTagParameterUpdates
                ' With no parameters at all, the method returns 1000 rather than Integer.MaxValue,
                ' and the flag stays False.
                If colTagParameterUpdates.Count < 1 Then Return 1000
                For Each localUpdateRate In colTagParameterUpdates.Values
                    If localUpdateRate < localLowestUpdateRate Then
                        If localUpdateRate >= 0 Then
                            localLowestUpdateRate = localUpdateRate
                        Else
                            If localUpdateRate = -1000 Then IncludesDeviceRead = True
                        End If
                    End If
                Next
            End SyncLock
            Return localLowestUpdateRate
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassOPCClientValue: LowestUpdateRate: Main Exception: " & ex.Message)
            Return Integer.MaxValue
        End Try
    End Function
    Friend Function IncludesDeviceRead() As Boolean
        Return m_IncludesDeviceRead
    End Function
    ''' <summary>
    ''' True when no parameter has a non-negative rate, either because there are none or because all
    ''' are negative. For example, {-1000} gives True and {-1000, 500} gives False.
    ''' </summary>
    Friend Function OKToRemoveRegularItem() As Boolean
        Dim localLowestUpdateRate As Integer = Integer.MaxValue
        Dim localUpdateRate As Integer
        SyncLock colTagParameterUpdates
            If colTagParameterUpdates.Count < 1 Then Return True
            For Each localUpdateRate In colTagParameterUpdates.Values
                If localUpdateRate < localLowestUpdateRate Then
                    If localUpdateRate >= 0 Then
                        localLowestUpdateRate = localUpdateRate
                    End If
                End If
            Next
        End SyncLock
        If localLowestUpdateRate = Integer.MaxValue Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Returns the first key the dictionary enumerates, or "" when there is none; which key comes
    ''' first follows Dictionary enumeration order.
    ''' </summary>
    Friend Function GetTopTagParameter() As String
        SyncLock colTagParameters
            If colTagParameters.Count < 1 Then Return ""
            Dim localParameterPath As String
            For Each localParameterPath In colTagParameters.Keys
                Return localParameterPath
            Next
            Return ""
        End SyncLock
    End Function
    ''' <summary>
    ''' Registering an existing path replaces both its callback and its rate instead of adding a
    ''' second entry.
    ''' </summary>
    Friend Sub AddTagParameter(ByVal FullParameterPath As String, ByVal OPCUpdateDelegate As DelegateOPCUpdateValues, ByVal UpdateRate As Integer)
        Try
            SyncLock colTagParameters
                If colTagParameters.ContainsKey(FullParameterPath) Then
                    colTagParameters.Item(FullParameterPath) = OPCUpdateDelegate
                Else
                    colTagParameters.Add(FullParameterPath, OPCUpdateDelegate)
                End If
            End SyncLock
            SyncLock colTagParameterUpdates
                If colTagParameterUpdates.ContainsKey(FullParameterPath) Then
                    colTagParameterUpdates.Item(FullParameterPath) = UpdateRate
                Else
                    colTagParameterUpdates.Add(FullParameterPath, UpdateRate)
                End If
            End SyncLock
            ' Nothing in the shown code resets this flag to False, including RemoveTagParameter.
            If UpdateRate = -1000 Then m_IncludesDeviceRead = True
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassOPCClientValue: AddTagParameter: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes one parameter and reports how the lowest non-negative rate changed. It returns 1 if
    ''' no parameters remain or no non-negative rate is left, 2 if a higher finite minimum remains,
    ''' and 0 if the minimum is unchanged or an exception occurred.
    ''' </summary>
    Friend Function RemoveTagParameter(ByVal FullParameterPath As String) As Integer
        Try
            Dim loweesUpdateRate As Integer = Integer.MaxValue
            SyncLock colTagParameterUpdates
                Dim localUpdateRate As Integer
                ' The minimum is taken before removal so it can be compared with the minimum
                ' afterwards; removal can only raise the minimum or leave it unchanged.
                If colTagParameterUpdates.Count > 0 Then
                    For Each localUpdateRate In colTagParameterUpdates.Values
                        If localUpdateRate < loweesUpdateRate Then
                            If localUpdateRate >= 0 Then
                                loweesUpdateRate = localUpdateRate
                            End If
                        End If
                    Next
                End If
                If colTagParameterUpdates.ContainsKey(FullParameterPath) Then
                    colTagParameterUpdates.Remove(FullParameterPath)
                End If
                ' The parameter lock is taken while the rate lock is still held, so both
                ' dictionaries change together.
                SyncLock colTagParameters
                    If colTagParameters.ContainsKey(FullParameterPath) Then
                        colTagParameters.Remove(FullParameterPath)
                    End If
                    ' Returns 1 as soon as the last parameter is gone, before any comparison.
                    If colTagParameters.Count < 1 Then Return 1
                    Dim LowestUpdateRateNow As Integer = Integer.MaxValue
                    For Each localUpdateRate In colTagParameterUpdates.Values
                        If localUpdateRate < LowestUpdateRateNow Then
                            If localUpdateRate >= 0 Then
                                LowestUpdateRateNow = localUpdateRate
                            End If
                        End If
                    Next
                    ' For example, with rates {A:100, B:500}, removing A gives 2 (100 becomes 500)
                    ' and removing B gives 0. With {A:100, B:-1000}, removing A gives 1 because no
                    ' non-negative rate is left.
                    If LowestUpdateRateNow <> loweesUpdateRate Then
                        If loweesUpdateRate < Integer.MaxValue Then
                            If LowestUpdateRateNow = Integer.MaxValue Then
                                Return 1
                            Else
                                Return 2
                            End If
                        End If
                    End If
                End SyncLock
            End SyncLock
            Return 0
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassOPCClientValue: RemoveTagParameter: Main Exception: " & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Stores the new state before running the callbacks, so Value, Quality and TimeStamp reflect
    ''' it even if a callback fails.
    ''' </summary>
    Friend Sub UpdateValue(ByVal localValue As Object, ByVal localTimeStamp As Date, ByVal localQuality As Integer)
        Try
            m_Value = localValue
            m_Quality = localQuality
            m_TimeStamp = localTimeStamp
            SyncLock colTagParameters
                Dim tagParameterDelegate As DelegateOPCUpdateValues
                ' Callbacks run in order under the parameter lock; an exception from one stops the
                ' rest for this update and is logged.
                For Each tagParameterDelegate In colTagParameters.Values
                    tagParameterDelegate.Invoke(localValue, localTimeStamp, localQuality)
                Next
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsOPC Then LogTransaction("ClassOPCClientValue: UpdateValue: Main Exception: " & ex.Message)
            If m_LogErrors Then LogError("ClassOPCClientValue: UpdateValue: Main Exception: " & ex.Message)
        End Try
    End Sub
    Friend Function NumberOfTagParmaters() As Integer
        SyncLock colTagParameters
            Return colTagParameters.Count
        End SyncLock
    End Function
End Class
