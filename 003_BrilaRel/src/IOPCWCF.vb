''' <summary>
''' Declares an assembly-internal contract of three functions that take and return byte arrays, one
''' of which reports progress through a two-integer callback, plus three parameterless queries
''' returning Boolean, Short and String.
''' </summary>
Friend Interface IOPCWCF
    Function SecureOPCSystems(ByVal Value As Byte()) As Byte()
    Function SecureBrilaRel(ByVal Value As Byte(), ByVal A As String, ByVal B As String, ByVal IsLDC As Boolean) As Byte()
    Function SecureBrilaRelWithProgress(ByVal Value As Byte(), ByVal A As String, ByVal B As String, ByVal IsLDC As Boolean, ByVal progressCallback As Action(Of Integer, Integer)) As Byte()
    Function UseProtobuf() As Boolean
    Function OASVersion() As Short
    Function BaseInstanceID() As String
End Interface
