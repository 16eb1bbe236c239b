' Stands in for the AutomatedSolutions ASComm (ASCommStd) Siemens S7 channel (S7-200 to S7-1500): channel, device,
' group, item and the S7 system data structures, over the in-memory tag store of Common.vb; no network.
Imports System.Reflection

Namespace AutomatedSolutions.ASCommStd.SI.S7

    Public Enum DataType
        [Byte]
        UInt8 = [Byte]
        [SByte]
        Int8 = [SByte]
        Int16
        Int32
        UInt16
        UInt32
        Real
        BCD8
        BCD16
        BCD32
        [String]
        WString
        [Structure]
        Struct = [Structure]
    End Enum

    Public Enum Model
        S7_200
        S7_300
        S7_400
        S7_1200
        S7_1500
    End Enum

    Public Enum LinkType
        PCToPLC
        OP
        PG
    End Enum

    Public Class Device
        Inherits DeviceBase(Of Group)

        Public Sub New(routePath As String, model As Model)
            Me.RoutePath = routePath
            Me.Model = model
        End Sub

        Public Property Model As Model
        Public Property Link As LinkType = LinkType.PCToPLC
    End Class

    Public Class Group
        Inherits GroupBase(Of Item)

        Public Sub New(active As Boolean, updateRate As Integer)
            MyBase.New(active, updateRate)
        End Sub
    End Class

    Public Class Item
        Inherits ItemBase

        Public Sub New(label As String, hwTagName As String, dataType As DataType)
            Me.New(label, hwTagName, 1, dataType)
        End Sub

        Public Sub New(label As String, hwTagName As String, elements As Integer, dataType As DataType)
            MyBase.New(label, hwTagName, elements)
            HWDataType = dataType
        End Sub

        Public Property HWDataType As DataType
        Public Property Description As String = ""
        Public Property StringLength As Integer = 254
        Public Property StructureLength As Integer
        Public Property OptimizeReads As Boolean

        ''' <summary>A structure takes whatever its fields are written with: Nothing.</summary>
        Protected Overrides ReadOnly Property ValueType As Type
            Get
                Select Case HWDataType
                    Case DataType.Byte, DataType.BCD8 : Return GetType(Byte)
                    Case DataType.SByte : Return GetType(SByte)
                    Case DataType.Int16, DataType.BCD16 : Return GetType(Short)
                    Case DataType.Int32, DataType.BCD32 : Return GetType(Integer)
                    Case DataType.UInt16 : Return GetType(UShort)
                    Case DataType.UInt32 : Return GetType(UInteger)
                    Case DataType.Real : Return GetType(Single)
                    Case DataType.String, DataType.WString : Return GetType(String)
                    Case Else : Return Nothing
                End Select
            End Get
        End Property

        ''' <summary>An unwritten structure reads as zero bytes.</summary>
        Protected Overrides Function DefaultValue() As Object
            If HWDataType = DataType.Structure Then Return CByte(0)
            Return MyBase.DefaultValue()
        End Function

        ''' <summary>Fills the structure's fields, in declaration order, from the values the last read found
        ''' written; a structure never written keeps its defaults.</summary>
        Public Sub GetStructuredValues(target As Data.StructureBase)
            If m_Stored IsNot Nothing Then target.Fill(m_Stored)
        End Sub
    End Class

End Namespace

Namespace AutomatedSolutions.ASCommStd.SI.S7.Net

    Public Class Channel
        Inherits ChannelBase(Of Device)
    End Class

End Namespace

Namespace AutomatedSolutions.ASCommStd.SI.S7.Data

    Public MustInherit Class StructureBase
        ''' <summary>Size of the structure in the controller's memory, in bytes.</summary>
        Public MustOverride Function GetStructureLength() As Integer

        Friend Sub Fill(values As Object())
            Dim fields = Me.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance).OrderBy(Function(f) f.MetadataToken).ToArray()
            For i As Integer = 0 To Math.Min(fields.Length, values.Length) - 1
                fields(i).SetValue(Me, CTypeDynamic(values(i), fields(i).FieldType))
            Next
        End Sub
    End Class

    Public Class COUNTER
        Inherits StructureBase
        Public Current As Short
        Public Overrides Function GetStructureLength() As Integer
            Return 2
        End Function
    End Class

    Public Class TIMER
        Inherits StructureBase
        Public Current As Short
        Public Overrides Function GetStructureLength() As Integer
            Return 2
        End Function
    End Class

    Public Class [DATE]
        Inherits StructureBase
        Public DateString As String = "1990-01-01"
        Public Overrides Function GetStructureLength() As Integer
            Return 2
        End Function
    End Class

    Public Class TIME
        Inherits StructureBase
        Public TimeString As String = "T#0ms"
        Public Overrides Function GetStructureLength() As Integer
            Return 4
        End Function
    End Class

    Public Class TIME_OF_DAY
        Inherits StructureBase
        Public TimeString As String = "00:00:00.000"
        Public Overrides Function GetStructureLength() As Integer
            Return 4
        End Function
    End Class

    ''' <summary>Year is two-digit (the caller adds 2000 below 2000).</summary>
    Public Class DT
        Inherits StructureBase
        Public Year As Integer
        Public Month As Integer = 1
        Public Day As Integer = 1
        Public Hour As Integer
        Public Minute As Integer
        Public Second As Integer
        Public Millisecond As Integer
        Public Overrides Function GetStructureLength() As Integer
            Return 8
        End Function
    End Class

    Public Class DTL
        Inherits StructureBase
        Public Year As Integer = 1970
        Public Month As Integer = 1
        Public Day As Integer = 1
        Public Hour As Integer
        Public Minute As Integer
        Public Second As Integer
        Public Overrides Function GetStructureLength() As Integer
            Return 12
        End Function
    End Class

    Public Class ERROR_STRUCT
        Inherits StructureBase
        Public ERROR_ID As Integer
        Public Overrides Function GetStructureLength() As Integer
            Return 28
        End Function
    End Class

    ''' <summary>IEC timer; ELAPSED in milliseconds.</summary>
    Public Class IEC_TIMER
        Inherits StructureBase
        Public ELAPSED As Integer
        Public Overrides Function GetStructureLength() As Integer
            Return 16
        End Function
    End Class

    Public Class IEC_COUNTER
        Inherits StructureBase
        Public COUNT_VALUE As Short
        Public Overrides Function GetStructureLength() As Integer
            Return 6
        End Function
    End Class

    Public Class IEC_SCOUNTER
        Inherits StructureBase
        Public COUNT_VALUE As SByte
        Public Overrides Function GetStructureLength() As Integer
            Return 4
        End Function
    End Class

    Public Class IEC_DCOUNTER
        Inherits StructureBase
        Public COUNT_VALUE As Integer
        Public Overrides Function GetStructureLength() As Integer
            Return 12
        End Function
    End Class

    Public Class IEC_UCOUNTER
        Inherits StructureBase
        Public COUNT_VALUE As UShort
        Public Overrides Function GetStructureLength() As Integer
            Return 6
        End Function
    End Class

    Public Class IEC_USCOUNTER
        Inherits StructureBase
        Public COUNT_VALUE As Byte
        Public Overrides Function GetStructureLength() As Integer
            Return 4
        End Function
    End Class

    Public Class IEC_UDCOUNTER
        Inherits StructureBase
        Public COUNT_VALUE As UInteger
        Public Overrides Function GetStructureLength() As Integer
            Return 12
        End Function
    End Class

End Namespace
