Option Strict On
Option Explicit On

Imports System
Imports System.Globalization
Imports System.Threading

Namespace oBIXDriver
    '''=========================================================================
    ''' <summary>
    ''' A tag as the driver tracks it. Carries both the immutable configuration
    ''' used to read and write the tag and mutable state updated while the
    ''' driver runs.
    ''' </summary>
    '''=========================================================================
    Friend NotInheritable Class ObixClientTag
        '---------------------------------------------------------------------
        ' Immutable configuration
        '---------------------------------------------------------------------
        ' Process-unique and never reused.
        Friend ReadOnly Id As String

        ' Path as configured in the driver tag table.
        Friend ReadOnly Path As String

        ' Identifies the tag to the server.
        Friend ReadOnly Href As String
        ''' <summary>
        ''' Which part of the server object the tag reads. AlarmRecord makes this an alarm tag
        ''' rather than a value tag.
        ''' </summary>
        Friend ReadOnly Field As ClassFENREVELProperties.oBIXTagFields
        ' Child to read for the value, if necessary to get the value.
        Friend ReadOnly ValueChild As String

        ' Data type with which values are converted when read and written.
        Friend ReadOnly DataType As ClassFENREVELProperties.DataType

        ' Poll interval requested for this tag.
        Friend ReadOnly RateSeconds As Double

        ' Delegate used for supplying values read from the tag.
        Friend Update As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues

        '---------------------------------------------------------------------
        ' Mutable state
        '---------------------------------------------------------------------
        ' Last reason recorded for this tag.
        Friend LastReason As String = ""

        ''' <summary>
        ''' Shared by all tags and changed only through Interlocked, so tags built concurrently
        ''' never get the same Id.
        ''' </summary>
        Private Shared s_LastId As Long

        '---------------------------------------------------------------------
        ' Build a tag from its driver tag entry. Any value missing from the
        ' driver interface data falls back to the assumed default.
        '---------------------------------------------------------------------
        Friend Sub New(entry As ClassDriverInterfaceTagAndDelegate)
            ' The first tag built gets Id "1". The invariant culture keeps the digits the same
            ' whatever the thread culture is.
            Id = Interlocked.Increment(s_LastId).ToString(CultureInfo.InvariantCulture)
            Path = entry.FullTagPath
            Update = entry.DelegateForValueUpdate

            ' Slot 0 is not read. A missing or wrongly typed slot takes its default, so an empty
            ' array gives an empty Href, the Value field, DoubleFloat and a rate of 0.
            Dim details As Object() = entry.DriverInterfaceData
            Href = Detail(Of String)(details, 1, "")
            Field = Detail(Of ClassFENREVELProperties.oBIXTagFields)(details, 2, ClassFENREVELProperties.oBIXTagFields.Value)
            ValueChild = Detail(Of String)(details, 3, "")
            DataType = ObixTagDetails.ConverterType(Detail(Of ClassParameter.DataTypeTypes)(details, 4, ClassParameter.DataTypeTypes.DoubleFloat))
            RateSeconds = Detail(Of Double)(details, 5, 0)
        End Sub

        '---------------------------------------------------------------------
        ' Fetch a driver interface data value, falling back when absent
        '---------------------------------------------------------------------
        Private Shared Function Detail(Of T)(details As Object(), index As Integer, fallback As T) As T
            ' The type test is exact. A null slot, or a boxed Integer in the Double slot, falls
            ' back to the default instead of being converted. The index must not be negative.
            If details Is Nothing OrElse index >= details.Length OrElse TypeOf details(index) IsNot T Then Return fallback
            Return CType(details(index), T)
        End Function

        '---------------------------------------------------------------------
        ' True when this tag raises alarm events rather than carrying a
        ' numeric value
        '---------------------------------------------------------------------
        Friend ReadOnly Property IsAlarmRecord As Boolean
            Get
                Return Field = ClassFENREVELProperties.oBIXTagFields.AlarmRecord
            End Get
        End Property

        '---------------------------------------------------------------------
        ' True when the read definition of this tag matches another, so tag
        ' entries can be merged into a single server read. Update is not
        ' part of this comparison
        '---------------------------------------------------------------------
        Friend Function SameRead(other As ObixClientTag) As Boolean
            ' Rates must be exactly equal as doubles for entries to merge. Id and Path are also
            ' left out of the comparison.
            Return Href = other.Href _
                AndAlso Field = other.Field _
                AndAlso ValueChild = other.ValueChild _
                AndAlso DataType = other.DataType _
                AndAlso RateSeconds = other.RateSeconds
        End Function

    End Class
End Namespace
