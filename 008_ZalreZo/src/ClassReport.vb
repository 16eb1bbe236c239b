' Holds the settings of one report group (template, output, schedule, time filter, query, e-mail
' and printer options) and saves them through custom serialization that carries a version number,
' so data saved by older formats still loads. Setters store a value and call PropertyChanged. For
' tag-related settings, that calls one of four ProcessTagValueFor routines, which register or
' remove a named event tag with AddEventTag or RemoveEventTag. Tag values come back through
' DBEventTagUpdate and fill the effective output path, query, recipient list or trigger state.
' Startup and Shutdown register and release all tags, and TestEmail sends a fixed message through
' one of two mail libraries.
Imports System.ComponentModel
Imports System.Net.Mail
Imports Limilabs.Client.SMTP
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers

''' <summary>
''' Because the class implements ISerializable, the runtime calls GetObjectData to save and the
''' protected New(info, context) to load, instead of copying fields on its own. Every persisted
''' setting therefore has to be written in one and read in the other under exactly the same key.
''' </summary>
<Serializable()>
Public Class ClassReport
    Implements System.Runtime.Serialization.ISerializable
#Region "Report. Properties"
#Region "Properties"

    ''' <summary>
    ''' Saved as its Integer value by GetObjectData and cast back on load, so the order of members
    ''' is part of the saved format. Inserting a member before Printer, for example, would shift
    ''' every later number and make saved reports load with the neighbouring type. New members
    ''' belong at the end.
    ''' </summary>
    Public Enum OutputTypes As Integer
        Classic_HTML_Paged
        Classic_HTML_Drilldown
        Classic_HTML_Plain
        Classic_PDF_SystemFonts
        Classic_PDF_EmbeddedFonts
        Classic_RTF
        Classic_Excel
        Classic_TIF
        Classic_Text
        Classic_Printer
        HTML
        PDF
        Images
        XML
        Excel
        Word
        RTF
        TIFF
        Text
        Printer
    End Enum

    Friend NewDataAvialble As Boolean = False


    ''' <summary>
    ''' Saved as Integer like OutputTypes, so keep the order. In this class only EventTag changes
    ''' behaviour: ProcessTagValueForExecution keeps the execution tag registered for EventTag and
    ''' removes it for every other value.
    ''' </summary>
    Public Enum ExecutionTypes As Integer
        None
        EventTag
        Continuous
        Hourly
        Daily
        Weekly
        Monthly
    End Enum

    ''' <summary>
    ''' Saved as Integer, so the order of members is part of the saved format. Custom pairs with
    ''' CustomTime. FilterField and FilterChar are stored next to the filter type.
    ''' </summary>
    Public Enum FilterTypes As Integer
        None
        PreviousHour
        CurrentHour
        PreviousDay
        CurrentDay
        PreviousWeek
        CurrentWeek
        PreviousMonth
        CurrentMonth
        PreviousYear
        CurrentYear
        Custom
    End Enum

    ''' <summary>
    ''' Each flag records that a system error with that code is currently logged: 16 for
    ''' asynchronous sends, 26 for TestEmail, and 1 for the template path. The matching OK entry is
    ''' written once, on the first success afterwards, and Shutdown clears any flag still set.
    ''' </summary>
    Private m_SystemError16 As Boolean
    Private m_SystemError26 As Boolean
    Private m_SystemErrorXMLFileNotLocal As Boolean

    ''' <summary>
    ''' Saved as Integer since format version 13, so the order of members must stay fixed.
    ''' </summary>
    Public Enum ExcelTypes As Integer
        XLS
        XLSX
    End Enum

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            ' Empty names are ignored, so a report keeps its old name instead of becoming "".
            ' Assigning the same name stores it but raises nothing. A different name raises
            ' "ReportName", and PropertyChanged then calls Startup to register the event tags
            ' under the new name.
            Dim sendEvent As Boolean
            If value = "" Then
                Exit Property
            End If
            If value <> m_Name Then
                sendEvent = True
            End If
            m_Name = value
            If sendEvent Then
                PropertyChanged("ReportName")
            End If
        End Set
    End Property
    Private m_Name As String

    Public Property XMLFile As String
        Get
            Return m_XMLFile
        End Get
        Set(value As String)
            ' Only non-empty paths are checked, so "" is accepted and clears the template. A path
            ' that IsLocalPath rejects (UNC, mapped network drive, whitespace-only or malformed)
            ' logs system error 1 and exits, leaving the previous value in place with no change
            ' event.
            If value <> "" Then
                If (IsLocalPath(value) = False) Then
                    m_SystemErrorXMLFileNotLocal = True
                    LogSystemErrorWithStack(0, True, "Report", m_Name, "File Path", 1, value & " is not a local file." & vbCrLf & "Report templates cannot be located on network drives due to security vulnerability.", False, False, "", New StackFrame(0, True))
                    Exit Property
                End If
            End If

            ' The first accepted value after a rejection writes the clearing entry (second
            ' argument False) and resets the flag. Each episode therefore logs exactly one error
            ' and one recovery.
            If m_SystemErrorXMLFileNotLocal Then
                m_SystemErrorXMLFileNotLocal = False
                LogSystemError(0, False, "Report", m_Name, "File Path", 1, "File path is OK.", False, False, "")
            End If

            m_XMLFile = value
            PropertyChanged("XMLFile")
        End Set
    End Property
    ''' <summary>
    ''' Starts as "" rather than Nothing. A report that never had a template set, or whose saved
    ''' path was rejected on load, therefore saves an empty string.
    ''' </summary>
    Private m_XMLFile As String = ""

    Public Property XMLReport As String
        Get
            Return m_XMLReport
        End Get
        Set(value As String)
            m_XMLReport = value
            PropertyChanged("XMLReport")
        End Set
    End Property
    Private m_XMLReport As String = ""

    Public Property OutputType As OutputTypes
        Get
            Return m_OutputType
        End Get
        Set(value As OutputTypes)
            m_OutputType = value
            PropertyChanged("OutputType")
        End Set
    End Property
    Private m_OutputType As OutputTypes

    Public Property ImageType As ImageTypes
        Get
            Return m_ImageType
        End Get
        Set(value As ImageTypes)
            m_ImageType = value
            PropertyChanged("ImageType")
        End Set
    End Property
    ''' <summary>
    ''' PNG stays in effect when saved data predates format version 12.
    ''' </summary>
    Private m_ImageType As ImageTypes = ImageTypes.PNG

    Public Property ExcelType As ExcelTypes
        Get
            Return m_ExcelType
        End Get
        Set(value As ExcelTypes)
            m_ExcelType = value
            PropertyChanged("ExcelType")
        End Set
    End Property
    Private m_ExcelType As ExcelTypes = ExcelTypes.XLS

    Public Property OutputPath As String
        Get
            Return m_OutputPath
        End Get
        Set(value As String)
            m_OutputPath = value
            PropertyChanged("OutputPath")
        End Set
    End Property
    Private m_OutputPath As String

    Public Property AppendDateToFileName As Boolean
        Get
            Return m_AppendDateToFileName
        End Get
        Set(value As Boolean)
            m_AppendDateToFileName = value
            PropertyChanged("AppendDateToFileName")
        End Set
    End Property
    Private m_AppendDateToFileName As Boolean

    Public Property AppendHourToFileName As Boolean
        Get
            Return m_AppendHourToFileName
        End Get
        Set(value As Boolean)
            m_AppendHourToFileName = value
            PropertyChanged("AppendHourToFileName")
        End Set
    End Property
    Private m_AppendHourToFileName As Boolean

    Public Property AppendMinuteToFileName As Boolean
        Get
            Return m_AppendMinuteToFileName
        End Get
        Set(value As Boolean)
            m_AppendMinuteToFileName = value
            PropertyChanged("AppendMinuteToFileName")
        End Set
    End Property
    Private m_AppendMinuteToFileName As Boolean

    ''' <summary>
    ''' When set and TagForOutputPath is non-empty, PropertyChanged registers the output-path tag.
    ''' Its values then overwrite OutputPath through DBEventTagUpdate.
    ''' </summary>
    Public Property UseTagValueForOutputPath As Boolean
        Get
            Return m_UseTagValueForOutputPath
        End Get
        Set(value As Boolean)
            m_UseTagValueForOutputPath = value
            PropertyChanged("UseTagValueForOutputPath")
        End Set
    End Property
    Private m_UseTagValueForOutputPath As Boolean

    Public Property TagForOutputPath As String
        Get
            Return m_TagForOutputPath
        End Get
        Set(value As String)
            m_TagForOutputPath = value
            PropertyChanged("TagForOutputPath")
        End Set
    End Property
    Private m_TagForOutputPath As String

    ''' <summary>
    ''' Changing the type re-runs ProcessTagValueForExecution through PropertyChanged, so the
    ''' execution tag is added or removed at once.
    ''' </summary>
    Public Property ExecutionType As ExecutionTypes
        Get
            Return m_ExecutionType
        End Get
        Set(value As ExecutionTypes)
            m_ExecutionType = value
            PropertyChanged("ExecutionType")
        End Set
    End Property
    Private m_ExecutionType As ExecutionTypes

    Public Property ExecutionRate As Integer
        Get
            Return m_ExecutionRate
        End Get
        Set(value As Integer)
            ' Negative values are ignored with no event, while zero is accepted. The rate is in
            ' seconds: the constructors multiply it by 1000 for GetBaseDate and later add it back
            ' with AddSeconds.
            If value >= 0 Then
                m_ExecutionRate = value
                PropertyChanged("ExecutionRate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A default of 3600 seconds aligns the first computed execution time to the next whole hour.
    ''' </summary>
    Private m_ExecutionRate As Integer = 3600

    Public Property OffsetTime As Integer
        Get
            Return m_OffsetTime
        End Get
        Set(value As Integer)
            ' Only 0 to 59 is stored. Other values are dropped silently and the old value stays.
            If value >= 0 AndAlso value <= 59 Then
                m_OffsetTime = value
                PropertyChanged("OffsetTime")
            End If
        End Set
    End Property
    Private m_OffsetTime As Integer = 0

    Public Property TimeOfDay As TimeSpan
        Get
            Return m_TimeOfDay
        End Get
        Set(value As TimeSpan)
            m_TimeOfDay = value
            PropertyChanged("TimeOfDay")
        End Set
    End Property
    Private m_TimeOfDay As TimeSpan

    Public Property DayOfWeek As DayOfWeekTypes
        Get
            Return m_DayOfWeek
        End Get
        Set(value As DayOfWeekTypes)
            m_DayOfWeek = value
            PropertyChanged("DayOfWeek")
        End Set
    End Property
    Private m_DayOfWeek As DayOfWeekTypes = DayOfWeekTypes.Monday

    Public Property DayOfMonth As Integer
        Get
            Return m_DayOfMonth
        End Get
        Set(value As Integer)
            ' Only 1 to 31 is stored. Out-of-range values are dropped silently, and 31 is accepted
            ' even though shorter months do not have that day.
            If value >= 1 AndAlso value <= 31 Then
                m_DayOfMonth = value
                PropertyChanged("DayOfMonth")
            End If
        End Set
    End Property
    Private m_DayOfMonth As Integer = 1

    Public Property TagForExecution As String
        Get
            Return m_TagForExecution
        End Get
        Set(value As String)
            m_TagForExecution = value
            PropertyChanged("TagForExecution")
        End Set
    End Property
    Private m_TagForExecution As String

    Public Property FilterType As FilterTypes
        Get
            Return m_FilterType
        End Get
        Set(value As FilterTypes)
            m_FilterType = value
            PropertyChanged("FilterType")
        End Set
    End Property
    Private m_FilterType As FilterTypes

    Public Property FilterField As String
        Get
            Return m_FilterField
        End Get
        Set(value As String)
            m_FilterField = value
            PropertyChanged("FilterField")
        End Set
    End Property
    Private m_FilterField As String = "DateAndTime"

    Public Property FilterChar As String
        Get
            Return m_FilterChar
        End Get
        Set(value As String)
            ' Keeps only the first character, so "''" becomes "'". An empty string falls back to
            ' the single quote. A Nothing value throws at Length before either check runs.
            If value.Length > 1 Then
                value = value.Substring(0, 1)
            End If
            If value.Length < 1 Then
                value = "'"
            End If
            m_FilterChar = value
            PropertyChanged("FilterChar")
        End Set
    End Property
    Private m_FilterChar As String = "'"

    Public Property CustomTime As Integer
        Get
            Return m_CustomTime
        End Get
        Set(value As Integer)
            ' Zero and negative values are ignored, so CustomTime is always at least 1.
            If value >= 1 Then
                m_CustomTime = value
                PropertyChanged("CustomTime")
            End If
        End Set
    End Property
    Private m_CustomTime As Integer = 3600

    ''' <summary>
    ''' Both constructors set this to the next aligned boundary. With the default 3600 seconds at
    ''' 10:37:12, GetBaseDate gives 10:00:00 and AddSeconds moves it to 11:00:00.
    ''' </summary>
    Private m_LastExecuteDateTime As DateTime
    ''' <summary>
    ''' Both start at -1, and the deserialization constructor resets them to -1 again.
    ''' </summary>
    Private m_LastExecuteHour As Integer = -1
    Private m_LastExecuteDay As Integer = -1

    Private m_AlarmState As Boolean = False
    Private m_EmailAlarmState As Boolean = False

    Public Property QueryString As String
        Get
            Return m_QueryString
        End Get
        Set(value As String)
            m_QueryString = value
            ' Or evaluates both sides. In Visual Basic a Nothing string compares equal to "", so a
            ' tag name that was never set counts as empty. When the query is not tag-driven, the
            ' effective query follows the typed text immediately and is marked ready. Otherwise it
            ' keeps the last tag value until DBEventTagUpdate supplies a new one.
            If m_UseTagValueForQueryString = False Or m_TagForQueryString = "" Then
                m_QueryStringToUse = value
                m_QueryStringReady = True
            End If
            PropertyChanged("QueryString")
        End Set
    End Property
    Private m_QueryString As String

    Public Property UseTagValueForQueryString As Boolean
        Get
            Return m_UseTagValueForQueryString
        End Get
        Set(value As Boolean)
            m_UseTagValueForQueryString = value
            ' Turning tag use off falls back to the typed query at once. Turning it on leaves the
            ' effective query unchanged until a tag update arrives, while PropertyChanged
            ' registers the tag.
            If m_UseTagValueForQueryString = False Then
                m_QueryStringToUse = m_QueryString
                m_QueryStringReady = True
            End If
            PropertyChanged("UseTagValueForQueryString")
        End Set
    End Property
    Private m_UseTagValueForQueryString As Boolean

    Public Property OverrideWithQueryString As Boolean
        Get
            Return m_OverrideWithQueryString
        End Get
        Set(value As Boolean)
            ' No PropertyChanged call here, so changing this registers or removes no tag.
            m_OverrideWithQueryString = value
        End Set
    End Property
    Private m_OverrideWithQueryString As Boolean

    ''' <summary>
    ''' This is the effective query: m_QueryString when the query is not tag-driven, otherwise the
    ''' last good value from the query tag. m_QueryStringReady is set to True whenever either source
    ''' supplies it.
    ''' </summary>
    Private m_QueryStringToUse As String
    Private m_QueryStringReady As Boolean = False

    Public Property TagForQueryString As String
        Get
            Return m_TagForQueryString
        End Get
        Set(value As String)
            m_TagForQueryString = value
            ' Clearing the tag name falls back to the typed query even if
            ' UseTagValueForQueryString is still True. ProcessTagValueForQueryString then removes
            ' the tag, because it needs both settings to register it.
            If m_TagForQueryString = "" Then
                m_QueryStringToUse = m_QueryString
                m_QueryStringReady = True
            End If
            PropertyChanged("TagForQueryString")
        End Set
    End Property
    Private m_TagForQueryString As String


    Public Property EmailEnable As Boolean
        Get
            Return m_EmailEnable
        End Get
        Set(value As Boolean)
            m_EmailEnable = value
        End Set
    End Property
    Private m_EmailEnable As Boolean = False

    Public Property EmailWithoutGeneratingReport As Boolean
        Get
            Return m_EmailWithoutGeneratingReport
        End Get
        Set(value As Boolean)
            m_EmailWithoutGeneratingReport = value
        End Set
    End Property
    Private m_EmailWithoutGeneratingReport As Boolean = False

    Public Property EmailFrom As String
        Get
            Return m_EmailFrom
        End Get
        Set(value As String)
            m_EmailFrom = value
        End Set
    End Property
    Private m_EmailFrom As String

    Public Property EmailTo As String
        Get
            Return m_EmailTo
        End Get
        Set(value As String)
            m_EmailTo = value
            ' Copies the recipients into EMailToAddressToUse only when the address is not
            ' tag-driven. The name raised afterwards, "EMailToAddress", matches no Case in
            ' PropertyChanged, so nothing further runs.
            If m_UseTagValueForEMailToAddress = False Or m_TagForEMailToAddress = "" Then
                EMailToAddressToUse = m_EmailTo
            End If
            PropertyChanged("EMailToAddress")
        End Set
    End Property
    Private m_EmailTo As String

    Public Property UseTagValueForEMailToAddress As Boolean
        Get
            Return m_UseTagValueForEMailToAddress
        End Get
        Set(value As Boolean)
            m_UseTagValueForEMailToAddress = value
            PropertyChanged("UseTagValueForEMailToAddress")
        End Set
    End Property
    Private m_UseTagValueForEMailToAddress As Boolean = False


    Public Property TagForEMailToAddress As String
        Get
            Return m_TagForEMailToAddress
        End Get
        Set(value As String)
            m_TagForEMailToAddress = value
            PropertyChanged("TagForEMailToAddress")
        End Set
    End Property
    Private m_TagForEMailToAddress As String
    ''' <summary>
    ''' This is the effective recipient list read by TestEmail. It is filled from EmailTo or by the
    ''' recipient tag in DBEventTagUpdate, and TestEmail falls back to m_EmailTo while it is empty.
    ''' </summary>
    Private EMailToAddressToUse As String


    Public Property EmailSubject As String
        Get
            Return m_EmailSubject
        End Get
        Set(value As String)
            m_EmailSubject = value
        End Set
    End Property
    Private m_EmailSubject As String = OEM_Short_Product_Name & " Report"

    Public Property EmailSubjectAppendFileName As Boolean
        Get
            Return m_EmailSubjectAppendFileName
        End Get
        Set(value As Boolean)
            m_EmailSubjectAppendFileName = value
        End Set
    End Property
    Private m_EmailSubjectAppendFileName As Boolean = True

    Public Property EmailSubjectAppendDateTime As Boolean
        Get
            Return m_EmailSubjectAppendDateTime
        End Get
        Set(value As Boolean)
            m_EmailSubjectAppendDateTime = value
        End Set
    End Property
    Private m_EmailSubjectAppendDateTime As Boolean = True

    Public Property EmailSubjectAppendDateTimeFormat As String
        Get
            Return m_EmailSubjectAppendDateTimeFormat
        End Get
        Set(value As String)
            m_EmailSubjectAppendDateTimeFormat = value
        End Set
    End Property
    ''' <summary>
    ''' This is a .NET custom date and time format string, in which "HH" gives the 24-hour clock.
    ''' </summary>
    Private m_EmailSubjectAppendDateTimeFormat As String = "MM/dd/yyyy HH:mm:ss"

    Public Property EmailBody As String
        Get
            Return m_EmailBody
        End Get
        Set(value As String)
            m_EmailBody = value
        End Set
    End Property
    Private m_EmailBody As String = OEM_Short_Product_Name & " Report"

    Public Property EmailBodyAppendFileName As Boolean
        Get
            Return m_EmailBodyAppendFileName
        End Get
        Set(value As Boolean)
            m_EmailBodyAppendFileName = value
        End Set
    End Property
    Private m_EmailBodyAppendFileName As Boolean = True

    Public Property EmailBodyAppendDateTime As Boolean
        Get
            Return m_EmailBodyAppendDateTime
        End Get
        Set(value As Boolean)
            m_EmailBodyAppendDateTime = value
        End Set
    End Property
    Private m_EmailBodyAppendDateTime As Boolean = True

    Public Property EmailBodyAppendDateTimeFormat As String
        Get
            Return m_EmailBodyAppendDateTimeFormat
        End Get
        Set(value As String)
            m_EmailBodyAppendDateTimeFormat = value
        End Set
    End Property
    Private m_EmailBodyAppendDateTimeFormat As String = "MM/dd/yyyy HH:mm:ss"

    Public Property EmailMailEncoding As Boolean
        Get
            Return m_EmailMailEncoding
        End Get
        Set(value As Boolean)
            m_EmailMailEncoding = value
        End Set
    End Property
    Private m_EmailMailEncoding As Boolean

    Public Property EmailSmtpServer As String
        Get
            Return m_EmailSmtpServer
        End Get
        Set(value As String)
            m_EmailSmtpServer = value
        End Set
    End Property
    Private m_EmailSmtpServer As String

    Public Property EMailUseCredentials As Boolean
        Get
            Return m_EMailUseCredentials
        End Get
        Set(value As Boolean)
            m_EMailUseCredentials = value
        End Set
    End Property
    Private m_EMailUseCredentials As Boolean = False

    Public Property EMailOutgoingPortNumber As Integer
        Get
            Return m_EMailOutgoingPortNumber
        End Get
        Set(value As Integer)
            m_EMailOutgoingPortNumber = value
        End Set
    End Property
    ''' <summary>
    ''' 25 is the standard SMTP port. TestEmail passes this value to whichever mail client it uses.
    ''' </summary>
    Private m_EMailOutgoingPortNumber As Integer = 25

    Public Property EMailUsername As String
        Get
            Return m_EMailUsername
        End Get
        Set(value As String)
            m_EMailUsername = value
        End Set
    End Property
    Private m_EMailUsername As String = ""

    Public Property EMailPassword As String
        Get
            Return m_EMailPassword
        End Get
        Set(value As String)
            m_EMailPassword = value
        End Set
    End Property
    Private m_EMailPassword As String = ""


    ''' <summary>
    ''' TestEmail treats any of the five encryption flags as a request for encryption. With the
    ''' alternate client, the highest one set picks the protocol. With System.Net.Mail they only
    ''' switch EnableSsl on.
    ''' </summary>
    Public Property EMailSSL As Boolean
        Get
            Return m_EMailSSL
        End Get
        Set(value As Boolean)
            m_EMailSSL = value
            PropertyChanged("EMailSSL")
        End Set
    End Property
    Private m_EMailSSL As Boolean = False

    Public Property EmailSSL3 As Boolean
        Get
            Return m_EmailSSL3
        End Get
        Set(value As Boolean)
            m_EmailSSL3 = value
            PropertyChanged("EmailSSL3")
        End Set
    End Property
    Private m_EmailSSL3 As Boolean = False

    Public Property EmailTLS As Boolean
        Get
            Return m_EmailTLS
        End Get
        Set(value As Boolean)
            m_EmailTLS = value
            PropertyChanged("EmailTLS")
        End Set
    End Property
    Private m_EmailTLS As Boolean = False

    Public Property EmailTLS11 As Boolean
        Get
            Return m_EmailTLS11
        End Get
        Set(value As Boolean)
            m_EmailTLS11 = value
            PropertyChanged("EmailTLS11")
        End Set
    End Property
    Private m_EmailTLS11 As Boolean = False

    Public Property EmailTLS12 As Boolean
        Get
            Return m_EmailTLS12
        End Get
        Set(value As Boolean)
            m_EmailTLS12 = value
            PropertyChanged("EmailTLS12")
        End Set
    End Property
    Private m_EmailTLS12 As Boolean = False


    ''' <summary>
    ''' When True, TestEmail sends synchronously through the Limilabs Smtp client. When False, it
    ''' sends asynchronously through System.Net.Mail.SmtpClient.
    ''' </summary>
    Public Property AlternateMailConnection As Boolean
        Get
            Return m_AlternateMailConnection
        End Get
        Set(value As Boolean)
            m_AlternateMailConnection = value
            PropertyChanged("AlternateMailConnection")
        End Set
    End Property
    Private m_AlternateMailConnection As Boolean = False


    ''' <summary>
    ''' Takes a comma- or semicolon-separated list like the To list. "" means no CC is added.
    ''' </summary>
    Public Property EMailCCAddress As String
        Get
            Return m_EMailCCAddress
        End Get
        Set(value As String)
            m_EMailCCAddress = value
            PropertyChanged("EMailCCAddress")
        End Set
    End Property
    Private m_EMailCCAddress As String = ""


    Public Property PrinterNameToUse As String
        Get
            Return m_PrinterNameToUse
        End Get
        Set(value As String)
            m_PrinterNameToUse = value
        End Set
    End Property
    Private m_PrinterNameToUse As String = ""

    Public Property PrinterUseCustomSize As Boolean
        Get
            Return m_PrinterUseCustomSize
        End Get
        Set(value As Boolean)
            m_PrinterUseCustomSize = value
        End Set
    End Property
    Private m_PrinterUseCustomSize As Boolean = False

    Public Property PrinterCustomHeight As Double
        Get
            Return m_PrinterCustomHeight
        End Get
        Set(value As Double)
            m_PrinterCustomHeight = value
        End Set
    End Property
    Private m_PrinterCustomHeight As Double = 11

    Public Property PrinterCustomWidth As Double
        Get
            Return m_PrinterCustomWidth
        End Get
        Set(value As Double)
            m_PrinterCustomWidth = value
        End Set
    End Property
    Private m_PrinterCustomWidth As Double = 8.5


    Public Property UseTagValueForConfirmation As Boolean
        Get
            Return m_UseTagValueForConfirmation
        End Get
        Set(value As Boolean)
            m_UseTagValueForConfirmation = value
        End Set
    End Property
    Private m_UseTagValueForConfirmation As Boolean

    Public Property TagForConfirmation As String
        Get
            Return m_TagForConfirmation
        End Get
        Set(value As String)
            m_TagForConfirmation = value
        End Set
    End Property
    Private m_TagForConfirmation As String

    Public Property UseTagValueForErrors As Boolean
        Get
            Return m_UseTagValueForErrors
        End Get
        Set(value As Boolean)
            m_UseTagValueForErrors = value
        End Set
    End Property
    Private m_UseTagValueForErrors As Boolean

    Public Property TagForErrors As String
        Get
            Return m_TagForErrors
        End Get
        Set(value As String)
            m_TagForErrors = value
        End Set
    End Property
    Private m_TagForErrors As String


#End Region
#End Region

#Region "Report. Constructor"
    Private m_OPCSystemsRuntimeActive As Boolean = False
    ''' <summary>
    ''' Holds the latest Boolean value seen on the execution tag. DBEventTagUpdate updates it only
    ''' while ExecutionType is EventTag.
    ''' </summary>
    Private m_PreviousEventDrivenTagValueTrue As Boolean
    Private m_PrevNotLicensedAlarm As Boolean = False
    Public Sub New(Name As String)
        Try

            ' Assigning the field directly skips the Name setter, so no "ReportName" event runs
            ' and no event tags are registered here. Startup or a later property change does the
            ' registration.
            m_Name = Name

            Init()

            Dim TimeStamp As DateTime
            ' TimeStampIsUTC chooses whether the schedule base is taken from the UTC clock or the
            ' local clock.
            If TimeStampIsUTC Then
                TimeStamp = DateTime.UtcNow        'Use UTC time for processing
            Else
                TimeStamp = DateTime.Now        'Use local time for processing
            End If
            ' Uses the field initializer's rate of 3600 seconds: 3,600,000 ms rounds down to the
            ' current hour, and the next line moves it one hour ahead.
            m_LastExecuteDateTime = GetBaseDate(TimeStamp, m_ExecutionRate * 1000)
            m_LastExecuteDateTime = m_LastExecuteDateTime.AddSeconds(m_ExecutionRate)

        Catch ex As Exception
            ' Exceptions are logged only when m_LogErrors is set, and the object is still created.
            If m_LogErrors Then LogError("ClassReport: New: Main Exception: " & ex.Message)
        End Try
    End Sub

#Region "Report. De-Serialization"
    ''' <summary>
    ''' Field initializers have already run when this body starts, which is why each Else branch can
    ''' leave a field at its initial value. The schedule base is first computed from the default
    ''' rate and computed again once the saved rate is read.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            Dim TimeStamp As DateTime
            Init()

            If TimeStampIsUTC Then
                TimeStamp = DateTime.UtcNow        'Use UTC time for processing
            Else
                TimeStamp = DateTime.Now        'Use local time for processing
            End If
            m_LastExecuteDateTime = GetBaseDate(TimeStamp, m_ExecutionRate * 1000)
            m_LastExecuteDateTime = m_LastExecuteDateTime.AddSeconds(m_ExecutionRate)
            m_LastExecuteHour = -1
            m_LastExecuteDay = -1

            ' Each block reads only keys that its format version wrote. Reading a missing key
            ' throws SerializationException, and the outer Catch then ends loading, leaving the
            ' remaining fields at their initializers. For example, version 9 data reads blocks 1
            ' through 9 and keeps initial values for EMailCCAddress, EMailSSL and everything
            ' later. To add a setting, raise the version in GetObjectData and add a matching If
            ' Version >= block.
            Dim Version As Integer = info.GetInt32("ReportVersionNumber")

            If Version >= 1 Then
                m_Name = info.GetString("ReportName")
                Dim XMLFile As String = info.GetString("XMLFile")
                Dim Valid As Boolean = True

                ' Applies the same locality rule as the XMLFile setter to the saved path. A
                ' rejected path leaves m_XMLFile at "" while the other settings still load.
                If (XMLFile <> "") Then
                    If (IsLocalPath(XMLFile) = False) Then
                        m_SystemErrorXMLFileNotLocal = True
                        LogSystemErrorWithStack(0, True, "Report", m_Name, "File Path", 1, XMLFile & " is not a local file." & vbCrLf & "Report templates cannot be located on network drives due to security vulnerability.", False, False, "", New StackFrame(0, True))
                        Valid = False
                    End If
                End If

                If Valid Then
                    If m_SystemErrorXMLFileNotLocal Then
                        m_SystemErrorXMLFileNotLocal = False
                        LogSystemError(0, False, "Report", m_Name, "File Path", 1, "File path is OK.", False, False, "")
                    End If

                    m_XMLFile = XMLFile
                End If

                m_XMLReport = info.GetString("XMLReport")
                ' Enum values are cast from Integer without a range check, so an unknown number
                ' loads as an undefined enum value.
                Dim I As Integer = info.GetInt32("OutputType")
                m_OutputType = CType(I, OutputTypes)
                m_OutputPath = info.GetString("OutputPath")
                m_AppendDateToFileName = info.GetBoolean("AppendDateToFileName")
                m_AppendHourToFileName = info.GetBoolean("AppendHourToFileName")
                m_AppendMinuteToFileName = info.GetBoolean("AppendMinuteToFileName")
                m_UseTagValueForOutputPath = info.GetBoolean("UseTagValueForOutputPath")
                m_TagForOutputPath = info.GetString("TagForOutputPath")
                I = info.GetInt32("ExecutionType")
                m_ExecutionType = CType(I, ExecutionTypes)
                m_ExecutionRate = info.GetInt32("ExecutionRate")
                ' Recomputes the boundary now that the saved rate is known. With 900 seconds at
                ' 10:37:12, the minute 37 mod 15 is 7, so the base is 10:30:00 and the first time
                ' is 10:45:00.
                m_LastExecuteDateTime = GetBaseDate(TimeStamp, m_ExecutionRate * 1000)
                m_LastExecuteDateTime = m_LastExecuteDateTime.AddSeconds(m_ExecutionRate)
                m_OffsetTime = info.GetInt32("OffsetTime")
                ' TimeSpan is stored as an object value, so it is read back with GetValue and a
                ' cast rather than a typed getter.
                m_TimeOfDay = CType(info.GetValue("TimeOfDay", GetType(TimeSpan)), TimeSpan)
                I = info.GetInt32("DayOfWeek")
                m_DayOfWeek = CType(I, DayOfWeekTypes)
                m_DayOfMonth = info.GetInt32("DayOfMonth")
                m_TagForExecution = info.GetString("TagForExecution")
                I = info.GetInt32("FilterType")
                m_FilterType = CType(I, FilterTypes)
                m_FilterField = info.GetString("FilterField")
                m_CustomTime = info.GetInt32("CustomTime")
            End If

            If Version >= 2 Then
                m_FilterChar = info.GetString("FilterChar")
            Else
                ' Version 1 data has no FilterChar key, so the single-quote default is set again
                ' here.
                m_FilterChar = "'"
            End If

            If Version >= 3 Then
                m_EmailEnable = info.GetBoolean("EmailEnable")
                m_EmailFrom = info.GetString("EmailFrom")
                m_EmailTo = info.GetString("EmailTo")
                m_EmailSubject = info.GetString("EmailSubject")
                m_EmailSubjectAppendFileName = info.GetBoolean("EmailSubjectAppendFileName")
                m_EmailSubjectAppendDateTime = info.GetBoolean("EmailSubjectAppendDateTime")
                m_EmailSubjectAppendDateTimeFormat = info.GetString("EmailSubjectAppendDateTimeFormat")
                m_EmailBody = info.GetString("EmailBody")
                m_EmailBodyAppendFileName = info.GetBoolean("EmailBodyAppendFileName")
                m_EmailBodyAppendDateTime = info.GetBoolean("EmailBodyAppendDateTime")
                m_EmailBodyAppendDateTimeFormat = info.GetString("EmailBodyAppendDateTimeFormat")
                m_EmailMailEncoding = info.GetBoolean("EmailMailEncoding")
                m_EmailSmtpServer = info.GetString("EmailSmtpServer")
            Else
                ' Data older than version 3 gets fixed e-mail defaults here. The subject and body
                ' become literal texts that differ from the field initializers.
                m_EmailEnable = False
                m_EmailFrom = ""
                m_EmailTo = ""
                m_EmailSubject = "OPC Report.NET Report"
                m_EmailSubjectAppendFileName = True
                m_EmailSubjectAppendDateTime = True
                m_EmailSubjectAppendDateTimeFormat = "MM/dd/yyyy HH:mm:ss"
                m_EmailBody = "OPC Report.NET Report"
                m_EmailBodyAppendFileName = True
                m_EmailBodyAppendDateTime = True
                m_EmailBodyAppendDateTimeFormat = "MM/dd/yyyy HH:mm:ss"
                m_EmailMailEncoding = False
                m_EmailSmtpServer = ""
            End If

            If Version >= 4 Then
                m_PrinterNameToUse = info.GetString("PrinterNameToUse")
            Else
                ' Do Not Initialize (m_PrinterNameToUse) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 5 Then
                m_EMailUseCredentials = info.GetBoolean("EMailUseCredentials")
                m_EMailOutgoingPortNumber = info.GetInt32("EMailOutgoingPortNumber")
                m_EMailUsername = info.GetString("EMailUsername")
                m_EMailPassword = info.GetString("EMailPassword")
            Else
                ' Do Not Initialize (m_EMailUseCredentials) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_EMailOutgoingPortNumber) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_EMailUsername) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_EMailPassword) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 6 Then
                m_PrinterUseCustomSize = info.GetBoolean("PrinterUseCustomSize")
                m_PrinterCustomHeight = info.GetDouble("PrinterCustomHeight")
                m_PrinterCustomWidth = info.GetDouble("PrinterCustomWidth")
            Else
                ' Do Not Initialize (m_PrinterUseCustomSize) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_PrinterCustomHeight) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_PrinterCustomWidth) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 7 Then
                m_QueryString = info.GetString("QueryString")
                m_UseTagValueForQueryString = info.GetBoolean("UseTagValueForQueryString")
                m_TagForQueryString = info.GetString("TagForQueryString")
            Else
                ' Do Not Initialize (m_QueryString) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_UseTagValueForQueryString) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_TagForQueryString) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 8 Then
                m_UseTagValueForConfirmation = info.GetBoolean("UseTagValueForConfirmation")
                m_TagForConfirmation = info.GetString("TagForConfirmation")
                m_UseTagValueForErrors = info.GetBoolean("UseTagValueForErrors")
                m_TagForErrors = info.GetString("TagForErrors")
            Else
                ' Do Not Initialize (m_UseTagValueForConfirmation) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_TagForConfirmation) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_UseTagValueForErrors) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_TagForErrors) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 9 Then
                m_UseTagValueForEMailToAddress = info.GetBoolean("UseTagValueForEMailToAddress")
                m_TagForEMailToAddress = info.GetString("TagForEMailToAddress")
            Else
                ' Do Not Initialize (m_UseTagValueForEMailToAddress) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_TagForEMailToAddress) -- Leave As Defined in Initialization in Class Constructor
            End If

            ' Must run after the version 9 block because it needs both recipient-tag settings.
            ' When the address is not tag-driven, the effective list is the saved EmailTo.
            If m_UseTagValueForEMailToAddress = False Or m_TagForEMailToAddress = "" Then
                EMailToAddressToUse = m_EmailTo
            End If

            If Version >= 10 Then
                m_EMailCCAddress = info.GetString("EMailCCAddress")
                m_EMailSSL = info.GetBoolean("EMailSSL")
            Else
                ' Do Not Initialize (m_EMailCCAddress) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_EMailSSL) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 11 Then
                m_OverrideWithQueryString = info.GetBoolean("OverrideWithQueryString")
            Else
                ' Do Not Initialize (m_OverrideWithQueryString) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 12 Then

                Dim _I As Integer = info.GetInt32("ImageType")
                m_ImageType = CType(_I, ImageTypes)

            Else
                ' Do Not Initialize (m_ImageType) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 13 Then
                Dim _I As Integer = info.GetInt32("ExcelType")
                m_ExcelType = CType(_I, ExcelTypes)
            Else
                ' Do Not Initialize (m_ExcelType) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 14 Then
                m_EmailWithoutGeneratingReport = info.GetBoolean("EmailWithoutGeneratingReport")
            Else
                ' Do Not Initialize (m_EmailWithoutGeneratingReport) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 15 Then
                m_EmailSSL3 = info.GetBoolean("EmailSSL3")
                m_EmailTLS = info.GetBoolean("EmailTLS")
                m_EmailTLS11 = info.GetBoolean("EmailTLS11")
                m_EmailTLS12 = info.GetBoolean("EmailTLS12")
            Else
                ' Do Not Initialize (m_EmailSSL3) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_EmailTLS) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_EmailTLS11) -- Leave As Defined in Initialization in Class Constructor
                ' Do Not Initialize (m_EmailTLS12) -- Leave As Defined in Initialization in Class Constructor
            End If

            If Version >= 16 Then
                m_AlternateMailConnection = info.GetBoolean("AlternateMailConnection")
            Else
                ' Do Not Initialize (m_AlternateMailConnection) -- Leave As Defined in Initialization in Class Constructor
            End If


            ' Same rule for the query after every block has loaded. A tag-driven query stays
            ' Nothing, with m_QueryStringReady False, until the first tag update.
            If m_UseTagValueForQueryString = False Or m_TagForQueryString = "" Then
                m_QueryStringToUse = m_QueryString
                m_QueryStringReady = True
            End If

            ' Loading sets fields directly and raises no property events, so the four tag
            ' registrations are done explicitly here. They use the m_Name that was read above.
            ProcessTagValueForEMailToAddress()
            ProcessTagValueForExecution()
            ProcessTagValueForOutputPath()
            ProcessTagValueForQueryString()


        Catch ex As Exception
            If m_LogErrors Then LogError("ClassReport: New: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes every setting under format version 16, with enums stored as Integer and keys exactly
    ''' matching those read by the deserialization constructor. An exception part-way through stops
    ''' adding further keys and is only logged.
    ''' </summary>
    Public Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            ' Raise this number together with a new If Version >= block in the loading constructor
            ' whenever a key is added.
            Dim Version As Integer = 16
            info.AddValue("ReportVersionNumber", Version)
            info.AddValue("ReportName", m_Name)
            info.AddValue("XMLFile", m_XMLFile)
            info.AddValue("XMLReport", m_XMLReport)
            info.AddValue("OutputType", CType(m_OutputType, Integer))
            info.AddValue("OutputPath", m_OutputPath)
            info.AddValue("AppendDateToFileName", m_AppendDateToFileName)
            info.AddValue("AppendHourToFileName", m_AppendHourToFileName)
            info.AddValue("AppendMinuteToFileName", m_AppendMinuteToFileName)
            info.AddValue("UseTagValueForOutputPath", m_UseTagValueForOutputPath)
            info.AddValue("TagForOutputPath", m_TagForOutputPath)
            info.AddValue("ExecutionType", CType(m_ExecutionType, Integer))
            info.AddValue("ExecutionRate", m_ExecutionRate)
            info.AddValue("OffsetTime", m_OffsetTime)
            info.AddValue("TimeOfDay", m_TimeOfDay)
            info.AddValue("DayOfWeek", CType(m_DayOfWeek, Integer))
            info.AddValue("DayOfMonth", m_DayOfMonth)
            info.AddValue("TagForExecution", m_TagForExecution)
            info.AddValue("FilterType", CType(m_FilterType, Integer))
            info.AddValue("FilterField", m_FilterField)
            info.AddValue("CustomTime", m_CustomTime)
            info.AddValue("FilterChar", m_FilterChar)
            info.AddValue("EmailEnable", m_EmailEnable)
            info.AddValue("EmailFrom", m_EmailFrom)
            info.AddValue("EmailTo", m_EmailTo)
            info.AddValue("EmailSubject", m_EmailSubject)
            info.AddValue("EmailSubjectAppendFileName", m_EmailSubjectAppendFileName)
            info.AddValue("EmailSubjectAppendDateTime", m_EmailSubjectAppendDateTime)
            info.AddValue("EmailSubjectAppendDateTimeFormat", m_EmailSubjectAppendDateTimeFormat)
            info.AddValue("EmailBody", m_EmailBody)
            info.AddValue("EmailBodyAppendFileName", m_EmailBodyAppendFileName)
            info.AddValue("EmailBodyAppendDateTime", m_EmailBodyAppendDateTime)
            info.AddValue("EmailBodyAppendDateTimeFormat", m_EmailBodyAppendDateTimeFormat)
            info.AddValue("EmailMailEncoding", m_EmailMailEncoding)
            info.AddValue("EmailSmtpServer", m_EmailSmtpServer)
            info.AddValue("PrinterNameToUse", m_PrinterNameToUse)
            info.AddValue("EMailUseCredentials", m_EMailUseCredentials)
            info.AddValue("EMailOutgoingPortNumber", m_EMailOutgoingPortNumber)
            info.AddValue("EMailUsername", m_EMailUsername)
            info.AddValue("EMailPassword", m_EMailPassword)
            info.AddValue("PrinterUseCustomSize", m_PrinterUseCustomSize)
            info.AddValue("PrinterCustomHeight", m_PrinterCustomHeight)
            info.AddValue("PrinterCustomWidth", m_PrinterCustomWidth)
            info.AddValue("QueryString", m_QueryString)
            info.AddValue("UseTagValueForQueryString", m_UseTagValueForQueryString)
            info.AddValue("TagForQueryString", m_TagForQueryString)
            info.AddValue("UseTagValueForConfirmation", m_UseTagValueForConfirmation)
            info.AddValue("TagForConfirmation", m_TagForConfirmation)
            info.AddValue("UseTagValueForErrors", m_UseTagValueForErrors)
            info.AddValue("TagForErrors", m_TagForErrors)
            info.AddValue("UseTagValueForEMailToAddress", m_UseTagValueForEMailToAddress)
            info.AddValue("TagForEMailToAddress", m_TagForEMailToAddress)
            info.AddValue("EMailCCAddress", m_EMailCCAddress)
            info.AddValue("EMailSSL", m_EMailSSL)
            info.AddValue("OverrideWithQueryString", m_OverrideWithQueryString)
            info.AddValue("ImageType", CType(m_ImageType, Integer))
            info.AddValue("ExcelType", CType(m_ExcelType, Integer))
            info.AddValue("EmailWithoutGeneratingReport", m_EmailWithoutGeneratingReport)
            info.AddValue("EmailSSL3", m_EmailSSL3)
            info.AddValue("EmailTLS", m_EmailTLS)
            info.AddValue("EmailTLS11", m_EmailTLS11)
            info.AddValue("EmailTLS12", m_EmailTLS12)
            info.AddValue("AlternateMailConnection", m_AlternateMailConnection)
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassReport: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub
#End Region


    Private Sub Init()
    End Sub

#End Region

    ''' <summary>
    ''' Sends a fixed subject and body naming this report group to the effective recipients. It uses
    ''' the alternate library when AlternateMailConnection is set, otherwise System.Net.Mail.
    ''' Exceptions while building or sending are logged as system error 26. On the standard path,
    ''' delivery results arrive later in SmtpClient_OnCompleted as error 16.
    ''' </summary>
    Friend Sub TestEmail()
        ' Declared outside the Try so the Catch can include the body text in its log entries.
        Dim EmailBody As String = ""
        Try
            Dim EmailSubject As String = "Test EMail from " & OEM_Short_Product_Name & " - Report Group: " & m_Name

            EmailBody = "Test EMail from " & OEM_Short_Product_Name & " - Report Group: " & m_Name

            Dim ToAddress As String
            ' Tag-supplied or copied recipients take precedence, and m_EmailTo is used only while
            ' the effective list is empty.
            If EMailToAddressToUse <> "" Then
                ToAddress = EMailToAddressToUse
            Else
                ToAddress = m_EmailTo
            End If
            Dim FromAddress As String
            FromAddress = m_EmailFrom

            If m_AlternateMailConnection Then
                ' Alternate connection technique uses Limilabs framework (MailBuilder and SMTP Client) instead of System.Net.Mail...


                Dim builder As New MailBuilder()
                ' The sender is trimmed but not split, so exactly one From address is used.
                builder.From.Add(New MailBox(FromAddress.Trim()))

                ' FromAddress is reused as the loop variable once the sender has been added.
                ' Semicolons become commas so either separator works. For example, "first;second,"
                ' gives first, second and an empty piece, which is skipped; each kept entry is
                ' trimmed.
                For Each FromAddress In ToAddress.Replace(";", ",").Split(",")
                    If FromAddress <> "" Then
                        builder.To.Add(New MailBox(FromAddress.Trim()))
                    End If
                Next

                If m_EMailCCAddress <> "" Then
                    For Each FromAddress In m_EMailCCAddress.Replace(";", ",").Split(",")
                        If FromAddress <> "" Then
                            builder.Cc.Add(New MailBox(FromAddress.Trim()))
                        End If
                    Next
                End If

                builder.Subject = EmailSubject
                builder.Text = EmailBody

                Dim message As IMail = builder.Create()

                Using smtp As New Limilabs.Client.SMTP.Smtp()


                ' The highest protocol set wins, so with both TLS and TLS12 checked only TLS 1.2
                ' is enabled. Any encryption flag makes the client use ConnectSSL; otherwise it
                ' uses a plain Connect on the same port.
                If m_EMailSSL Or m_EmailSSL3 Or m_EmailTLS Or m_EmailTLS11 Or m_EmailTLS12 Then
                    If (m_EmailTLS12) Then
                        smtp.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.Tls12
                    ElseIf (m_EmailTLS11) Then
                        smtp.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.Tls11
                    ElseIf (m_EmailTLS) Then
                        smtp.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.Tls
                    ElseIf (m_EmailSSL3) Then
                        smtp.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.None ' SSL 3.0 is refused by current systems; the operating system negotiates the version
                    ElseIf (m_EMailSSL) Then
                        smtp.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.None
                    End If
                    smtp.ConnectSSL(m_EmailSmtpServer, m_EMailOutgoingPortNumber)
                Else
                    smtp.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.None
                    smtp.Connect(m_EmailSmtpServer, m_EMailOutgoingPortNumber)
                End If

                ' Logs in only when credentials are enabled; otherwise the message is sent without
                ' authentication.
                If m_EMailUseCredentials Then
                    smtp.UseBestLogin(m_EMailUsername, m_EMailPassword)
                End If
                ' This send is synchronous, so a failure lands in this method's Catch as error 26.
                ' The Using block disposes the client either way.
                smtp.SendMessage(message)
                smtp.Close()
                End Using

            Else

                ' Standard connection uses System.Net.Mail framework...

                Dim Message As New MailMessage()

                Message.From = New System.Net.Mail.MailAddress(FromAddress.Trim())
                ' MailAddressCollection.Add accepts a comma-separated list, so the same semicolon
                ' replacement lets both separators work on this path.
                Message.To.Add(ToAddress.Replace(";", ","))
                If m_EMailCCAddress <> "" Then
                    Message.CC.Add(m_EMailCCAddress.Replace(";", ","))
                End If

                Message.Subject = EmailSubject
                Message.Body = EmailBody

                Dim sc As New SmtpClient(m_EmailSmtpServer)
                ' SmtpClient only has an on/off switch here, so any of the five flags simply
                ' enables SSL/TLS without choosing a version.
                sc.EnableSsl = m_EMailSSL Or m_EmailSSL3 Or m_EmailTLS Or m_EmailTLS11 Or m_EmailTLS12
                sc.Port = m_EMailOutgoingPortNumber

                If m_EMailUseCredentials Then
                    sc.Credentials = New System.Net.NetworkCredential(m_EMailUsername, m_EMailPassword)
                End If
                ' The message is passed as the user state so SmtpClient_OnCompleted can read its
                ' subject and body and dispose it. Neither the message nor the client is disposed
                ' here, because the send is still running when this method returns.
                Dim userState As Object = Message
                AddHandler sc.SendCompleted, AddressOf SmtpClient_OnCompleted
                sc.SendAsync(Message, userState)

            End If

            ' On the standard path this runs as soon as the send has started, not once it is
            ' delivered. A later delivery failure is reported as error 16 instead.
            If m_SystemError26 Then
                m_SystemError26 = False
                LogSystemError(0, False, "Report", m_Name, "TestEmail", 26, "E-Mail Test OK", False, False, "")
            End If

        Catch ex As Exception

            Dim s As String = ""
            ' InnerException may be Nothing. The exception this causes is swallowed, s stays "",
            ' and the shorter message is used.
            Try
                s = ex.InnerException.Message
            Catch exInner As Exception
            End Try

            If s = "" Then
                LogSystemErrorWithStack(0, True, "Report", m_Name, "TestEmail", 26, "E-Mail Error: " & vbCrLf &
                                    EmailBody & " Report Group: " & m_Name & " Error: " & ex.Message, False, False, "", New StackFrame(0, True))
            Else
                LogSystemErrorWithStack(0, True, "Report", m_Name, "TestEmail", 26, "E-Mail Error: " & vbCrLf &
                                    EmailBody & " Report Group: " & m_Name & " Error: " & ex.Message & " Inner Exception: " & s, False, False, "", New StackFrame(0, True))
            End If
            ' Stays set until the next successful TestEmail or Shutdown writes the clearing entry.
            m_SystemError26 = True

            If m_LogTransactionsReports Then
                If s = "" Then
                    LogTransaction("*** Report: " & m_Name & " TestEmail: E-Mail Error: " & vbCrLf & EmailBody &
                                   " Report Group: " & m_Name & " Error: " & ex.Message & " Inner Exception was blank")
                Else
                    LogTransaction("*** Report: " & m_Name & " TestEmail: E-Mail Error: " & vbCrLf & EmailBody &
                                   " Report Group: " & m_Name & " Error: " & ex.Message & " Inner Exception: " & s)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Completion handler for SendAsync, where e.UserState is the MailMessage passed by TestEmail.
    ''' Cancellation and errors log system error 16 and set its flag, while a clean completion
    ''' clears an earlier error once.
    ''' </summary>
    Private Sub SmtpClient_OnCompleted(ByVal sender As [Object], ByVal e As AsyncCompletedEventArgs)
        Try
            Dim message As MailMessage = DirectCast(e.UserState, MailMessage)
            Dim EmailSubject As String = message.Subject
            Dim EmailBody As String = message.Body

            If e.Cancelled Then
                LogSystemErrorWithStack(0, True, "Report", m_Name, "Email", 16, "SmtpClient_OnCompleted: E-Mail Cancelled " & EmailBody & " Report Group: " & m_Name, False, False, "", New StackFrame(0, True))
                m_SystemError16 = True
                If m_LogTransactionsReports Then LogTransaction("*** ClassReport: " & m_Name & " SmtpClient_OnCompleted: E-Mail Cancelled " & EmailBody & " Report Group: " & m_Name)
            Else
                If Not (e.Error Is Nothing) Then
                    Dim s As String = ""
                    Try
                        ' A Nothing InnerException throws here, which leaves s empty and selects
                        ' the shorter log text.
                        s = e.Error.InnerException.Message
                    Catch ex As Exception
                    End Try

                    If s = "" Then
                        LogSystemErrorWithStack(0, True, "Report", m_Name, "Email", 16, "ClassReport: SmtpClient_OnCompleted: E-Mail Error: " & vbCrLf &
                                            EmailBody & " Report Group: " & m_Name & " Error: " & e.Error.Message, False, False, "", New StackFrame(0, True))
                    Else
                        LogSystemErrorWithStack(0, True, "Report", m_Name, "Email", 16, "ClassReport: SmtpClient_OnCompleted: E-Mail Error: " & vbCrLf &
                                            EmailBody & " Report Group: " & m_Name & " Error: " & e.Error.Message & " Inner Exception: " & s, False, False, "", New StackFrame(0, True))
                    End If
                    m_SystemError16 = True
                    If m_LogTransactionsReports Then
                        If s = "" Then
                            LogTransaction("*** ClassReport: " & m_Name & " SmtpClient_OnCompleted: E-Mail Error: " & vbCrLf & EmailBody &
                                           " Report Group: " & m_Name & " Error: " & e.Error.Message & " Inner Exception was blank")
                        Else
                            LogTransaction("*** ClassReport: " & m_Name & " SmtpClient_OnCompleted: E-Mail Error: " & vbCrLf & EmailBody &
                                           " Report Group: " & m_Name & " Error: " & e.Error.Message & " Inner Exception: " & s)
                        End If
                    End If
                Else
                    ' A success after a logged failure writes "Send Email Message OK" once and
                    ' resets the flag.
                    If m_SystemError16 Then
                        m_SystemError16 = False
                        LogSystemError(0, False, "Report", m_Name, "Email", 16, "Send Email Message OK", False, False, "")
                    End If
                End If
            End If

        Catch ex As Exception
            ' A failure inside the handler itself is also logged as error 16, and the Finally
            ' block still disposes the message and client.
            LogSystemErrorWithStack(0, True, "Report", m_Name, "Email", 16, "SmtpClient_OnCompleted: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemError16 = True
            If m_LogTransactionsReports Then LogTransaction("*** ClassReport: " & m_Name & " SmtpClient_OnCompleted: Main Exception: " & ex.Message)
        Finally
            ' Runs on every outcome. TryCast avoids a second exception if the state or sender is
            ' of another type. Disposing both releases the message and the client that TestEmail
            ' left open for the asynchronous send.
            Dim completedMessage As MailMessage = TryCast(e.UserState, MailMessage)
            If completedMessage IsNot Nothing Then completedMessage.Dispose()
            Dim completedClient As SmtpClient = TryCast(sender, SmtpClient)
            If completedClient IsNot Nothing Then completedClient.Dispose()
        End Try
    End Sub

#Region "Report. PropertyChanged"
    ''' <summary>
    ''' Dispatches on the names the setters pass, which must match them exactly, since an unmatched
    ''' name is ignored. Only a name change and the tag-related settings do any work here: each
    ''' re-runs the matching ProcessTagValueFor routine so tag registration follows the current
    ''' values.
    ''' </summary>
    Public Sub PropertyChanged(ByVal propertyName As String)


        Try


            Select Case propertyName
                Case "ReportName"
                    'This event will fire when the name of the report is assigned.  Tags need to be linked for each report group that needs Tags. 

                    RemoveEventTagsOfUnusedClassReports = True

                    ' Sets the shared RemoveEventTagsOfUnusedClassReports flag, then re-registers
                    ' all four event tags under the new m_Name.
                    Startup()

                Case "XMLFile"
                    'XML File Changed

                Case "XMLReport"
                    'XML Report Changed

                Case "OutputType"
                    'Output Report Changed

                Case "ImageType"
                    'Image Type Changed

                Case "ExcelType"
                    'Excel Type Changed

                Case "OutputPath"
                    'Output Path Changed

                Case "AppendDateToFileName"
                    'Append Date to File Name Changed

                Case "AppendHourToFileName"
                    'Append Hour to File Name Changed

                Case "AppendMinuteToFileName"
                    'Append Minute to File Name Changed

                Case "UseTagValueForOutputPath"
                    'UseTagValueForOutputPath Changed
                    ProcessTagValueForOutputPath()

                Case "TagForOutputPath"
                    'The Tag Name for the Output Path has changed
                    ProcessTagValueForOutputPath()

                Case "ExecutionType"
                    'Execution Type Changed
                    ProcessTagValueForExecution()

                Case "ExecutionRate"
                    'Execution Rate Changed

                Case "OffsetTime"
                    'OffsetTime Changed


                Case "TimeOfDay"
                    'TimeOfDay Changed


                Case "DayOfWeek"
                    'DayOfWeek Changed


                Case "DayOfMonth"
                    'DayOfMonth Changed


                Case "TagForExecution"
                    'The Tag Name for the Event Driven Execution has changed
                    ProcessTagValueForExecution()

                Case "FilterType"
                    'Filter Type Changed  

                Case "FilterField"
                    'Filter Field Changed

                Case "CustomTime"
                    'Custom Time Changed


                Case "FilterChar"
                    'Filter Char Changed

                Case "UseTagValueForQueryString"
                    'Query String Changed
                    ProcessTagValueForQueryString()

                Case "TagForQueryString"
                    'The Tag Name for a Query String has changed
                    ProcessTagValueForQueryString()

                Case "UseTagValueForEMailToAddress"
                    'UseTagValueForEMailToAddress Changed
                    ProcessTagValueForEMailToAddress()

                Case "TagForEMailToAddress"
                    'The Tag Name for the EMailToAddress has changed
                    ProcessTagValueForEMailToAddress()

            End Select

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassReport: PropertyChanged: Main Exception: " & ex.Message)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Registers the recipient tag under its prefix plus m_Name, or removes it when tag use is off
    ''' or the tag name is blank. The _Added flag records the result so Shutdown removes only
    ''' registered tags. And evaluates both operands.
    ''' </summary>
    Private Sub ProcessTagValueForEMailToAddress()
        If m_UseTagValueForEMailToAddress = True And m_TagForEMailToAddress <> "" Then
            AddEventTag(m_OPCSystemsClassReport_TagForEMailToAddre & m_Name, m_TagForEMailToAddress)
            m_OPCSystemsClassReport_TagForEMailToAddre_Added = True
        Else
            RemoveEventTag(m_OPCSystemsClassReport_TagForEMailToAddre & m_Name)
            m_OPCSystemsClassReport_TagForEMailToAddre_Added = False
        End If
    End Sub
    ''' <summary>
    ''' 41 characters long, like the other three prefixes. DBEventTagUpdate relies on this shared
    ''' length to cut the report name off at index 41.
    ''' </summary>
    Private Const m_OPCSystemsClassReport_TagForEMailToAddre As String = "OPCSystemsClassReport_TagForEMailToAddre_"
    Private m_OPCSystemsClassReport_TagForEMailToAddre_Added As Boolean
    Private Sub ProcessTagValueForExecution()
        ' Only the EventTag type keeps a registration; switching to any timed type removes the
        ' execution tag.
        If m_ExecutionType = ExecutionTypes.EventTag And m_TagForExecution <> "" Then
            AddEventTag(m_OPCSystemsClassReport_TagForExecution & m_Name, m_TagForExecution)
            m_OPCSystemsClassReport_TagForExecutionXXX_Added = True
        Else
            RemoveEventTag(m_OPCSystemsClassReport_TagForExecution & m_Name)
            m_OPCSystemsClassReport_TagForExecutionXXX_Added = False
        End If
    End Sub
    ''' <summary>
    ''' Padded with XXX to the shared 41-character prefix length.
    ''' </summary>
    Private Const m_OPCSystemsClassReport_TagForExecution As String = "OPCSystemsClassReport_TagForExecutionXXX_"
    Private m_OPCSystemsClassReport_TagForExecutionXXX_Added As Boolean
    Private Sub ProcessTagValueForOutputPath()
        ' Same add-or-remove rule for the output-path tag, tracked by its own _Added flag.
        If m_UseTagValueForOutputPath = True And m_TagForOutputPath <> "" Then
            AddEventTag(m_OPCSystemsClassReport_TagForOutputPath & m_Name, m_TagForOutputPath)
            m_OPCSystemsClassReport_TagForOutputPathXX_Added = True
        Else
            RemoveEventTag(m_OPCSystemsClassReport_TagForOutputPath & m_Name)
            m_OPCSystemsClassReport_TagForOutputPathXX_Added = False
        End If
    End Sub
    ''' <summary>
    ''' Padded with XX to the shared 41-character prefix length.
    ''' </summary>
    Private Const m_OPCSystemsClassReport_TagForOutputPath As String = "OPCSystemsClassReport_TagForOutputPathXX_"
    Private m_OPCSystemsClassReport_TagForOutputPathXX_Added As Boolean
    Private Sub ProcessTagValueForQueryString()
        ' Same add-or-remove rule for the query tag. The effective query itself is set by the
        ' property setters and DBEventTagUpdate.
        If m_UseTagValueForQueryString = True And m_TagForQueryString <> "" Then
            AddEventTag(m_OPCSystemsClassReport_TagForQueryString & m_Name, m_TagForQueryString)
            m_OPCSystemsClassReport_TagForQueryStringX_Added = True
        Else
            RemoveEventTag(m_OPCSystemsClassReport_TagForQueryString & m_Name)
            m_OPCSystemsClassReport_TagForQueryStringX_Added = False
        End If
    End Sub
    ''' <summary>
    ''' Padded with X to the shared 41-character prefix length.
    ''' </summary>
    Private Const m_OPCSystemsClassReport_TagForQueryString As String = "OPCSystemsClassReport_TagForQueryStringX_"
    Private m_OPCSystemsClassReport_TagForQueryStringX_Added As Boolean

    ''' <summary>
    ''' Receives values for the target names registered above. Names shorter than 42 characters are
    ''' rejected, since that is the prefix plus at least one character of report name. Updates for
    ''' another report or with bad quality are dropped, so the last good value stays in effect. Each
    ''' Case acts only while its setting still calls for the tag.
    ''' </summary>
    Friend Sub DBEventTagUpdate(TargetName As String, Value As Object, TagQuality As Boolean, TimeStamp As DateTime)
        Try
            'Assume TargetName passed is "DB" serialized items like "OPCSystemsClassReport_TagForEMailToAddre_REPORTNAME"
            '                 TargetName = OPCSystemsClassReport_ & TagName & ReportName
            If TargetName.Length < 42 Then Exit Sub
            ' Everything from index 41 is the report name: the execution prefix followed by
            ' "Line2" yields "Line2", which must equal m_Name exactly.
            Dim ReportName As String = TargetName.Substring(41)
            If ReportName <> m_Name Then Exit Sub
            If TagQuality = False Then Exit Sub

            Try
                Dim WorkingValue As String

                ' Each Case rebuilds its full target name from the prefix and extracted name, so
                ' only an exact, case-sensitive match is handled.
                Select Case TargetName

                    Case m_OPCSystemsClassReport_TagForExecution & ReportName
                        'New Value for TagForExecution
                        If m_ExecutionType = ExecutionTypes.EventTag And m_TagForExecution <> "" Then
                            ' CBool throws on text that is not a Boolean. The inner Catch logs it
                            ' and the stored state keeps its previous value.
                            If CBool(Value) Then
                                Dim WorkingBool As Boolean = m_PreviousEventDrivenTagValueTrue
                                m_PreviousEventDrivenTagValueTrue = True
                            Else
                                m_PreviousEventDrivenTagValueTrue = False
                            End If
                        End If

                    Case m_OPCSystemsClassReport_TagForOutputPath & ReportName
                        'New Value for TagForOutputPath
                        If m_UseTagValueForOutputPath = True And m_TagForOutputPath <> "" Then
                            Try
                                WorkingValue = CStr(Value)
                                ' Assigned through the property so PropertyChanged("OutputPath")
                                ' runs as it would for a manual edit.
                                Me.OutputPath = WorkingValue
                            Catch exConvert As Exception

                            End Try
                        End If

                    Case m_OPCSystemsClassReport_TagForQueryString & ReportName
                        'New Value for TagForQueryString
                        If m_UseTagValueForQueryString = True And m_TagForQueryString <> "" Then
                            Try
                                WorkingValue = CStr(Value)
                                ' This becomes the query actually used. m_QueryString, the typed
                                ' text that gets saved, is left untouched.
                                m_QueryStringToUse = WorkingValue
                                m_QueryStringReady = CStr(True)
                            Catch exConvert As Exception

                            End Try
                        End If

                    Case m_OPCSystemsClassReport_TagForEMailToAddre & ReportName
                        'New Value for TagForEMailToAddress
                        If m_UseTagValueForEMailToAddress = True And m_TagForEMailToAddress <> "" Then
                            ' Replaces the effective recipient list used by TestEmail. EmailTo and
                            ' the saved data keep the typed address.
                            EMailToAddressToUse = CStr(Value)
                        End If

                End Select

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassReport: DBEventTagUpdate: Exception: " & ex.Message)
            End Try

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassReport: DBEventTagUpdate: Main Exception: " & ex.Message)
        End Try
    End Sub

#Region "Common Routines"
    ''' <summary>
    ''' Rounds TimeStamp down to the start of its interval of UpdateRate milliseconds, in four
    ''' bands: up to a second, sub-second ticks are dropped; up to a minute, seconds modulo the rate
    ''' in seconds; up to an hour, minutes modulo the rate in minutes plus all seconds; longer
    ''' rates, hours modulo the rate in hours plus minutes and seconds. Any exception returns
    ''' TimeStamp unchanged.
    ''' </summary>
    Private Function GetBaseDate(TimeStamp As Date, UpdateRate As Double) As Date
        Try
            Dim BaseDate As DateTime
            ' VB's / is floating-point division, and assigning to Integer rounds half to even. A
            ' 90000 ms rate gives SampleMinutes 1.5 rounded to 2 and falls in the hour band.
            ' Intervals only line up with the clock when they divide the next unit evenly.
            Dim SampleSeconds As Integer = UpdateRate / 1000
            Dim SampleMinutes As Integer = UpdateRate / 60000
            Dim SampleHours As Integer = UpdateRate / 3600000
            Dim Offset As TimeSpan

            If UpdateRate <= 1000 Then   'One second or less
                ' The tick remainder is below TicksPerSecond (10,000,000), so CInt cannot
                ' overflow. A zero rate also lands here, which avoids the modulo by SampleSeconds.
                Offset = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseDate = TimeStamp.Subtract(Offset)
                Return BaseDate
            End If

            If UpdateRate <= 60000 Then   'One minute or less
                BaseDate = TimeStamp
                ' With 15000 ms at 10:37:47.3, 47 mod 15 is 2, giving 10:37:45.3. The next step
                ' removes the fraction, giving 10:37:45.
                Offset = TimeSpan.FromSeconds(CInt(TimeStamp.Second Mod SampleSeconds))
                BaseDate = BaseDate.Subtract(Offset)
                Offset = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseDate = BaseDate.Subtract(Offset)
                Return BaseDate
            End If

            If UpdateRate <= 3600000 Then  'One hour or less
                BaseDate = TimeStamp
                ' A rate of 3600000 gives SampleMinutes 60, so minute mod 60 is the minute itself
                ' and the result is the top of the hour.
                Offset = TimeSpan.FromMinutes(CInt(TimeStamp.Minute Mod SampleMinutes))
                BaseDate = BaseDate.Subtract(Offset)
                Offset = TimeSpan.FromSeconds(CInt(TimeStamp.Second))
                BaseDate = BaseDate.Subtract(Offset)
                Offset = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseDate = BaseDate.Subtract(Offset)
                Return BaseDate
            End If

            BaseDate = TimeStamp
            ' A daily rate of 86400000 gives SampleHours 24, so hour mod 24 removes all hours and
            ' the result is midnight of the same day. Longer rates such as 48 hours land on
            ' midnight too.
            Offset = TimeSpan.FromHours(CInt(TimeStamp.Hour Mod SampleHours))
            BaseDate = BaseDate.Subtract(Offset)
            Offset = TimeSpan.FromMinutes(CInt(TimeStamp.Minute))
            BaseDate = BaseDate.Subtract(Offset)
            Offset = TimeSpan.FromSeconds(CInt(TimeStamp.Second))
            BaseDate = BaseDate.Subtract(Offset)
            Offset = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
            BaseDate = BaseDate.Subtract(Offset)
            Return BaseDate

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassReport: GetBaseDate: Main Exception: " & ex.Message)
            ' On failure the raw timestamp is returned, so the first execution time is one rate
            ' after now rather than on a boundary.
            Return TimeStamp
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Adds or removes each of the four event tags according to the current settings. It can be
    ''' called again after settings change, because each routine ends in a state that matches those
    ''' settings.
    ''' </summary>
    Friend Sub Startup()
        ProcessTagValueForEMailToAddress()
        ProcessTagValueForExecution()
        ProcessTagValueForOutputPath()
        ProcessTagValueForQueryString()
    End Sub
    ''' <summary>
    ''' Removes only tags whose _Added flag is set. It then writes a "Shutdown" clearing entry for
    ''' each system error this report still has logged, so none stays active after the report stops.
    ''' </summary>
    Friend Sub Shutdown()
        If m_OPCSystemsClassReport_TagForEMailToAddre_Added Then RemoveEventTag(m_OPCSystemsClassReport_TagForEMailToAddre & m_Name)
        If m_OPCSystemsClassReport_TagForExecutionXXX_Added Then RemoveEventTag(m_OPCSystemsClassReport_TagForExecution & m_Name)
        If m_OPCSystemsClassReport_TagForOutputPathXX_Added Then RemoveEventTag(m_OPCSystemsClassReport_TagForOutputPath & m_Name)
        If m_OPCSystemsClassReport_TagForQueryStringX_Added Then RemoveEventTag(m_OPCSystemsClassReport_TagForQueryString & m_Name)

        If m_SystemError16 Then
            m_SystemError16 = False
            LogSystemError(0, False, "Report", m_Name, "Email", 16, "Shutdown", False, False, "")
        End If
        If m_SystemError26 Then
            m_SystemError26 = False
            LogSystemError(0, False, "Report", m_Name, "TestEmail", 26, "Shutdown", False, False, "")
        End If
        If m_SystemErrorXMLFileNotLocal Then
            m_SystemErrorXMLFileNotLocal = False
            LogSystemError(0, False, "Report", m_Name, "File Path", 1, "Shutdown", False, False, "")
        End If
    End Sub

    Friend Sub KillReport()
        Try
            ' Any exception from Finalize is discarded.
            Finalize()
        Catch ex As Exception
        End Try
    End Sub

#Region "Report. Destructor"
    '' Needs no destructor logic
#End Region

    ' A report template must be a file of this machine: a UNC path (\\server\share or //server/share)
    ' or a path on a mapped network drive is not local.
    Private Shared Function IsLocalPath(ByVal FilePath As String) As Boolean
        ' Nothing or whitespace-only counts as non-local, so the XMLFile setter rejects "   "
        ' while still accepting "".
        If String.IsNullOrWhiteSpace(FilePath) Then Return False
        Dim trimmed As String = FilePath.Trim()
        ' Both slash styles are checked before GetFullPath. Device paths that begin with two
        ' backslashes are rejected here too.
        If trimmed.StartsWith("\\") OrElse trimmed.StartsWith("//") Then Return False
        Try
            ' GetFullPath resolves a relative path against the current directory, so a relative
            ' template path is judged by the drive of the working directory.
            Dim root As String = System.IO.Path.GetPathRoot(System.IO.Path.GetFullPath(trimmed))
            If String.IsNullOrEmpty(root) OrElse root.StartsWith("\\") OrElse root.StartsWith("//") Then Return False
            ' On Windows the DriveType of the root decides, which also catches mapped network
            ' drives. On other systems any rooted path counts as local.
            If OperatingSystem.IsWindows() Then Return New System.IO.DriveInfo(root).DriveType <> System.IO.DriveType.Network
            Return True
        Catch
            ' Malformed paths that make GetFullPath, GetPathRoot or DriveInfo throw are treated as
            ' non-local.
            Return False
        End Try
    End Function

End Class
