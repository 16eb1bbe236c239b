''' <summary>
''' libplctag status codes as plc_tag_status, plc_tag_read and plc_tag_write return them: 0 is OK,
''' 1 is pending, negatives are errors.
''' </summary>
Friend NotInheritable Class LibPlcTagStatus
    ''' <summary>
    ''' These values are what the native calls return, so they must match the library's codes
    ''' exactly.
    ''' </summary>
    Public Const PLCTAG_STATUS_PENDING As Integer = 1
    Public Const PLCTAG_STATUS_OK As Integer = 0
    ''' <summary>
    ''' The error codes run from -1 to -37 in steps of one, in the order listed.
    ''' </summary>
    Public Const PLCTAG_ERR_ABORT As Integer = -1
    Public Const PLCTAG_ERR_BAD_CONFIG As Integer = -2
    Public Const PLCTAG_ERR_BAD_CONNECTION As Integer = -3
    Public Const PLCTAG_ERR_BAD_DATA As Integer = -4
    Public Const PLCTAG_ERR_BAD_DEVICE As Integer = -5
    Public Const PLCTAG_ERR_BAD_GATEWAY As Integer = -6
    Public Const PLCTAG_ERR_BAD_PARAM As Integer = -7
    Public Const PLCTAG_ERR_BAD_REPLY As Integer = -8
    Public Const PLCTAG_ERR_BAD_STATUS As Integer = -9
    Public Const PLCTAG_ERR_CLOSE As Integer = -10
    Public Const PLCTAG_ERR_CREATE As Integer = -11
    Public Const PLCTAG_ERR_DUPLICATE As Integer = -12
    Public Const PLCTAG_ERR_ENCODE As Integer = -13
    Public Const PLCTAG_ERR_MUTEX_DESTROY As Integer = -14
    Public Const PLCTAG_ERR_MUTEX_INIT As Integer = -15
    Public Const PLCTAG_ERR_MUTEX_LOCK As Integer = -16
    Public Const PLCTAG_ERR_MUTEX_UNLOCK As Integer = -17
    Public Const PLCTAG_ERR_NOT_ALLOWED As Integer = -18
    Public Const PLCTAG_ERR_NOT_FOUND As Integer = -19
    Public Const PLCTAG_ERR_NOT_IMPLEMENTED As Integer = -20
    Public Const PLCTAG_ERR_NO_DATA As Integer = -21
    Public Const PLCTAG_ERR_NO_MATCH As Integer = -22
    Public Const PLCTAG_ERR_NO_MEM As Integer = -23
    Public Const PLCTAG_ERR_NO_RESOURCES As Integer = -24
    Public Const PLCTAG_ERR_NULL_PTR As Integer = -25
    Public Const PLCTAG_ERR_OPEN As Integer = -26
    Public Const PLCTAG_ERR_OUT_OF_BOUNDS As Integer = -27
    Public Const PLCTAG_ERR_READ As Integer = -28
    Public Const PLCTAG_ERR_REMOTE_ERR As Integer = -29
    Public Const PLCTAG_ERR_THREAD_CREATE As Integer = -30
    Public Const PLCTAG_ERR_THREAD_JOIN As Integer = -31
    ''' <summary>
    ''' A timed-out operation reports -32.
    ''' </summary>
    Public Const PLCTAG_ERR_TIMEOUT As Integer = -32
    Public Const PLCTAG_ERR_TOO_LARGE As Integer = -33
    Public Const PLCTAG_ERR_TOO_SMALL As Integer = -34
    Public Const PLCTAG_ERR_UNSUPPORTED As Integer = -35
    Public Const PLCTAG_ERR_WINSOCK As Integer = -36
    Public Const PLCTAG_ERR_WRITE As Integer = -37
End Class
