' Stands in for the AutomatedSolutions ASComm (ASCommStd) AB Logix channel (ControlLogix, CompactLogix, Micro800):
' channel, device, group and item over the in-memory tag store of Common.vb; no network.
Namespace AutomatedSolutions.ASCommStd.AB.Logix

    Public Enum TagType
        AUTO
        STD
        BOOL
        SINT
        INT
        DINT
        LINT
        USINT
        UINT
        UDINT
        ULINT
        REAL
        LREAL
        DWORD
        STR
    End Enum

    Public Enum Model
        ControlLogix
        LogixIO
        Micro800
    End Enum

    Public Class Device
        Inherits DeviceBase(Of Group)

        Public Sub New(routePath As String)
            Me.RoutePath = routePath
        End Sub

        Public Property Model As Model = Model.ControlLogix
    End Class

    Public Class Group
        Inherits GroupBase(Of Item)

        Public Sub New(active As Boolean, updateRate As Integer)
            MyBase.New(active, updateRate)
        End Sub
    End Class

    Public Class Item
        Inherits ItemBase

        Public Sub New()
            Me.New("", "", 1, TagType.AUTO)
        End Sub

        Public Sub New(label As String, hwTagName As String)
            Me.New(label, hwTagName, 1, TagType.AUTO)
        End Sub

        Public Sub New(label As String, hwTagName As String, elements As Integer)
            Me.New(label, hwTagName, elements, TagType.AUTO)
        End Sub

        Public Sub New(label As String, hwTagName As String, elements As Integer, tagType As TagType)
            MyBase.New(label, hwTagName, elements)
            HWTagType = tagType
        End Sub

        Public Property HWTagType As TagType

        ''' <summary>AUTO and STD leave the type to the controller: Nothing.</summary>
        Protected Overrides ReadOnly Property ValueType As Type
            Get
                Select Case HWTagType
                    Case TagType.BOOL : Return GetType(Boolean)
                    Case TagType.SINT : Return GetType(SByte)
                    Case TagType.INT : Return GetType(Short)
                    Case TagType.DINT, TagType.DWORD : Return GetType(Integer)
                    Case TagType.LINT : Return GetType(Long)
                    Case TagType.USINT : Return GetType(Byte)
                    Case TagType.UINT : Return GetType(UShort)
                    Case TagType.UDINT : Return GetType(UInteger)
                    Case TagType.ULINT : Return GetType(ULong)
                    Case TagType.REAL : Return GetType(Single)
                    Case TagType.LREAL : Return GetType(Double)
                    Case TagType.STR : Return GetType(String)
                    Case Else : Return Nothing
                End Select
            End Get
        End Property
    End Class

End Namespace

Namespace AutomatedSolutions.ASCommStd.AB.Logix.Net

    Public Class Channel
        Inherits ChannelBase(Of Device)
    End Class

End Namespace
