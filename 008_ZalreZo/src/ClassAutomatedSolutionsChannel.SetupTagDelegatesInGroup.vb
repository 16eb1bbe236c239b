' Rebuilds one channel's polling setup from PollingList, whose keys are poll times in seconds and
' whose values map each PLC address to the tags that read it. It empties every group of the
' ABLogix, ABClassic or Siemens device but keeps the groups themselves. For each poll rate it
' finds or adds the group with that update rate in milliseconds, builds one library item per tag
' with DataChanged and Error handlers attached, and adds all of that rate's items to the group at
' once. Along the way it refills m_AddressesAndDelegates (address to tags) and
' m_WriteAddressesWithIndexList (item name to group and item position), so both are empty or
' partly filled until the call ends. Failures are caught per address, per poll rate and for the
' whole call, each reported once through a latched flag that a later success clears with an OK
' message, and an optional trace is written at the end even after an exception.
Imports System.Text
Imports AutomatedSolutions.ASCommStd.AB.Legacy
Imports AutomatedSolutions.ASCommStd.SI
Imports BrateRa.ClassParameterSiemensTag

Imports System.Threading

Imports NormeTra.UaClient
Imports NormeTra.UaBase
Imports NormeTra.UaServer
Imports System.Collections.Concurrent

Partial Public Class ClassAutomatedSolutionsChannel
    Implements IDriverChannel

    ''' <summary>
    ''' Setup the Tag Data Change Delegates
    ''' </summary>Programatically create delegates for tags
    Private Sub SetupTagDelegatesInGroup()

        ' CreateLog is read from the transaction-logging flag once, at entry, so a trace is either
        ' built for the whole call or not at all. Log is only created when CreateLog is True, and
        ' every later use of Log sits behind the same check.
        Dim CreateLog As Boolean = False
        Dim Log As StringBuilder

        ' Step1 only marks progress. Each stage overwrites it, and the three catch blocks put its
        ' last value into the logged and alarmed message. For example, a failure while building a
        ' typed Logix array item reports 184 or 185. The values are neither ordered nor
        ' consecutive (181-186, 100-110, -102), so a new stage should get a number not used
        ' elsewhere in this method.
        Dim Step1 As Integer = 0

        If FENREVELLogs.m_LogTransactionsABandSiemens = True Then
            CreateLog = True
            Log = New StringBuilder
            Log.AppendLine("SetupTagDelegatesInGroup:")

        End If

        ' This outer try catches anything thrown outside the per-rate and per-address handlers,
        ' such as while clearing groups or in Connect. It reports the failure as Configuration -
        ' 003 and abandons the rebuild, so any list already cleared stays empty until the next
        ' call.
        Try

            Step1 = 1


            Step1 = 2

            Step1 = 5

            ' GroupNumber holds the index, in the device's Groups collection, of the group used
            ' for the current poll rate. It is set by the lookup for each rate and stored with
            ' every item's position in m_WriteAddressesWithIndexList.
            Dim GroupNumber As Integer = 0

            ' Only the group variable for the current m_Driver is assigned. The other two stay
            ' Nothing, and they are never read, because the add stage tests the same m_Driver
            ' value before using a group.
            Dim MyABLogixGroup As AutomatedSolutions.ASCommStd.AB.Logix.Group
            Dim MyABClassicGroup As AutomatedSolutions.ASCommStd.AB.Legacy.Group
            Dim MySiemensGroup As AutomatedSolutions.ASCommStd.SI.S7.Group

            'Reset the lists (Done each poll rate )
            '--------------------------------------
            m_ItemsForDeviceRead.Clear()

            Step1 = 6


            ' Any of the three devices may be Nothing, so each is checked before use. Only the
            ' items are removed and the groups are kept, which lets the lookup by UpdateRate below
            ' reuse a group and keep its index. A rate that no longer appears in PollingList
            ' leaves an empty group behind.
            If myABLogixDevice IsNot Nothing Then

                If CreateLog = True Then
                    Log.AppendLine(" Clearing all groups")
                End If

                For Each Group As AutomatedSolutions.ASCommStd.AB.Logix.Group In myABLogixDevice.Groups
                    Group.Items.Clear()
                Next

            End If

            If myABClassicDevice IsNot Nothing Then

                If CreateLog = True Then
                    Log.AppendLine(" Clearing all groups")
                End If

                For Each Group As AutomatedSolutions.ASCommStd.AB.Legacy.Group In myABClassicDevice.Groups
                    Group.Items.Clear()
                Next

            End If

            If mySiemensDevice IsNot Nothing Then

                If CreateLog = True Then
                    Log.AppendLine(" Clearing all groups")
                End If


                For Each Group As AutomatedSolutions.ASCommStd.SI.S7.Group In mySiemensDevice.Groups
                    Group.Items.Clear()
                Next

            End If


            ' PollingList stays locked for the whole rebuild. Other code that locks it to change
            ' the polling configuration must therefore wait until every group, item and index
            ' entry has been rebuilt.
            SyncLock PollingList
                ' Connect is only tried when there is something to poll and the device for the
                ' selected driver has not been created yet. If the device is still Nothing
                ' afterwards, the first Groups access in the loop throws, and the failure is
                ' reported per poll rate as Configuration - 005.
                If PollingList.Count > 0 Then
                    Step1 = 7

                    If m_Driver = DriverTypes.ABLogix AndAlso myABLogixDevice Is Nothing Then

                        Connect("SetupTagDelegatesInGroup")

                    End If

                    If m_Driver = DriverTypes.ABClassic AndAlso myABClassicDevice Is Nothing Then

                        Connect("SetupTagDelegatesInGroup")

                    End If

                    If m_Driver = DriverTypes.Siemens AndAlso mySiemensDevice Is Nothing Then

                        Connect("SetupTagDelegatesInGroup")

                    End If
                End If

                Step1 = 8
                ' The index list is cleared under its own lock, but that lock is released before
                ' the loop refills it. A reader that takes the same lock in between can find it
                ' empty, or filled for only some of the poll rates.
                SyncLock m_WriteAddressesWithIndexList
                    m_WriteAddressesWithIndexList.Clear()
                End SyncLock

                Step1 = 9

                ' m_AddressesAndDelegates is rebuilt from scratch in this pass. An address/tag
                ' pair is only registered after that tag's item was built without an exception.
                m_AddressesAndDelegates.Clear()

                Step1 = 10

                For Each PollingListEntry In PollingList

                    ' This per-rate try means a failure abandons only the current poll rate: its
                    ' items are not added to its group and its index entries are not written. The
                    ' failure is reported as Configuration - 005, and the loop continues with the
                    ' next key.
                    Try

                        'PollingListEntry key = Group Poll Time in Seconds
                        'Value: Address list

                        Step1 = 11

                        ' CDbl accepts a numeric key or a numeric string; a string is parsed with
                        ' the current culture, and a non-numeric one throws. UpdateRate is in
                        ' milliseconds: key 0.25 gives 250 and key 2 gives 2000. CInt rounds to
                        ' the nearest integer, with ties to even, so keys 0.5 and 0.5004 both give
                        ' 500 and end up in the same group.
                        Dim UpdateRateDoubleValue = CDbl(PollingListEntry.Key)

                        Dim UpdateRate As Integer = CInt(UpdateRateDoubleValue * 1000)

                        '=============================================================================================================

                        Dim AddressList = CType(PollingListEntry.Value, Dictionary(Of String, Object))


                        'Create a list to store Items for each address



                        Dim MyItems As New List(Of Object)

                        ' AddressList, cast just above, maps each address to a List(Of Object) of
                        ' the tags reading it; a value of any other type makes the cast throw and
                        ' skips this rate. MyItems collects every item built for this rate, so
                        ' they can be added to the group in a single AddRange after all addresses
                        ' are done.
                        Step1 = 12

                        ' GroupExist records whether a group with exactly this UpdateRate was
                        ' found. When it stays False, a new group is created and added to the
                        ' device.
                        Dim GroupExist As Boolean = False

                        '==================================================POLLING==============================================================
                        '=================================================GROUP EXISTS?=========================================================

                        Select Case m_Driver

                            '==================================================ABLOGIX==============================================================

                            Case DriverTypes.ABLogix


                                ' The lookup scans the groups in order and takes the first whose
                                ' UpdateRate equals the computed rate. For example, with kept
                                ' groups of 500 and 1000 ms, a rate of 1000 finds index 1 and sets
                                ' GroupNumber to 1.
                                If myABLogixDevice.Groups.Count > 0 Then

                                    For K As Integer = 0 To myABLogixDevice.Groups.Count - 1

                                        If CType(myABLogixDevice.Groups.Item(K), AutomatedSolutions.ASCommStd.AB.Logix.Group).UpdateRate = UpdateRate Then
                                            MyABLogixGroup = myABLogixDevice.Groups(K)
                                            GroupNumber = K
                                            GroupExist = True
                                            Exit For
                                        End If
                                    Next

                                End If

                                If GroupExist = False Then
                                    ' GroupNumber is read before the Add, so it equals the current
                                    ' count: with two existing groups the new group is numbered 2.
                                    ' The label follows "group_" & m_Name & "_" & rate, for
                                    ' example "group_Line1_500". The same label is stored in
                                    ' m_GroupsThatShouldBeActive, so it has to stay unique per
                                    ' rate within the channel.
                                    GroupNumber = myABLogixDevice.Groups.Count

                                    MyABLogixGroup = New AutomatedSolutions.ASCommStd.AB.Logix.Group(False, UpdateRate)
                                    MyABLogixGroup.Label = "group_" & m_Name & "_" & UpdateRate.ToString

                                    myABLogixDevice.Groups.Add(MyABLogixGroup)


                                End If

                                '==================================================ABCLASSIC==============================================================

                            Case DriverTypes.ABClassic


                                ' The Legacy device uses the same lookup-or-add rule as the Logix
                                ' branch, with the same index and label scheme. The three branches
                                ' should be kept in step.
                                If myABClassicDevice.Groups.Count > 0 Then

                                    For K As Integer = 0 To myABClassicDevice.Groups.Count - 1

                                        If CType(myABClassicDevice.Groups.Item(K), AutomatedSolutions.ASCommStd.AB.Legacy.Group).UpdateRate = UpdateRate Then
                                            MyABClassicGroup = myABClassicDevice.Groups(K)
                                            GroupNumber = K
                                            GroupExist = True
                                            Exit For
                                        End If
                                    Next

                                End If

                                If GroupExist = False Then
                                    GroupNumber = myABClassicDevice.Groups.Count

                                    MyABClassicGroup = New AutomatedSolutions.ASCommStd.AB.Legacy.Group(False, UpdateRate)
                                    MyABClassicGroup.Label = "group_" & m_Name & "_" & UpdateRate.ToString

                                    myABClassicDevice.Groups.Add(MyABClassicGroup)

                                End If

                                '==================================================SIEMENS==============================================================
                            Case DriverTypes.Siemens


                                ' The S7 device uses the same lookup-or-add rule. The Select has
                                ' no Case Else, so for any other m_Driver value no group is chosen
                                ' and the add stage further down does nothing.
                                If mySiemensDevice.Groups.Count > 0 Then

                                    For K As Integer = 0 To mySiemensDevice.Groups.Count - 1

                                        If CType(mySiemensDevice.Groups.Item(K), AutomatedSolutions.ASCommStd.SI.S7.Group).UpdateRate = UpdateRate Then
                                            MySiemensGroup = mySiemensDevice.Groups(K)
                                            GroupNumber = K
                                            GroupExist = True
                                            Exit For
                                        End If
                                    Next

                                End If

                                If GroupExist = False Then
                                    GroupNumber = mySiemensDevice.Groups.Count

                                    MySiemensGroup = New AutomatedSolutions.ASCommStd.SI.S7.Group(False, UpdateRate)
                                    MySiemensGroup.Label = "group_" & m_Name & "_" & UpdateRate.ToString

                                    mySiemensDevice.Groups.Add(MySiemensGroup)

                                End If

                        End Select

                        '=================================================END====================================================================
                        For Each AddressEntry In AddressList
                            ' Address is declared outside the per-address try so the catch block
                            ' can put it in the error message.
                            Dim Address = AddressEntry.Key

                            ' This per-address try means a failure skips the remaining tags of
                            ' this address only. It is reported as Configuration - 004, and the
                            ' loop goes on with the next address at the same rate, so one bad
                            ' address does not stop the others.
                            Try

                                Step1 = 13

                                ' Each address value must be a List(Of Object); anything else
                                ' throws here and is reported under Configuration - 004 for this
                                ' address.
                                Dim MonitoredAddressList = CType(AddressEntry.Value, List(Of Object))

                                Step1 = 14

                                ' The typed loop variable casts each element to
                                ' ClassDriverInterfaceABLogixRuntimeAddressUpdate, and this same
                                ' type is used for all three drivers, not only Logix. An element
                                ' of another type throws InvalidCastException at this point.
                                For Each MonitoredAddress As ClassDriverInterfaceABLogixRuntimeAddressUpdate In MonitoredAddressList


                                    ' HWTagName joins the tag path and the address with "_|_": tag
                                    ' "Area1/Pump1" at address "N7:0" gives "Area1/Pump1_|_N7:0".
                                    ' Because the tag path is part of the name, two tags reading
                                    ' the same address get two separate items. This name is also
                                    ' the key of m_WriteAddressesWithIndexList.
                                    Dim HWTagName As String = MonitoredAddress.FullTagPath & "_|_" & Address

                                    ' The three driver blocks are separate Ifs, but m_Driver
                                    ' matches at most one of them, so each tag yields one item, or
                                    ' none for another driver value. Even with no item, the tag is
                                    ' still registered in m_AddressesAndDelegates below.
                                    If m_Driver = DriverTypes.ABLogix Then

                                        Step1 = 15

                                        Step1 = 16

                                        Dim MyNewItem As AutomatedSolutions.ASCommStd.AB.Logix.Item


                                        '=================================================LOGIX DATA TYPE======================================================================




                                        Dim ABType As ClassFENREVELProperties.ABLogixDataTypes = MonitoredAddress.m_ABDataType

                                        ' In simulation, array types and text types pass
                                        ' ArrayLength as the element count, scalar types pass 1,
                                        ' and ObjectType uses AUTO with ArrayLength. For example,
                                        ' ArraySingle with length 10 gives a 10-element REAL item,
                                        ' while SingleFloat gives a single REAL.
                                        If m_Simulate = True Then

                                            Step1 = 17

                                            Select Case CType(MonitoredAddress.TagDataType, ClassFENREVELProperties.DataTypeTypes)

                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayBool
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.BOOL)

                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayByte
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.SINT)

                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayDouble
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.LREAL)

                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayInteger
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.DINT)

                                                Case ClassFENREVELProperties.DataTypeTypes.ArraySingle
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.REAL)

                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayString
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.STR)

                                                Case ClassFENREVELProperties.DataTypeTypes.ByteInteger
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.USINT)

                                                Case ClassFENREVELProperties.DataTypeTypes.DoubleFloat
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.LREAL)

                                                Case ClassFENREVELProperties.DataTypeTypes.IntegerNumber
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.DINT)

                                                ' TextString and JSON both map to STR, and unlike
                                                ' the scalar cases they are sized by ArrayLength
                                                ' rather than a fixed 1.
                                                Case ClassFENREVELProperties.DataTypeTypes.TextString, ClassFENREVELProperties.DataTypeTypes.JSON
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.STR)

                                                Case ClassFENREVELProperties.DataTypeTypes.LogicalDiscrete
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.BOOL)

                                                Case ClassFENREVELProperties.DataTypeTypes.LongInteger
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.LINT)

                                                Case ClassFENREVELProperties.DataTypeTypes.ObjectType
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.AUTO)

                                                Case ClassFENREVELProperties.DataTypeTypes.SByteInteger
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.SINT)

                                                Case ClassFENREVELProperties.DataTypeTypes.ShortInteger
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.INT)

                                                Case ClassFENREVELProperties.DataTypeTypes.SingleFloat
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.REAL)

                                                Case ClassFENREVELProperties.DataTypeTypes.UIntegerNumber
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.UDINT)

                                                Case ClassFENREVELProperties.DataTypeTypes.ULongInteger
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.ULINT)

                                                Case ClassFENREVELProperties.DataTypeTypes.UShortInteger
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.UINT)

                                                ' Any TagDataType not listed above, including values
                                                ' added to the enum later, falls back to a single
                                                ' LREAL element.
                                                Case Else
                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.LREAL)

                                            End Select

                                        Else


                                            Step1 = 18

                                            ' For AUTO, the item is built without a type argument.
                                            ' An ArrayLength above 1 uses the element-count
                                            ' constructor and also sets Elements. An ArrayLength
                                            ' of 1 or less, including 0 or a negative value,
                                            ' builds a single item.
                                            If ABType = ClassFENREVELProperties.ABLogixDataTypes.AUTO Then

                                                If MonitoredAddress.ArrayLength > 1 Then

                                                    Step1 = 181

                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength)

                                                    Step1 = 182

                                                    MyNewItem.Elements = MonitoredAddress.ArrayLength

                                                Else

                                                    Step1 = 183

                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address)

                                                End If

                                            Else


                                                ' This maps ABLogixDataTypes onto the library's
                                                ' TagType member of the same name. The AUTO case
                                                ' cannot be reached here because AUTO was handled
                                                ' above, and any unlisted value falls back to AUTO.
                                                Dim ABDTYP As AutomatedSolutions.ASCommStd.AB.Logix.TagType


                                                Select Case ABType

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.AUTO
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.AUTO

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.BOOL
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.BOOL

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.SINT
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.SINT

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.DINT
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.DINT

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.REAL
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.REAL

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.STR
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.STR

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.LINT
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.LINT

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.USINT
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.USINT

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.UDINT
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.UDINT

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.ULINT
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.ULINT

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.LREAL
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.LREAL

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.DWORD
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.DWORD

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.INT
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.INT

                                                    Case ClassFENREVELProperties.ABLogixDataTypes.UINT
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.UINT

                                                    Case Else
                                                        ABDTYP = AutomatedSolutions.ASCommStd.AB.Logix.TagType.AUTO

                                                End Select

                                                Step1 = 184

                                                ' This uses the same array rule as the AUTO path:
                                                ' more than one element uses the count constructor
                                                ' and sets Elements. Otherwise a count of 1 is
                                                ' passed explicitly together with the mapped type.
                                                If MonitoredAddress.ArrayLength > 1 Then

                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, MonitoredAddress.ArrayLength, ABDTYP)

                                                    Step1 = 185

                                                    MyNewItem.Elements = MonitoredAddress.ArrayLength

                                                Else

                                                    Step1 = 186

                                                    MyNewItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(HWTagName, Address, 1, ABDTYP)

                                                End If

                                            End If

                                        End If

                                        '=================================================END LOGIX DATA TYPE======================================================================
                                        Step1 = 19

                                        ' Every Logix item sends value changes to
                                        ' ABLogixItem_DataChanged and failures to Item_ErrorEvent.
                                        ' Item_ErrorEvent is shared by all three drivers.
                                        Step1 = 20


                                        'Add Callback Events
                                        AddHandler MyNewItem.DataChanged, AddressOf ABLogixItem_DataChanged


                                        Step1 = 21


                                        AddHandler MyNewItem.Error, AddressOf Item_ErrorEvent

                                        Step1 = 22

                                        ' The item goes into MyItems here, not into the group. The
                                        ' group receives this rate's items in one AddRange after
                                        ' all addresses, so item positions are fixed only at that
                                        ' point.
                                        MyItems.Add(MyNewItem)

                                        Step1 = 23

                                        If CreateLog = True Then
                                            Log.AppendLine(" ABLogixItem added: Address: " & Address & " DataType: " & ABType.ToString & " Array Length: " & MonitoredAddress.ArrayLength.ToString)
                                        End If

                                    End If


                                    '==================================================ABCLASSIC==============================================================
                                    If m_Driver = DriverTypes.ABClassic Then

                                        Dim MyNewItem As AutomatedSolutions.ASCommStd.AB.Legacy.Item

                                        ' Legacy items are built without an explicit data type;
                                        ' only the element count varies. An ArrayLength above 1
                                        ' builds an array item and sets Elements, and any other
                                        ' value builds a single item.
                                        If MonitoredAddress.ArrayLength > 1 Then

                                            MyNewItem = New AutomatedSolutions.ASCommStd.AB.Legacy.Item(HWTagName, Address, MonitoredAddress.ArrayLength)

                                            MyNewItem.Elements = MonitoredAddress.ArrayLength

                                        Else

                                            MyNewItem = New AutomatedSolutions.ASCommStd.AB.Legacy.Item(HWTagName, Address)

                                        End If
                                        'Add Callback Events
                                        AddHandler MyNewItem.DataChanged, AddressOf ABClassicItem_DataChanged

                                        AddHandler MyNewItem.Error, AddressOf Item_ErrorEvent

                                        MyItems.Add(MyNewItem)

                                        If CreateLog = True Then
                                            Log.AppendLine(" ABClassicItem added: Address: " & Address & " Array Length: " & MonitoredAddress.ArrayLength.ToString)
                                        End If

                                    End If



                                    '==================================================SIEMENS==============================================================

                                    If m_Driver = DriverTypes.Siemens Then

                                        Step1 = 100

                                        Dim MyNewItem As AutomatedSolutions.ASCommStd.SI.S7.Item

                                        Dim SiemensDataType As AutomatedSolutions.ASCommStd.SI.S7.DataType

                                        Step1 = 101

                                        ' The Siemens type is read from the same m_ABDataType
                                        ' field the Logix branch uses, assigned here into a
                                        ' SiemensDataTypes variable. For Siemens tags, that field
                                        ' therefore has to hold a SiemensDataTypes value.
                                        Dim MyABDataType As ClassParameterSiemensTag.SiemensDataTypes = MonitoredAddress.m_ABDataType


                                        ' dType stays empty for plain types and carries the
                                        ' structure name for the named structure types. It ends up
                                        ' in the item's Description.
                                        Dim dType As String = ""

                                        Step1 = -102

                                        ' Only a positive StructLen is written to the item's
                                        ' StructureLength. Plain types and the generic Structure
                                        ' case leave it at -2, so the item's own StructureLength
                                        ' is not touched for them.
                                        Dim StructLen As Integer = -2 'MUST be -2 on default. New rule defined with Item

                                        ' The Select has no Case Else. An unlisted
                                        ' SiemensDataTypes value leaves SiemensDataType at its
                                        ' enum default, the zero value, and the item is still
                                        ' built with that type.
                                        Select Case MyABDataType

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_BCD16
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.BCD16

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_BCD32
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.BCD32

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_BCD8
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.BCD8

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Byte
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Byte

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int16
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Int16

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int32
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Int32

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_SByte
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.SByte

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Single
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Real

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_String
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.String

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_WString
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.WString


                                            ' The generic Structure case sets neither a name nor a
                                            ' length, unlike the named structures below. StructLen
                                            ' therefore stays at -2, and StructureLength is never
                                            ' set for these items.
                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Structure
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_UInt16
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.UInt16

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_UInt32
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.UInt32


                                            ' Each named structure maps to DataType.Structure and
                                            ' records its name in dType. It takes StructLen from a
                                            ' new instance of the matching library structure via
                                            ' GetStructureLength; that instance is used for
                                            ' nothing else.
                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_COUNTER
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "COUNTER"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.COUNTER
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_DATE
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "DATE"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.DATE
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_DT
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "DT"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.DT
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_DTL
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "DTL"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.DTL
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_ERROR_STRUCT
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "ERROR_STRUCT"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.ERROR_STRUCT
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_COUNTER
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "IEC_COUNTER"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_COUNTER
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_DCOUNTER
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "IEC_DCOUNTER"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_DCOUNTER
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_SCOUNTER
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "IEC_SCOUNTER"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_SCOUNTER
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_TIMER
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "IEC_TIMER"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_TIMER
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_UCOUNTER
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "IEC_UCOUNTER"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_UCOUNTER
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_UDCOUNTER
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "IEC_UDCOUNTER"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_UDCOUNTER
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_USCOUNTER
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "IEC_USCOUNTER"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_USCOUNTER
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_TIME
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "TIME"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.TIME
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_TIME_OF_DAY
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "TIME_OF_DAY"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.TIME_OF_DAY
                                                StructLen = S7Structure.GetStructureLength

                                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_TIMER
                                                SiemensDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Structure
                                                dType = "TIMER"
                                                Dim S7Structure As New AutomatedSolutions.ASCommStd.SI.S7.Data.TIMER
                                                StructLen = S7Structure.GetStructureLength


                                        End Select

                                        Step1 = 103

                                        ' An ArrayLength above 1 builds an array item and sets
                                        ' Elements; otherwise the single-value constructor is used
                                        ' with the mapped type. StructureLength is applied only
                                        ' after construction, and only when StructLen is positive.
                                        If MonitoredAddress.ArrayLength > 1 Then

                                            MyNewItem = New AutomatedSolutions.ASCommStd.SI.S7.Item(HWTagName, Address, MonitoredAddress.ArrayLength, SiemensDataType)

                                            MyNewItem.Elements = MonitoredAddress.ArrayLength

                                        Else

                                            MyNewItem = New AutomatedSolutions.ASCommStd.SI.S7.Item(HWTagName, Address, SiemensDataType)

                                        End If

                                        If StructLen > 0 Then
                                            MyNewItem.StructureLength = StructLen
                                        End If


                                        Step1 = 104

                                        Step1 = 105

                                        ' Description and StringLength are set on every Siemens
                                        ' item. StringLength is copied from the tag unchanged,
                                        ' whatever the data type.
                                        MyNewItem.Description = dType
                                        MyNewItem.StringLength = MonitoredAddress.StringLength

                                        Step1 = 106

                                        'Add Callback Events
                                        AddHandler MyNewItem.DataChanged, AddressOf SiemensItem_DataChanged

                                        Step1 = 107


                                        AddHandler MyNewItem.Error, AddressOf Item_ErrorEvent

                                        Step1 = 108

                                        ' OptimizeReads follows the channel-wide
                                        ' SiemensOptimizedPolling setting, so every Siemens item
                                        ' in every group gets the same value.
                                        MyNewItem.OptimizeReads = SiemensOptimizedPolling

                                        MyItems.Add(MyNewItem)

                                        Step1 = 109

                                        Step1 = 110

                                        If CreateLog = True Then
                                            Log.AppendLine(" SiemensItem added: Address: " & Address & " DataType: " & MyABDataType.ToString & " Array Length: " & MonitoredAddress.ArrayLength.ToString)
                                        End If

                                    End If


                                    'Add all addresses and delegates to the main list. Discrete outputs CAN be double addressed
                                    If m_AddressesAndDelegates.ContainsKey(Address) Then

                                        ' m_AddressesAndDelegates maps each address to a
                                        ' Dictionary keyed by FullTagPath. For example, tags A and
                                        ' B both at one address give one entry holding two tags.
                                        ' If the same tag path appears twice for an address, the
                                        ' later entry replaces the earlier one instead of
                                        ' throwing.
                                        Dim ValueList = CType(m_AddressesAndDelegates.Item(Address), Dictionary(Of String, Object))

                                        If ValueList.ContainsKey(MonitoredAddress.FullTagPath) Then
                                            ValueList.Item(MonitoredAddress.FullTagPath) = MonitoredAddress
                                        Else
                                            ValueList.Add(MonitoredAddress.FullTagPath, MonitoredAddress)
                                        End If


                                    Else

                                        Step1 = 27

                                        ' This is the first tag seen for this address in the
                                        ' current pass, so its inner dictionary is created here.
                                        Dim ValueList As New Dictionary(Of String, Object)

                                        ValueList.Add(MonitoredAddress.FullTagPath, MonitoredAddress)

                                        m_AddressesAndDelegates.Add(Address, ValueList)

                                    End If

                                Next

                                Step1 = 24

                                Step1 = 25

                                ' m_SystemErrorConfig04 is a latch that an address failure sets.
                                ' The next address to complete clears it and logs "OK" once, plus
                                ' a non-error alarm when enabled. Repeated successes therefore add
                                ' no further log lines.
                                If m_SystemErrorConfig04 = True Then
                                    m_SystemErrorConfig04 = False
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")

                                    If IncludeOPCErrorsInAlarms = True Then

                                        Dim AlarmToCreate As ClassAlarmToProcess

                                        ' TimeStampIsUTC only decides whether the alarm time is
                                        ' Date.UtcNow or Date.Now. The other arguments are the
                                        ' same in both branches, with the sixth argument False for
                                        ' this OK alarm and True for the error alarms.
                                        If TimeStampIsUTC = True Then
                                            AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 4: OK", False, 0, Date.UtcNow, 0, False, True)
                                        Else
                                            AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 4: OK", False, 0, Date.Now, 0, False, True)
                                        End If
                                        ' AlarmsToProcessQueue is shared outside this method, so
                                        ' items are enqueued only while holding its lock.
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmToCreate)
                                        End SyncLock

                                    End If
                                End If

                            Catch ex As Exception
                                ' A blank address gets readable placeholder text so the error
                                ' message does not show an empty field.
                                Dim AddressText As String
                                If Address = "" Then
                                    AddressText = "Address is blank"
                                Else
                                    AddressText = Address
                                End If

                                ' Only the first failure after a success is logged and alarmed.
                                ' Later failures while the flag is still set are dropped, so the
                                ' message shows the first failing address and step, not the latest
                                ' one.
                                If m_SystemErrorConfig04 = False Then
                                    m_SystemErrorConfig04 = True
                                    ' StackFrame(0, True) captures this method's current frame
                                    ' with file and line information, which is attached to the
                                    ' logged error.
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: Address: " & AddressText & " Step: " & Step1.ToString & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                    If IncludeOPCErrorsInAlarms = True Then

                                        Dim AlarmToCreate As ClassAlarmToProcess

                                        If TimeStampIsUTC = True Then
                                            AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 4: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, True)
                                        Else
                                            AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 4: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0, Date.Now, 0, False, True)
                                        End If
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmToCreate)
                                        End SyncLock

                                    End If
                                End If

                            End Try


                        Next

                        Step1 = 28

                        Step1 = 29

                        ' Items are added and indexed while holding the index list's lock. A
                        ' reader that takes the same lock therefore never sees a group's new items
                        ' without their index entries.
                        SyncLock m_WriteAddressesWithIndexList

                            '=================================================ADD ITEMS TO GROUP=========================================================================

                            '=================================================ABLOGIX=========================================================================
                            If m_Driver = DriverTypes.ABLogix AndAlso myABLogixDevice IsNot Nothing Then

                                Step1 = 30

                                ' All of this rate's items are added in one call. The Cast to the
                                ' Logix Item type holds because only the Logix block filled
                                ' MyItems while m_Driver is ABLogix. If the device is Nothing,
                                ' this whole stage is skipped.
                                MyABLogixGroup.Items.AddRange(MyItems.Cast(Of AutomatedSolutions.ASCommStd.AB.Logix.Item).ToArray)

                                ' Only a positive rate records the group label in
                                ' m_GroupsThatShouldBeActive and may activate the group. A key of
                                ' 0 still gets a group with items, but this method never activates
                                ' it. When the channel is offline, the label is still recorded and
                                ' Active is left unchanged.
                                If UpdateRateDoubleValue > 0 Then


                                    If m_GroupsThatShouldBeActive.Contains(MyABLogixGroup.Label) = False Then
                                        m_GroupsThatShouldBeActive.Add(MyABLogixGroup.Label)
                                    End If

                                    If m_ChannelOffline = False Then
                                        MyABLogixGroup.Active = True
                                    End If

                                End If


                                Dim MyItem As AutomatedSolutions.ASCommStd.AB.Logix.Item



                                ' The trace lists only the items in MyItems, that is, those added
                                ' for this rate, not items already in the group.
                                If CreateLog = True Then

                                    For Each TheItem As AutomatedSolutions.ASCommStd.AB.Logix.Item In MyItems
                                        Log.AppendLine(" Adding Item " & TheItem.HWTagName & " to new Group with rate " & UpdateRate.ToString)
                                    Next

                                End If


                                ' Positions are recomputed over every item now in the group, so if
                                ' two keys rounded to the same rate, the earlier key's entries are
                                ' rewritten with the same values. Each entry pairs GroupNumber
                                ' with the item's position: the third item of group 1 gives (1,
                                ' 2). A name already present is overwritten, so the last position
                                ' wins.
                                For K As Integer = 0 To MyABLogixGroup.Items.Count - 1
                                    MyItem = CType(MyABLogixGroup.Items(K), AutomatedSolutions.ASCommStd.AB.Logix.Item)

                                    If m_WriteAddressesWithIndexList.ContainsKey(MyItem.HWTagName) = False Then
                                        m_WriteAddressesWithIndexList.Add(MyItem.HWTagName, New ClassABGroupNumberAndItemNumber(GroupNumber, K))
                                    Else
                                        m_WriteAddressesWithIndexList(MyItem.HWTagName) = New ClassABGroupNumberAndItemNumber(GroupNumber, K)
                                    End If

                                Next
                            End If

                            Step1 = 35

                            ' The Legacy group goes through the same add, activate and index
                            ' steps, with its positions stored in the same
                            ' ClassABGroupNumberAndItemNumber entries.
                            If m_Driver = DriverTypes.ABClassic AndAlso myABClassicDevice IsNot Nothing Then

                                MyABClassicGroup.Items.AddRange(MyItems.Cast(Of AutomatedSolutions.ASCommStd.AB.Legacy.Item).ToArray)

                                If UpdateRateDoubleValue > 0 Then


                                    If m_GroupsThatShouldBeActive.Contains(MyABClassicGroup.Label) = False Then
                                        m_GroupsThatShouldBeActive.Add(MyABClassicGroup.Label)
                                    End If

                                    If m_ChannelOffline = False Then
                                        MyABClassicGroup.Active = True
                                    End If

                                End If


                                Dim MyItem As AutomatedSolutions.ASCommStd.AB.Legacy.Item

                                If CreateLog = True Then

                                    For Each TheItem As AutomatedSolutions.ASCommStd.AB.Legacy.Item In MyItems
                                        Log.AppendLine(" Adding Item " & TheItem.HWTagName & " to new Group with rate " & UpdateRate.ToString)
                                    Next

                                End If

                                For K As Integer = 0 To MyABClassicGroup.Items.Count - 1
                                    MyItem = CType(MyABClassicGroup.Items(K), AutomatedSolutions.ASCommStd.AB.Legacy.Item)

                                    If m_WriteAddressesWithIndexList.ContainsKey(MyItem.HWTagName) = False Then
                                        m_WriteAddressesWithIndexList.Add(MyItem.HWTagName, New ClassABGroupNumberAndItemNumber(GroupNumber, K))
                                    Else
                                        m_WriteAddressesWithIndexList(MyItem.HWTagName) = New ClassABGroupNumberAndItemNumber(GroupNumber, K)
                                    End If

                                Next
                            End If

                            Step1 = 36

                            ' The S7 group goes through the same add, activate and index steps.
                            ' Here the label and index entries use the S7 group's own position,
                            ' taken from GroupNumber.
                            If m_Driver = DriverTypes.Siemens AndAlso mySiemensDevice IsNot Nothing Then

                                MySiemensGroup.Items.AddRange(MyItems.Cast(Of AutomatedSolutions.ASCommStd.SI.S7.Item).ToArray)

                                If UpdateRateDoubleValue > 0 Then


                                    If m_GroupsThatShouldBeActive.Contains(MySiemensGroup.Label) = False Then
                                        m_GroupsThatShouldBeActive.Add(MySiemensGroup.Label)
                                    End If

                                    If m_ChannelOffline = False Then
                                        MySiemensGroup.Active = True
                                    End If

                                End If


                                Dim MyItem As AutomatedSolutions.ASCommStd.SI.S7.Item

                                If CreateLog = True Then

                                    For Each TheItem As AutomatedSolutions.ASCommStd.SI.S7.Item In MyItems
                                        Log.AppendLine(" Adding Item " & TheItem.HWTagName & " to new Group with rate " & UpdateRate.ToString)
                                    Next

                                End If

                                For K As Integer = 0 To MySiemensGroup.Items.Count - 1
                                    MyItem = CType(MySiemensGroup.Items(K), AutomatedSolutions.ASCommStd.SI.S7.Item)

                                    If m_WriteAddressesWithIndexList.ContainsKey(MyItem.HWTagName) = False Then
                                        m_WriteAddressesWithIndexList.Add(MyItem.HWTagName, New ClassABGroupNumberAndItemNumber(GroupNumber, K))
                                    Else
                                        m_WriteAddressesWithIndexList(MyItem.HWTagName) = New ClassABGroupNumberAndItemNumber(GroupNumber, K)
                                    End If

                                Next
                            End If


                            '======================================================================================================================================
                        End SyncLock


                        ' This is the per-rate latch, Configuration - 005. Reaching this point
                        ' means the group lookup, the AddRange and the indexing all finished for
                        ' this rate, even if some addresses failed and were reported under 004.
                        If m_SystemErrorConfig05 = True Then
                            m_SystemErrorConfig05 = False
                            FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")
                            If IncludeOPCErrorsInAlarms = True Then
                                Dim AlarmToCreate As ClassAlarmToProcess
                                If TimeStampIsUTC = True Then
                                    AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-005", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 5: OK", False, 0, Date.UtcNow, 0, False, True)
                                Else
                                    AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-005", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 5: OK", False, 0, Date.Now, 0, False, True)
                                End If
                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmToCreate)
                                End SyncLock
                            End If
                        End If

                    Catch ex As Exception
                        ' As with 004, only the first per-rate failure after a success is
                        ' reported. This message carries the step but not an address, because the
                        ' failure happened outside the per-address handler.
                        If m_SystemErrorConfig05 = False Then
                            m_SystemErrorConfig05 = True
                            FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: Step: " & Step1.ToString & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                            If IncludeOPCErrorsInAlarms = True Then
                                Dim AlarmToCreate As ClassAlarmToProcess
                                If TimeStampIsUTC = True Then
                                    AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-005", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 5: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, True)
                                Else
                                    AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-005", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 5: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0, Date.Now, 0, False, True)
                                End If
                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmToCreate)
                                End SyncLock
                            End If
                        End If
                    End Try


                Next

            End SyncLock

            ' This is the method-level latch, Configuration - 003. It is reached once the loop
            ' over PollingList has finished, even if individual rates or addresses failed and were
            ' reported under 005 or 004.
            If m_SystemErrorABConfig03 = True Then
                m_SystemErrorABConfig03 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")
                If IncludeOPCErrorsInAlarms = True Then
                    Dim AlarmToCreate As ClassAlarmToProcess
                    If TimeStampIsUTC = True Then
                        AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 3: OK", False, 0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 3: OK", False, 0, Date.Now, 0, False, True)
                    End If
                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmToCreate)
                    End SyncLock
                End If
            End If

        Catch ex As Exception
            ' The first failure of the whole rebuild after a success is logged with its step and a
            ' stack frame, and alarmed if enabled. Further failures stay silent until a completed
            ' call clears the flag.
            If m_SystemErrorABConfig03 = False Then
                m_SystemErrorABConfig03 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: Step: " & Step1.ToString & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                If IncludeOPCErrorsInAlarms = True Then
                    Dim AlarmToCreate As ClassAlarmToProcess
                    If TimeStampIsUTC = True Then
                        AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 3: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToCreate = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " Channel: SetupTagDelegatesInGroup - 3: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0, Date.Now, 0, False, True)
                    End If
                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmToCreate)
                    End SyncLock
                End If
            End If
            ' The exception is also added to the trace, so the trace written below ends with the
            ' step where the rebuild stopped.
            If CreateLog = True Then
                Log.AppendLine(" *** SetupTagDelegatesInGroup: Step: " & Step1.ToString & " Exception: " & ex.Message)
            End If
        End Try

        ' The trace is written after the Try block, so it is saved whether or not the rebuild
        ' failed, under the name "Driver-" & m_Name.
        If CreateLog = True Then
            FENREVELLogs.LogCustomString("Driver-" & m_Name, Log.ToString)
        End If

    End Sub


End Class
