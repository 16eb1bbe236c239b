' Defines the protobuf-net message contracts for browsing tags and groups. Request classes carry a
' Version, browse options and, in most of them, a U_EP credentials object. Result classes carry a
' Success flag, an ErrorString and an array of item records (TagNVQT, TagNQ, GroupNQ or
' GroupInfo). Each serialized member is bound to a fixed ProtoMember number, so the wire layout
' follows those numbers, not property names or declaration order. The UserName and
' EncryptedPassword helpers hold no state of their own: they read and write through UEP and create
' it on first assignment. The Serializable attribute also lets the same objects go through .NET
' field-based serialization, which copies the private backing fields.
Imports ProtoBuf
''' <summary>
''' Browse request whose tags 1 to 5 match tags 1 to 5 of Get_TagNVQTs and Get_TagNQs. The shared
''' fields therefore sit at the same wire positions in all three messages.
''' </summary>
<Serializable, ProtoContract> _
Friend Class Get_Tag_Names
    ''' <summary>
    ''' As a Short, Version is limited to -32768..32767, and protobuf-net encodes it as a varint
    ''' under tag 1.
    ''' </summary>
    Private _Version As Short
    ''' <summary>
    ''' The ProtoMember number is the field's identity on the wire. Renaming the property is
    ''' harmless, but renumbering or reusing a tag makes this class misread messages written under
    ''' the old numbering.
    ''' </summary>
    <ProtoMember(1)> _
    Friend Property Version() As Short
        Get
            Version = _Version
        End Get

        Set(value As Short)
            _Version = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing and stays so until assigned directly or through the UserName or
    ''' EncryptedPassword setters. When set, it is written as a nested message under tag 2.
    ''' </summary>
    Private _UEP As U_EP
    <ProtoMember(2)> _
    Friend Property UEP() As U_EP
        Get
            UEP = _UEP
        End Get

        Set(value As U_EP)
            _UEP = value
        End Set
    End Property

    ''' <summary>
    ''' Left as Nothing unless assigned. protobuf-net writes no entry for a Nothing string, so a
    ''' receiver sees the field as absent rather than empty.
    ''' </summary>
    Private _ReferenceGroup As String
    <ProtoMember(3)> _
    Friend Property ReferenceGroup() As String
        Get
            ReferenceGroup = _ReferenceGroup
        End Get

        Set(value As String)
            _ReferenceGroup = value
        End Set
    End Property

    Private _BrowseType As String
    <ProtoMember(4)> _
    Friend Property BrowseType() As String
        Get
            BrowseType = _BrowseType
        End Get

        Set(value As String)
            _BrowseType = value
        End Set
    End Property

    ''' <summary>
    ''' A False flag equals the type's default, which protobuf-net omits by default, so on reading
    ''' False and absent look the same.
    ''' </summary>
    Private _GetAllTagNames As Boolean
    <ProtoMember(5)> _
    Friend Property GetAllTagNames() As Boolean
        Get
            GetAllTagNames = _GetAllTagNames
        End Get

        Set(value As Boolean)
            _GetAllTagNames = value
        End Set
    End Property

    ''' <summary>
    ''' Has no ProtoMember attribute and no backing field, so it is never written on its own. The
    ''' name travels only inside the tag-2 UEP message.
    ''' </summary>
    Friend Property UserName() As String
        Get
            ' Returns "" rather than Nothing when no credentials object exists, so it can be read
            ' safely before anything is assigned.
            UserName = If(UEP Is Nothing, "", UEP.UserName)
        End Get

        Set(value As String)
            ' Lazily creates the credentials object with the password slot seeded as "". For
            ' example, setting UserName to a name and then EncryptedPassword on a fresh request
            ' builds U_EP(name, ""), then overwrites its EncryptedPassword, leaving one object
            ' that holds both.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                ' U_EP is a reference type (it is tested with Is Nothing). This line therefore
                ' changes the existing instance, and any other request holding the same object
                ' sees the new name too.
                UEP.UserName = value
            End If
        End Set
    End Property

    Friend Property EncryptedPassword() As String
        Get
            EncryptedPassword = If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get

        Set(value As String)
            ' Mirrors the UserName setter with the arguments swapped: the value goes into the
            ' second constructor argument and the name starts as "". Either property can be set
            ' first.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Keeps the Get_Tag_Names layout for tags 1 to 5 and adds ClientID at tag 6 plus the ShowValues
''' and ShowTimestamps switches at tags 7 and 8.
''' </summary>
<Serializable, ProtoContract> _
Friend Class Get_TagNVQTs
    Private _Version As Short
    <ProtoMember(1)> _
    Friend Property Version() As Short
        Get
            Version = _Version
        End Get

        Set(value As Short)
            _Version = value
        End Set
    End Property

    Private _UEP As U_EP
    <ProtoMember(2)> _
    Friend Property UEP() As U_EP
        Get
            UEP = _UEP
        End Get

        Set(value As U_EP)
            _UEP = value
        End Set
    End Property

    Private _ReferenceGroup As String
    <ProtoMember(3)> _
    Friend Property ReferenceGroup() As String
        Get
            ReferenceGroup = _ReferenceGroup
        End Get

        Set(value As String)
            _ReferenceGroup = value
        End Set
    End Property

    Private _BrowseType As String
    <ProtoMember(4)> _
    Friend Property BrowseType() As String
        Get
            BrowseType = _BrowseType
        End Get

        Set(value As String)
            _BrowseType = value
        End Set
    End Property

    Private _GetAllTagNames As Boolean
    <ProtoMember(5)> _
    Friend Property GetAllTagNames() As Boolean
        Get
            GetAllTagNames = _GetAllTagNames
        End Get

        Set(value As Boolean)
            _GetAllTagNames = value
        End Set
    End Property

    ''' <summary>
    ''' Refresh_TagNVQTs carries ClientID at tag 2 instead of 6, and there tag 2 means UEP. The two
    ''' request types are not interchangeable on the wire.
    ''' </summary>
    Private _ClientID As String
    <ProtoMember(6)> _
    Friend Property ClientID() As String
        Get
            ClientID = _ClientID
        End Get

        Set(value As String)
            _ClientID = value
        End Set
    End Property

    ''' <summary>
    ''' ShowValues and ShowTimestamps use tags 7 and 8 here but tags 3 and 4 in Refresh_TagNVQTs.
    ''' Both default to False, which protobuf-net omits by default.
    ''' </summary>
    Private _ShowValues As Boolean
    <ProtoMember(7)> _
    Friend Property ShowValues() As Boolean
        Get
            ShowValues = _ShowValues
        End Get

        Set(value As Boolean)
            _ShowValues = value
        End Set
    End Property

    Private _ShowTimestamps As Boolean
    <ProtoMember(8)> _
    Friend Property ShowTimestamps() As Boolean
        Get
            ShowTimestamps = _ShowTimestamps
        End Get

        Set(value As Boolean)
            _ShowTimestamps = value
        End Set
    End Property

    ''' <summary>
    ''' Same pass-through as in Get_Tag_Names: reads "" when UEP is Nothing and creates UEP with an
    ''' empty password on first set.
    ''' </summary>
    Friend Property UserName() As String
        Get
            UserName = If(UEP Is Nothing, "", UEP.UserName)
        End Get

        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates UEP with an empty user name if absent. Otherwise it changes only the password on the
    ''' existing instance.
    ''' </summary>
    Friend Property EncryptedPassword() As String
        Get
            EncryptedPassword = If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get

        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Uses the same tags 1 to 6 as Get_TagNVQTs but has no tags 7 and 8, so it carries no value or
''' timestamp switches. TagNQ, the record type of Get_TagNQsResult, likewise has no Value or
''' Timestamp.
''' </summary>
<Serializable, ProtoContract> _
Friend Class Get_TagNQs
    Private _Version As Short
    <ProtoMember(1)> _
    Friend Property Version() As Short
        Get
            Version = _Version
        End Get

        Set(value As Short)
            _Version = value
        End Set
    End Property

    Private _UEP As U_EP
    <ProtoMember(2)> _
    Friend Property UEP() As U_EP
        Get
            UEP = _UEP
        End Get

        Set(value As U_EP)
            _UEP = value
        End Set
    End Property

    Private _ReferenceGroup As String
    <ProtoMember(3)> _
    Friend Property ReferenceGroup() As String
        Get
            ReferenceGroup = _ReferenceGroup
        End Get

        Set(value As String)
            _ReferenceGroup = value
        End Set
    End Property

    Private _BrowseType As String
    <ProtoMember(4)> _
    Friend Property BrowseType() As String
        Get
            BrowseType = _BrowseType
        End Get

        Set(value As String)
            _BrowseType = value
        End Set
    End Property

    Private _GetAllTagNames As Boolean
    <ProtoMember(5)> _
    Friend Property GetAllTagNames() As Boolean
        Get
            GetAllTagNames = _GetAllTagNames
        End Get

        Set(value As Boolean)
            _GetAllTagNames = value
        End Set
    End Property

    ''' <summary>
    ''' Tag 6, the same number ClientID has in Get_TagNVQTs, so the two requests agree on their
    ''' first six fields.
    ''' </summary>
    Private _ClientID As String
    <ProtoMember(6)> _
    Friend Property ClientID() As String
        Get
            ClientID = _ClientID
        End Get

        Set(value As String)
            _ClientID = value
        End Set
    End Property

    ''' <summary>
    ''' Credential helpers repeated from Get_Tag_Names, with the same "" defaults and lazy creation
    ''' of UEP.
    ''' </summary>
    Friend Property UserName() As String
        Get
            UserName = If(UEP Is Nothing, "", UEP.UserName)
        End Get

        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    Friend Property EncryptedPassword() As String
        Get
            EncryptedPassword = If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get

        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds only Version, ClientID and the two display switches. With no UEP, ReferenceGroup or
''' BrowseType it needs no credential helpers, and its tags 2 to 4 differ from the same-named
''' members in Get_TagNVQTs.
''' </summary>
<Serializable, ProtoContract> _
Friend Class Refresh_TagNVQTs
    Private _Version As Short
    <ProtoMember(1)> _
    Friend Property Version() As Short
        Get
            Version = _Version
        End Get

        Set(value As Short)
            _Version = value
        End Set
    End Property

    ''' <summary>
    ''' Tag 2 here is a string, while in every class with a UEP tag 2 is a nested message. Reading
    ''' one type's payload as the other would misplace this field.
    ''' </summary>
    Private _ClientID As String
    <ProtoMember(2)> _
    Friend Property ClientID() As String
        Get
            ClientID = _ClientID
        End Get

        Set(value As String)
            _ClientID = value
        End Set
    End Property

    Private _ShowValues As Boolean
    <ProtoMember(3)> _
    Friend Property ShowValues() As Boolean
        Get
            ShowValues = _ShowValues
        End Get

        Set(value As Boolean)
            _ShowValues = value
        End Set
    End Property

    Private _ShowTimestamps As Boolean
    <ProtoMember(4)> _
    Friend Property ShowTimestamps() As Boolean
        Get
            ShowTimestamps = _ShowTimestamps
        End Get

        Set(value As Boolean)
            _ShowTimestamps = value
        End Set
    End Property
End Class

''' <summary>
''' Result envelope with Success at tag 1, ErrorString at tag 2 and the item array at tag 3.
''' Get_TagNQsResult, Get_GroupNQsResult and Get_GroupsResult repeat this shape.
''' </summary>
<Serializable, ProtoContract> _
Friend Class Get_TagNVQTsResult
    Private _Success As Boolean
    <ProtoMember(1)> _
    Friend Property Success() As Boolean
        Get
            Success = _Success
        End Get

        Set(value As Boolean)
            _Success = value
        End Set
    End Property

    Private _ErrorString As String
    <ProtoMember(2)> _
    Friend Property ErrorString() As String
        Get
            ErrorString = _ErrorString
        End Get

        Set(value As String)
            _ErrorString = value
        End Set
    End Property

    ''' <summary>
    ''' protobuf-net writes an array as repeated tag-3 entries. An empty array and Nothing both
    ''' produce no entries, and reading no entries leaves the property Nothing, so readers must
    ''' allow for Nothing as well as length zero.
    ''' </summary>
    Private _TagNVQTs() As TagNVQT
    <ProtoMember(3)> _
    Friend Property TagNVQTs() As TagNVQT()
        Get
            TagNVQTs = _TagNVQTs
        End Get

        Set(value As TagNVQT())
            _TagNVQTs = value
        End Set
    End Property
End Class

''' <summary>
''' Same three-tag envelope as Get_TagNVQTsResult, but the array holds TagNQ records.
''' </summary>
<Serializable, ProtoContract> _
Friend Class Get_TagNQsResult
    Private _Success As Boolean
    <ProtoMember(1)> _
    Friend Property Success() As Boolean
        Get
            Success = _Success
        End Get

        Set(value As Boolean)
            _Success = value
        End Set
    End Property

    Private _ErrorString As String
    <ProtoMember(2)> _
    Friend Property ErrorString() As String
        Get
            ErrorString = _ErrorString
        End Get

        Set(value As String)
            _ErrorString = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing after reading a message with no tag-3 entries, as with the other result
    ''' arrays.
    ''' </summary>
    Private _TagNQs() As TagNQ
    <ProtoMember(3)> _
    Friend Property TagNQs() As TagNQ()
        Get
            TagNQs = _TagNQs
        End Get

        Set(value As TagNQ())
            _TagNQs = value
        End Set
    End Property
End Class

''' <summary>
''' One tag record with names at tags 1 and 2, a Boolean Quality at tag 3, and Value and Timestamp
''' as plain strings at tags 4 and 5. Any parsing or formatting of value or time happens outside
''' this class.
''' </summary>
<Serializable, ProtoContract> _
Friend Class TagNVQT
    Private _FullName As String
    <ProtoMember(1)> _
    Friend Property FullName() As String
        Get
            FullName = _FullName
        End Get

        Set(value As String)
            _FullName = value
        End Set
    End Property

    Private _ShortName As String
    <ProtoMember(2)> _
    Friend Property ShortName() As String
        Get
            ShortName = _ShortName
        End Get

        Set(value As String)
            _ShortName = value
        End Set
    End Property

    ''' <summary>
    ''' Quality is a single Boolean, so it can hold only good or not good. A False quality, being
    ''' the default, is omitted on the wire.
    ''' </summary>
    Private _Quality As Boolean
    <ProtoMember(3)> _
    Friend Property Quality() As Boolean
        Get
            Quality = _Quality
        End Get

        Set(value As Boolean)
            _Quality = value
        End Set
    End Property

    ''' <summary>
    ''' Initialized to "" so an instance whose Value is never assigned holds "" rather than Nothing.
    ''' protobuf-net runs the constructor, and so this initializer, before applying fields it reads.
    ''' </summary>
    Private _Value As String = ""
    <ProtoMember(4)> _
    Friend Property Value() As String
        Get
            Value = _Value
        End Get

        Set(value As String)
            _Value = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "" for the same reason as Value, so a record read without tag 5 gives "" rather
    ''' than Nothing.
    ''' </summary>
    Private _Timestamp As String = ""
    <ProtoMember(5)> _
    Friend Property Timestamp() As String
        Get
            Timestamp = _Timestamp
        End Get

        Set(value As String)
            _Timestamp = value
        End Set
    End Property
End Class

''' <summary>
''' Tags 1 to 3 match TagNVQT, so a TagNQ payload has the same layout as a TagNVQT with tags 4 and 5
''' absent.
''' </summary>
<Serializable, ProtoContract> _
Friend Class TagNQ
    Private _FullName As String
    <ProtoMember(1)> _
    Friend Property FullName() As String
        Get
            FullName = _FullName
        End Get

        Set(value As String)
            _FullName = value
        End Set
    End Property

    Private _ShortName As String
    <ProtoMember(2)> _
    Friend Property ShortName() As String
        Get
            ShortName = _ShortName
        End Get

        Set(value As String)
            _ShortName = value
        End Set
    End Property

    Private _Quality As Boolean
    <ProtoMember(3)> _
    Friend Property Quality() As Boolean
        Get
            Quality = _Quality
        End Get

        Set(value As Boolean)
            _Quality = value
        End Set
    End Property
End Class

''' <summary>
''' Envelope for group records, with Success and ErrorString at tags 1 and 2 and GroupNQ entries at
''' tag 3.
''' </summary>
<Serializable, ProtoContract> _
Friend Class Get_GroupNQsResult
    Private _Success As Boolean
    <ProtoMember(1)> _
    Friend Property Success() As Boolean
        Get
            Success = _Success
        End Get

        Set(value As Boolean)
            _Success = value
        End Set
    End Property

    Private _ErrorString As String
    <ProtoMember(2)> _
    Friend Property ErrorString() As String
        Get
            ErrorString = _ErrorString
        End Get

        Set(value As String)
            _ErrorString = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other result arrays, Nothing after reading a message with no tag-3 entries.
    ''' </summary>
    Private _GroupNQs() As GroupNQ
    <ProtoMember(3)> _
    Friend Property GroupNQs() As GroupNQ()
        Get
            GroupNQs = _GroupNQs
        End Get

        Set(value As GroupNQ())
            _GroupNQs = value
        End Set
    End Property
End Class

''' <summary>
''' Tags 1 to 3 follow TagNQ, tag 4 adds NumberOfBadTags, and tags 5 to 12 hold the same Isa95 and
''' identifier members that GroupInfo keeps at tags 2 to 9. Copying between the two classes must map
''' by property name, not by tag.
''' </summary>
<Serializable, ProtoContract> _
Friend Class GroupNQ
    Private _FullName As String
    <ProtoMember(1)> _
    Friend Property FullName() As String
        Get
            FullName = _FullName
        End Get

        Set(value As String)
            _FullName = value
        End Set
    End Property

    Private _ShortName As String
    <ProtoMember(2)> _
    Friend Property ShortName() As String
        Get
            ShortName = _ShortName
        End Get

        Set(value As String)
            _ShortName = value
        End Set
    End Property

    Private _Quality As Boolean
    <ProtoMember(3)> _
    Friend Property Quality() As Boolean
        Get
            Quality = _Quality
        End Get

        Set(value As Boolean)
            _Quality = value
        End Set
    End Property

    ''' <summary>
    ''' Written as a varint. With protobuf-net's default encoding, a negative Integer costs ten
    ''' bytes on the wire, and zero is omitted.
    ''' </summary>
    Private _NumberOfBadTags As Integer
    <ProtoMember(4)> _
    Friend Property NumberOfBadTags() As Integer
        Get
            NumberOfBadTags = _NumberOfBadTags
        End Get

        Set(value As Integer)
            _NumberOfBadTags = value
        End Set
    End Property

    ''' <summary>
    ''' The Isa95 integers are stored as received. Nothing here checks them against a range; that
    ''' check is not made in this class.
    ''' </summary>
    Private _Isa95Level As Integer
    <ProtoMember(5)> _
    Friend Property Isa95Level() As Integer
        Get
            Isa95Level = _Isa95Level
        End Get
        Set(value As Integer)
            _Isa95Level = value
        End Set
    End Property

    Private _Isa95WorkCenterType As Integer
    <ProtoMember(6)> _
    Friend Property Isa95WorkCenterType() As Integer
        Get
            Isa95WorkCenterType = _Isa95WorkCenterType
        End Get
        Set(value As Integer)
            _Isa95WorkCenterType = value
        End Set
    End Property

    Private _Isa95WorkUnitType As Integer
    <ProtoMember(7)> _
    Friend Property Isa95WorkUnitType() As Integer
        Get
            Isa95WorkUnitType = _Isa95WorkUnitType
        End Get
        Set(value As Integer)
            _Isa95WorkUnitType = value
        End Set
    End Property

    Private _ExportNameOverride As String
    <ProtoMember(8)> _
    Friend Property ExportNameOverride() As String
        Get
            ExportNameOverride = _ExportNameOverride
        End Get
        Set(value As String)
            _ExportNameOverride = value
        End Set
    End Property

    Private _SiteId As String
    <ProtoMember(9)> _
    Friend Property SiteId() As String
        Get
            SiteId = _SiteId
        End Get
        Set(value As String)
            _SiteId = value
        End Set
    End Property

    Private _WorkUnitId As String
    <ProtoMember(10)> _
    Friend Property WorkUnitId() As String
        Get
            WorkUnitId = _WorkUnitId
        End Get
        Set(value As String)
            _WorkUnitId = value
        End Set
    End Property

    Private _EquipmentModuleId As String
    <ProtoMember(11)> _
    Friend Property EquipmentModuleId() As String
        Get
            EquipmentModuleId = _EquipmentModuleId
        End Get
        Set(value As String)
            _EquipmentModuleId = value
        End Set
    End Property

    Private _ControlModuleId As String
    <ProtoMember(12)> _
    Friend Property ControlModuleId() As String
        Get
            ControlModuleId = _ControlModuleId
        End Get
        Set(value As String)
            _ControlModuleId = value
        End Set
    End Property

End Class

''' <summary>
''' Same envelope shape as the other results, with GroupInfo records at tag 3.
''' </summary>
<Serializable, ProtoContract> _
Friend Class Get_GroupsResult
    Private _Success As Boolean
    <ProtoMember(1)> _
    Friend Property Success() As Boolean
        Get
            Success = _Success
        End Get

        Set(value As Boolean)
            _Success = value
        End Set
    End Property

    Private _ErrorString As String
    <ProtoMember(2)> _
    Friend Property ErrorString() As String
        Get
            ErrorString = _ErrorString
        End Get

        Set(value As String)
            _ErrorString = value
        End Set
    End Property

    Private _Groups() As GroupInfo
    <ProtoMember(3)> _
    Friend Property Groups() As GroupInfo()
        Get
            Groups = _Groups
        End Get

        Set(value As GroupInfo())
            _Groups = value
        End Set
    End Property
End Class

''' <summary>
''' Keyed by Name at tag 1 rather than FullName and ShortName, with no Quality or NumberOfBadTags.
''' Its other members are the set GroupNQ holds at tags 5 to 12, shifted here to tags 2 to 9.
''' </summary>
<Serializable, ProtoContract> _
Friend Class GroupInfo
    Private _Name As String
    <ProtoMember(1)> _
    Friend Property Name() As String
        Get
            Name = _Name
        End Get

        Set(value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Tag 2 here, but tag 5 in GroupNQ. The same holds, shifted by three, for every member down to
    ''' ControlModuleId.
    ''' </summary>
    Private _Isa95Level As Integer
    <ProtoMember(2)> _
    Friend Property Isa95Level() As Integer
        Get
            Isa95Level = _Isa95Level
        End Get
        Set(value As Integer)
            _Isa95Level = value
        End Set
    End Property

    Private _Isa95WorkCenterType As Integer
    <ProtoMember(3)> _
    Friend Property Isa95WorkCenterType() As Integer
        Get
            Isa95WorkCenterType = _Isa95WorkCenterType
        End Get
        Set(value As Integer)
            _Isa95WorkCenterType = value
        End Set
    End Property

    Private _Isa95WorkUnitType As Integer
    <ProtoMember(4)> _
    Friend Property Isa95WorkUnitType() As Integer
        Get
            Isa95WorkUnitType = _Isa95WorkUnitType
        End Get
        Set(value As Integer)
            _Isa95WorkUnitType = value
        End Set
    End Property

    Private _ExportNameOverride As String
    <ProtoMember(5)> _
    Friend Property ExportNameOverride() As String
        Get
            ExportNameOverride = _ExportNameOverride
        End Get
        Set(value As String)
            _ExportNameOverride = value
        End Set
    End Property

    Private _SiteId As String
    <ProtoMember(6)> _
    Friend Property SiteId() As String
        Get
            SiteId = _SiteId
        End Get
        Set(value As String)
            _SiteId = value
        End Set
    End Property

    Private _WorkUnitId As String
    <ProtoMember(7)> _
    Friend Property WorkUnitId() As String
        Get
            WorkUnitId = _WorkUnitId
        End Get
        Set(value As String)
            _WorkUnitId = value
        End Set
    End Property

    Private _EquipmentModuleId As String
    <ProtoMember(8)> _
    Friend Property EquipmentModuleId() As String
        Get
            EquipmentModuleId = _EquipmentModuleId
        End Get
        Set(value As String)
            _EquipmentModuleId = value
        End Set
    End Property

    Private _ControlModuleId As String
    <ProtoMember(9)> _
    Friend Property ControlModuleId() As String
        Get
            ControlModuleId = _ControlModuleId
        End Get
        Set(value As String)
            _ControlModuleId = value
        End Set
    End Property
End Class

''' <summary>
''' Shares tags 1 and 2 (Version and UEP) with the browse requests. Tags 3 and 4 mean GroupPath and
''' IsNewGroup here, not ReferenceGroup and BrowseType.
''' </summary>
<Serializable, ProtoContract> _
Friend Class Get_Valid_Isa95_Levels
    Private _Version As Short
    <ProtoMember(1)> _
    Friend Property Version() As Short
        Get
            Version = _Version
        End Get

        Set(value As Short)
            _Version = value
        End Set
    End Property

    Private _UEP As U_EP
    <ProtoMember(2)> _
    Friend Property UEP() As U_EP
        Get
            UEP = _UEP
        End Get

        Set(value As U_EP)
            _UEP = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing path is not written, so the receiver sees tag 3 as absent rather than as an empty
    ''' string.
    ''' </summary>
    Private _GroupPath As String
    <ProtoMember(3)> _
    Friend Property GroupPath() As String
        Get
            GroupPath = _GroupPath
        End Get

        Set(value As String)
            _GroupPath = value
        End Set
    End Property

    ''' <summary>
    ''' False is the default and is omitted on the wire, so only a True IsNewGroup is actually sent.
    ''' </summary>
    Private _IsNewGroup As Boolean
    <ProtoMember(4)> _
    Friend Property IsNewGroup() As Boolean
        Get
            IsNewGroup = _IsNewGroup
        End Get

        Set(value As Boolean)
            _IsNewGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Same credential pass-through as the other requests: reads "" without UEP and creates it on
    ''' first set.
    ''' </summary>
    Friend Property UserName() As String
        Get
            UserName = If(UEP Is Nothing, "", UEP.UserName)
        End Get

        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates UEP with an empty user name when none exists. Otherwise it updates the password on
    ''' the existing shared instance.
    ''' </summary>
    Friend Property EncryptedPassword() As String
        Get
            EncryptedPassword = If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get

        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class
