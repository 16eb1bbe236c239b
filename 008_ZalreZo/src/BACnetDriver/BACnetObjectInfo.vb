Namespace BACnetDriver

''' <summary>
''' Plain data for one object of a device. ObjectType and ObjectTypeName give the type as a number
''' and as text; string properties start empty, not Nothing.
''' </summary>
Public NotInheritable Class BACnetObjectInfo

    ''' <summary>
    ''' The BACnet object type as a number
    ''' </summary>
    ''' 
    Public Property ObjectType As Integer

    ''' <summary>
    ''' The BACnet object type as a string
    ''' </summary>
    ''' 
    Public Property ObjectTypeName As String = ""

    ''' <summary>
    ''' The BACnet instance number
    ''' </summary>
    ''' 
    Public Property ObjectInstance As UInteger

    ''' <summary>
    ''' The Object Name (Text)
    ''' </summary>
    ''' 
    Public Property Name As String = ""

    ''' <summary>
    ''' The Object Description (Text)
    ''' </summary>
    ''' 
    Public Property Description As String = ""

    ''' <summary>
    ''' The Engineering Units as a readable string
    ''' </summary>
    ''' 
    Public Property Units As String = ""

    ''' <summary>
    ''' The driver data type, to which the object can best be connected
    ''' </summary>
    ''' 
    Public Property SuggestedDataType As String = ""

End Class

End Namespace
