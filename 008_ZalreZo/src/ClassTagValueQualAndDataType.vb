''' <summary>
''' Contains a tag's attributes that are normally stored separately in a single class. 
''' </summary>
Friend Class ClassTagValueQualAndDataType

    ''' <summary>
    ''' Tag Name. Contains a string containing a tag's name.
    ''' </summary>
    Friend TagName As String

    ''' <summary>
    ''' Tag Value. Contains an object containing a tag's value.
    ''' </summary>
    Friend Value As Object

    ''' <summary>
    ''' Tag Quality. Contains a boolean containing a tag's quality.
    ''' </summary>
    Friend Quality As Boolean

    ''' <summary>
    ''' Tag datatype within the SCADA system. Contains a string containing a tag's datatype.
    ''' </summary>
    Friend DataType As String

    ''' <summary>
    ''' Contains the Tag's TimeStamp in a DateTime variable 
    ''' </summary>
    Friend TimeStamp As Date

    ''' <summary>
    ''' Creates a new ClassTagValueQualAndDataType Object 
    ''' </summary>
    ''' <param name="newTagName">String containing Tag name</param>
    ''' <param name="newValue">Object containing the Tag value. May contain any number of datatypes</param>
    ''' <param name="newQuality">Boolean containing the Tag Quality.</param>
    ''' <param name="newDataType">String containing the string representation of a Tag's SCADA datatype.</param>
    ''' <param name="newTimeStamp">DateTime containing a Tag's timestamp.</param>
    Friend Sub New(ByVal newTagName As String, _
                   ByVal newValue As Object, _
                   ByVal newQuality As Boolean, _
                   ByVal newDataType As String, _
                   ByVal newTimeStamp As Date)

        ' No argument is checked, so a Nothing name or data type is stored as is and any checking
        ' falls to the caller.
        TagName = newTagName
        ' Value is held as Object, so numeric or Boolean values are boxed, and nothing here makes
        ' it agree with DataType.
        Value = newValue
        Quality = newQuality
        DataType = newDataType
        ' The timestamp is stored unchanged, including its Kind, with no conversion to UTC or
        ' local time.
        TimeStamp = newTimeStamp

    End Sub

End Class
