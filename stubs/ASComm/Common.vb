' Stands in for the AutomatedSolutions ASComm (ASCommStd) device library: the parts its AB Logix, AB Legacy and
' Siemens S7 channels share. No network: each device's tag values live in memory, keyed by device route path and
' item tag name, so a read returns what a write stored; a tag never written reads its type's default value.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Threading

Namespace AutomatedSolutions.ASCommStd

    Public Enum Quality
        Bad = 0
        Good = 192
    End Enum

    ''' <summary>The outcome of one item in a Device.Write batch.</summary>
    Public Class Result
        Friend Sub New(ok As Boolean)
            IsOK = ok
        End Sub
        Public ReadOnly Property IsOK As Boolean
    End Class

    Public MustInherit Class ErrorEventArgsBase
        Inherits EventArgs
        Friend Sub New(errorCode As Integer, message As String)
            Me.ErrorCode = errorCode
            Me.Message = message
        End Sub
        Public ReadOnly Property ErrorCode As Integer
        Public ReadOnly Property Message As String
    End Class

    Public Class ChannelEventArgs
        Inherits ErrorEventArgsBase
        Friend Sub New(errorCode As Integer, message As String)
            MyBase.New(errorCode, message)
        End Sub
    End Class

    Public Class DeviceEventArgs
        Inherits ErrorEventArgsBase
        Friend Sub New(errorCode As Integer, message As String)
            MyBase.New(errorCode, message)
        End Sub
    End Class

    Public Class ItemEventArgs
        Inherits ErrorEventArgsBase
        Friend Sub New(errorCode As Integer, message As String)
            MyBase.New(errorCode, message)
        End Sub
    End Class

    ''' <summary>The tag memory of every device: device family | route path | tag name → element values.</summary>
    Friend Module TagStore
        Private ReadOnly m_Values As New ConcurrentDictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)

        Friend Function Fetch(key As String) As Object()
            Dim stored As Object() = Nothing
            If m_Values.TryGetValue(key, stored) Then Return CType(stored.Clone(), Object())
            Return Nothing
        End Function

        ''' <summary>Stores the values from element 0 on; elements past them keep what was there.</summary>
        Friend Sub Put(key As String, values As Object())
            m_Values.AddOrUpdate(key, values,
                Function(k, old)
                    If old.Length <= values.Length Then Return values
                    Dim merged = CType(old.Clone(), Object())
                    Array.Copy(values, merged, values.Length)
                    Return merged
                End Function)
        End Sub
    End Module

    ''' <summary>Devices of a channel, groups of a device, items of a group: adding one ties it to its owner.</summary>
    Public Class OwnedCollection(Of T)
        Inherits Collection(Of T)
        Private ReadOnly m_OnAdd As Action(Of T)

        Friend Sub New(onAdd As Action(Of T))
            m_OnAdd = onAdd
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            SyncLock Me
                MyBase.InsertItem(index, item)
            End SyncLock
            If m_OnAdd IsNot Nothing Then m_OnAdd(item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            SyncLock Me
                MyBase.RemoveItem(index)
            End SyncLock
        End Sub

        Protected Overrides Sub ClearItems()
            SyncLock Me
                MyBase.ClearItems()
            End SyncLock
        End Sub

        Public Sub AddRange(items As IEnumerable(Of T))
            For Each one As T In items
                Add(one)
            Next
        End Sub

        Friend Function Snapshot() As T()
            SyncLock Me
                Return Me.ToArray()
            End SyncLock
        End Function
    End Class

    Public MustInherit Class ChannelBase(Of TDevice As DeviceBase)
        Implements IDisposable

        Public Property Label As String = ""
        ''' <summary>
        ''' Nothing in this stub raises a channel's Error event, unlike ASComm, where it reports
        ''' failures on the channel's connection; handlers attached here are never called.
        ''' </summary>
        Public Event [Error] As EventHandler(Of ChannelEventArgs)
        Public ReadOnly Property Devices As New OwnedCollection(Of TDevice)(Nothing)

        ''' <summary>Stops the polling of every group of every device.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each dev As TDevice In Devices.Snapshot()
                For Each grp As GroupBase In dev.AllGroups()
                    grp.Active = False
                Next
            Next
        End Sub
    End Class

    Public MustInherit Class DeviceBase
        Public Property RoutePath As String = ""
        Public Property Label As String = ""
        Public Property Simulate As Boolean
        Public Property TimeoutTransaction As Integer
        Public Property TimeoutConnect As Integer
        ''' <summary>
        ''' No code in this stub raises a device's Error event, unlike ASComm, where it reports
        ''' device communication failures; item errors arrive only through the item's own Error
        ''' event.
        ''' </summary>
        Public Event [Error] As EventHandler(Of DeviceEventArgs)

        Friend MustOverride Function AllGroups() As GroupBase()

        Friend Function StoreKey(tagName As String) As String
            Return Me.GetType().FullName & "|" & RoutePath & "|" & tagName
        End Function

        ''' <summary>Writes each item its value; results get one entry an item, in the same order.</summary>
        Public Sub Write(items As ItemBase(), values As Object(), results As List(Of Result))
            results.Clear()
            For i As Integer = 0 To items.Length - 1
                Try
                    items(i).Write(values(i))
                    results.Add(New Result(True))
                Catch
                    results.Add(New Result(False))
                End Try
            Next
        End Sub
    End Class

    Public MustInherit Class DeviceBase(Of TGroup As GroupBase)
        Inherits DeviceBase

        Public ReadOnly Property Groups As New OwnedCollection(Of TGroup)(Sub(g) g.Device = Me)

        Friend Overrides Function AllGroups() As GroupBase()
            Return Groups.Snapshot().Cast(Of GroupBase)().ToArray()
        End Function
    End Class

    ''' <summary>A group polls its items every UpdateRate milliseconds while Active, and reports each item whose
    ''' value or quality changed through the item's DataChanged event.</summary>
    Public MustInherit Class GroupBase
        Private m_Active As Boolean
        Private m_Timer As Timer
        Private m_Polling As Integer

        Protected Sub New(active As Boolean, updateRate As Integer)
            Me.UpdateRate = updateRate
            Me.Active = active
        End Sub

        Public Property Label As String = ""
        Public Property UpdateRate As Integer
        Friend Property Device As DeviceBase

        Friend MustOverride Function AllItems() As ItemBase()

        Public Property Active As Boolean
            Get
                Return m_Active
            End Get
            Set(value As Boolean)
                SyncLock Me
                    m_Active = value
                    If m_Timer IsNot Nothing Then m_Timer.Dispose() : m_Timer = Nothing
                    If value AndAlso UpdateRate > 0 Then m_Timer = New Timer(AddressOf Poll, Nothing, 0, UpdateRate)
                End SyncLock
            End Set
        End Property

        Private Sub Poll(state As Object)
            If Interlocked.Exchange(m_Polling, 1) = 1 Then Return
            Try
                If Device IsNot Nothing Then
                    For Each one As ItemBase In AllItems()
                        Try
                            one.Refresh(False)
                        Catch
                        End Try
                    Next
                End If
            Finally
                Interlocked.Exchange(m_Polling, 0)
            End Try
        End Sub
    End Class

    Public MustInherit Class GroupBase(Of TItem As ItemBase)
        Inherits GroupBase

        Protected Sub New(active As Boolean, updateRate As Integer)
            MyBase.New(active, updateRate)
        End Sub

        Public ReadOnly Property Items As New OwnedCollection(Of TItem)(Sub(i) i.Group = Me)

        Friend Overrides Function AllItems() As ItemBase()
            Return Items.Snapshot().Cast(Of ItemBase)().ToArray()
        End Function
    End Class

    Public MustInherit Class ItemBase
        Private m_Values As Object() = Array.Empty(Of Object)()
        Private m_Quality As Quality = Quality.Bad
        Private m_Timestamp As DateTime = DateTime.MinValue
        Private m_Read As Boolean
        ''' <summary>What the last read found stored for the tag; Nothing when it was never written.</summary>
        Protected m_Stored As Object()

        Protected Sub New(label As String, hwTagName As String, elements As Integer)
            Me.Label = label
            Me.HWTagName = hwTagName
            Me.Elements = elements
        End Sub

        Public Property Label As String
        Public Property HWTagName As String
        Public Property Elements As Integer
        Friend Property Group As GroupBase

        Public Event DataChanged As EventHandler
        Public Event [Error] As EventHandler(Of ItemEventArgs)

        Public ReadOnly Property Values As Object
            Get
                Return m_Values
            End Get
        End Property

        Public ReadOnly Property Quality As Quality
            Get
                Return m_Quality
            End Get
        End Property

        Public ReadOnly Property Timestamp As DateTime
            Get
                Return m_Timestamp
            End Get
        End Property

        ''' <summary>The type of the tag's elements; Nothing where the item leaves the type to the device.</summary>
        Protected MustOverride ReadOnly Property ValueType As Type

        Protected Overridable Function DefaultValue() As Object
            Dim t As Type = If(ValueType, GetType(Integer))
            If t Is GetType(String) Then Return ""
            Return Activator.CreateInstance(t)
        End Function

        Private Function Key() As String
            If Group Is Nothing OrElse Group.Device Is Nothing Then
                Throw New InvalidOperationException("Item " & HWTagName & " is not in a group of a device.")
            End If
            Return Group.Device.StoreKey(HWTagName)
        End Function

        ''' <summary>Reads the tag and always reports the result through DataChanged.</summary>
        Public Sub Read()
            Refresh(True)
        End Sub

        Friend Sub Refresh(always As Boolean)
            Dim tagKey As String = Key()
            If String.IsNullOrEmpty(HWTagName) Then
                m_Quality = Quality.Bad
                m_Timestamp = DateTime.Now
                RaiseEvent Error(Me, New ItemEventArgs(1, "No tag name"))
                Return
            End If
            Dim stored As Object() = TagStore.Fetch(tagKey)
            Dim count As Integer = Math.Max(Elements, 1)
            Dim fresh(count - 1) As Object
            For i As Integer = 0 To count - 1
                fresh(i) = If(stored IsNot Nothing AndAlso i < stored.Length, stored(i), DefaultValue())
            Next
            Dim changed As Boolean
            SyncLock Me
                changed = Not m_Read OrElse m_Quality <> Quality.Good OrElse Not fresh.SequenceEqual(m_Values)
                m_Stored = stored
                m_Values = fresh
                m_Quality = Quality.Good
                m_Timestamp = DateTime.Now
                m_Read = True
            End SyncLock
            If always OrElse changed Then RaiseEvent DataChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Stores the value (an array gives one value an element) in the item's type, or in the type
        ''' the tag already holds where the item names none.</summary>
        Public Sub Write(value As Object)
            Dim tagKey As String = Key()
            Dim written As Object()
            If TypeOf value Is Array Then
                written = CType(value, Array).Cast(Of Object)().ToArray()
            Else
                written = New Object() {value}
            End If
            Dim target As Type = ValueType
            If target Is Nothing Then
                Dim held As Object() = TagStore.Fetch(tagKey)
                If held IsNot Nothing AndAlso held.Length > 0 AndAlso held(0) IsNot Nothing Then target = held(0).GetType()
            End If
            If target IsNot Nothing Then
                For i As Integer = 0 To written.Length - 1
                    written(i) = CTypeDynamic(written(i), target)
                Next
            End If
            TagStore.Put(tagKey, written)
        End Sub
    End Class

End Namespace
