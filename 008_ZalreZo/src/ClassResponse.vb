''' <summary>
''' Class used as the Object that is sent as a Response to the Farm
''' </summary>
Public Class ClassResponse

    ''' <summary>
    ''' Used to store the GUID of the Request
    ''' </summary>
    Friend GUID As String

    ''' <summary>
    ''' Holds the Reponse object until we can send it
    ''' </summary>
    Friend ReponseObject As Object

    ''' <summary>
    ''' Used to store the Request Type of the Request
    ''' </summary>
    Friend RequestType As String

    ''' <summary>
    ''' Stores whether to use Protobuf or not
    ''' </summary>
    Friend UseProtobuf As Boolean

    ''' <summary>
    ''' Creates an new ClassResponse obeject
    ''' </summary>
    Public Sub New(ByVal NewGUID As String,
                   ByVal NewReponseObject As Object,
                   ByVal NewRequestType As String,
                   ByVal NewUseProtobuf As Boolean)

        ' Values are stored as given without validation, so a Nothing GUID or request type is
        ' kept.
        GUID = NewGUID
        ReponseObject = NewReponseObject
        RequestType = NewRequestType
        ' UseProtobuf only records the choice; this class serializes nothing itself.
        UseProtobuf = NewUseProtobuf

    End Sub


End Class
