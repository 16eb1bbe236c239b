Public Class ClassClientTagDataForCalcs
    Friend TagName As String 'BASE tags are always of format !<CommName>~<DeviceName>~<ParameterName> or just tag name without dimensions or dimension only, if it is a tag without parameter name in Communication tags
    'no DIMENSIONS in case of tags
    Friend Value As Object
    Friend Quality As Boolean
    Friend TimeStamp As DateTime
    Friend IsRegularCalc As Boolean
    Friend IsAVGCalc As Boolean
    Friend IsMOVSUMCalc As Boolean
    ''' <summary>
    ''' IsMOVSUM is a separate flag from IsMOVSUMCalc, and each has its own constructor argument.
    ''' </summary>
    Friend IsMOVSUM As Boolean
    Friend IsMOVMAX As Boolean
    Friend IsMOVMIN As Boolean
    Friend CalcTagIsOneOfTheSourceTags As Boolean

    ''' <summary>
    ''' Argument order differs from field order: the source-tag flag is the eighth argument, ahead
    ''' of IsMOVSUM, IsMOVMAX and IsMOVMIN, so callers must follow this signature rather than the
    ''' declarations.
    ''' </summary>
    Public Sub New(localTagName As String, localValue As Object, localQuality As Boolean, localTimeStamp As DateTime, localIsRegularCalc As Boolean, localIsAVGCalc As Boolean, localIsMOVSUMCalc As Boolean, localCalcTagIsOneOfTheSourceTags As Boolean, localIsMOVSUM As Boolean, localIsMOVMAX As Boolean, localIsMOVMIN As Boolean)
        TagName = localTagName
        Value = localValue
        Quality = localQuality
        TimeStamp = localTimeStamp
        IsRegularCalc = localIsRegularCalc
        IsAVGCalc = localIsAVGCalc
        IsMOVSUMCalc = localIsMOVSUMCalc
        IsMOVSUM = localIsMOVSUM
        IsMOVMIN = localIsMOVMIN
        IsMOVMAX = localIsMOVMAX
        CalcTagIsOneOfTheSourceTags = localCalcTagIsOneOfTheSourceTags
    End Sub
End Class
