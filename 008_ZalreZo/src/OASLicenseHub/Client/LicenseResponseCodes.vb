' Defines fixed string codes for license responses: one success code and a set of failure codes.
' Each code is the upper-case, underscore-joined form of its constant's name.
Option Strict Off
Option Explicit On


Namespace OASLicenseHub.Client
''' <summary>
''' As a Module, its constants can be used unqualified wherever the namespace is imported.
''' </summary>
Public Module LicenseResponseCodes
    ' Success
    Public Const Success As String = "SUCCESS"

    ' Known failure codes
    Public Const OutOfTags As String = "OUT_OF_TAGS"
    Public Const LicenseExpired As String = "LICENSE_EXPIRED"
    Public Const InvalidRequest As String = "INVALID_REQUEST"
    Public Const NodeAlreadyRegistered As String = "NODE_ALREADY_REGISTERED"
    Public Const InternalError As String = "INTERNAL_ERROR"
    Public Const ServerLimitReached As String = "SERVER_LIMIT_REACHED"
    Public Const DriverNotAvailable As String = "DRIVER_NOT_AVAILABLE"
    Public Const ZeroTagsNotAllowed As String = "ZERO_TAGS_NOT_ALLOWED"
    Public Const NodeNotRegistered As String = "NODE_NOT_REGISTERED"

End Module

End Namespace
