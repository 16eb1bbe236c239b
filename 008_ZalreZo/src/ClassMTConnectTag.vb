''' <summary>
''' Holds the descriptive attributes of one MTConnect data item for a tag, with every field
''' defaulting to an empty string or zero. The constructor fills the fields from its arguments and
''' picks the tag's data type from the MTConnect type.
''' </summary>
Public Class ClassMTConnectTag

    Friend TagName As String = ""

    Friend TagGroup As String = ""
    Friend DataType As String = "String"
    Friend Category As String = ""
    Friend Id As String = ""
    Friend Name As String = ""
    Friend MTConnectType As String = ""
    Friend MTConnectSubType As String = ""
    Friend Units As String = ""
    Friend NativeUnits As String = ""
    Friend Statistic As String = ""
    Friend Representation As String = ""
    Friend NativeScale As String = ""
    Friend SignificantDigits As Integer = 0
    Friend SampleRate As Double = 0
    Friend CoordinateSystem As String = ""

    Public Sub New(NewTagGroup As String, NewTagName As String, NewCategory As String, NewId As String, NewName As String, NewMTConnectType As String, NewMTConnectSubType As String,
NewUnits As String, NewNativeUnits As String, NewStatistic As String, NewRepresentation As String, NewNativeScale As String,
NewSignificantDigits As Integer, NewSampleRate As Double, NewCoordinateSystem As String)

        TagGroup = NewTagGroup
        TagName = NewTagName
        ' Text arguments are copied only when non-empty; in Visual Basic a Nothing string compares
        ' equal to "", so a Nothing argument also leaves the empty default in place.
        If NewCategory <> "" Then
            Category = NewCategory
        End If

        If NewId <> "" Then
            Id = NewId
        End If
        If NewName <> "" Then
            Name = NewName
        End If

        If NewMTConnectSubType <> "" Then
            MTConnectSubType = NewMTConnectSubType
        End If

        If NewMTConnectType <> "" Then
            MTConnectType = NewMTConnectType

            ' Set DataType based on MTConnect Type
            Dim lcType As String = MTConnectType.ToUpper
            ' DataType stays "String" unless the upper-cased type is a key of
            ' OASMTConnect.MTConnectDoubles; for example, type "Position" is looked up as
            ' "POSITION".
            If OASMTConnect.MTConnectDoubles.ContainsKey(lcType) Then
                DataType = "Double"

            End If


        End If
        If NewUnits <> "" Then
            Units = NewUnits
        End If
        If NewNativeUnits <> "" Then
            NativeUnits = NewNativeUnits
        End If
        If NewStatistic <> "" Then
            Statistic = NewStatistic
        End If

        If NewRepresentation <> "" Then
            Representation = NewRepresentation
        End If
        If NewNativeScale <> "" Then
            NativeScale = NewNativeScale
        End If

        ' Numeric settings are copied even when zero, so zero here is indistinguishable from an
        ' unset value.
        SignificantDigits = NewSignificantDigits
        SampleRate = NewSampleRate
        If NewCoordinateSystem <> "" Then
            CoordinateSystem = NewCoordinateSystem
        End If

    End Sub
End Class
