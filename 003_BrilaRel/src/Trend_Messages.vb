Imports ProtoBuf

' Trend and history messages between a trend client and a node (ClassTrendNetworkNode, OASTrends,
' OASWebComm).

''' <summary>
''' One row of values.
''' </summary>
<Serializable, ProtoContract>
Friend Class Array_of_OAS_Values
    <ProtoMember(1)> Friend Property OASValues As OAS_Value()
End Class

''' <summary>
''' Reply to Get_Chart_Data: the rows of pen values. Version 2 adds TimeStampIsUTC.
''' </summary>
<Serializable, ProtoContract>
Friend Class Chart_Data
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property Version As Short
    <ProtoMember(3)> Friend Property RowsOfOASValues As Array_of_OAS_Values()
    <ProtoMember(4)> Friend Property TimeStampIsUTC As Boolean
End Class

''' <summary>
''' A trend client polls the values of its chart instance.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_Chart_Data
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property ChartInstanceGUID As String
    <ProtoMember(3)> Friend Property SampleRate As Double
    <ProtoMember(4)> Friend Property TimeFrame As Double
    <ProtoMember(5)> Friend Property FromGetWebTrendData As Boolean
End Class

''' <summary>
''' A trend client registers the tags of its chart instance.
''' </summary>
<Serializable, ProtoContract>
Friend Class Refresh_Chart_Data
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property InstanceGUID As String
    <ProtoMember(4)> Friend Property UpdateRate As Double
    <ProtoMember(5)> Friend Property TimeFrame As Double
    <ProtoMember(6)> Friend Property TrendTags As String()
    <ProtoMember(7)> Friend Property VersionForData As Integer
End Class

''' <summary>
''' A trend client ends its registration.
''' </summary>
<Serializable, ProtoContract>
Friend Class Remove_Trend_Broadcasts
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property NetworkNodeGUIDToRemove As String
    <ProtoMember(3)> Friend Property ChartInstanceGUIDToRemove As String
    <ProtoMember(4)> Friend Property RefreshConnections As Boolean
End Class

''' <summary>
''' Asks a node for the sample rate of history tags over a time frame.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_History_Sample_Rate
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property HistoryTags As String()
    <ProtoMember(3)> Friend Property HistoryTimeFrame As Double
End Class

''' <summary>
''' A request with two strings (history tag names: the pen tag path and its short name).
''' </summary>
<Serializable, ProtoContract>
Friend Class Ver_User_Pass_String_String
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property StringValue1 As String
    <ProtoMember(4)> Friend Property StringValue2 As String
End Class

''' <summary>
''' A history request for a chart instance with a custom query.
''' </summary>
<Serializable, ProtoContract>
Friend Class History_Chart_Data_With_Custom_Fields
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property InstanceGUID As String
    <ProtoMember(4)> Friend Property HistoryTags As String()
    <ProtoMember(5)> Friend Property FullTagPaths As String()
    <ProtoMember(6)> Friend Property StatProcessing As Integer()
    <ProtoMember(7)> Friend Property HistoryCustomQuery As String
    <ProtoMember(8)> Friend Property MinSampleRate As Double
    <ProtoMember(9)> Friend Property HistoryMatchingIndex As Integer
    <ProtoMember(10)> Friend Property ReturnFullHistory As Boolean
    <ProtoMember(11)> Friend Property XAxis_DateAndTimeAsLocal As Boolean
End Class

''' <summary>
''' A history request for a chart instance between two dates.
''' </summary>
<Serializable, ProtoContract>
Friend Class Sync_History_Chart_Data_ReturnAllData
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property InstanceGUID As String
    <ProtoMember(4)> Friend Property HistoryTags As String()
    <ProtoMember(5)> Friend Property FullTagPaths As String()
    <ProtoMember(6)> Friend Property StatProcessing As Integer()
    <ProtoMember(7)> Friend Property StartDateAsString As String
    <ProtoMember(8)> Friend Property EndDateAsString As String
    <ProtoMember(9)> Friend Property TimeFrame As Double
    <ProtoMember(10)> Friend Property SampleRate As Double
    <ProtoMember(11)> Friend Property HistoryMatchingIndex As Integer
    <ProtoMember(12)> Friend Property XAxis_DateAndTimeAsLocal As Boolean
End Class

''' <summary>
''' Parameters of a trend parameter request, kept with its results.
''' </summary>
<Serializable, ProtoContract>
Friend Class Trend_Parameters
End Class

''' <summary>
''' A web trend request forwarded to a node. Version 4 adds the history fields.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_Web_Trend_Data
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>Not serialized; reads "" while UEP is unset and creates UEP on first set.</summary>
    Friend Property UserName As String
        Get
            Return If(UEP Is Nothing, "", UEP.UserName)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            Return If(UEP Is Nothing, "", UEP.EncryptedPassword)
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property
    <ProtoMember(3)> Friend Property RequestType As String
    <ProtoMember(4)> Friend Property ChartInstanceGUID As String
    <ProtoMember(5)> Friend Property SampleRate As Double
    <ProtoMember(6)> Friend Property TimeFrame As Double
    <ProtoMember(7)> Friend Property TagNames As String()
    <ProtoMember(8)> Friend Property HistoryStartDate As Date
    <ProtoMember(9)> Friend Property HistoryEndDate As Date
    <ProtoMember(10)> Friend Property HistoryTagNames As String()
    <ProtoMember(11)> Friend Property ReturnAllDataWithTimes As Boolean
    <ProtoMember(12)> Friend Property HistoryStatProcessing As String()
End Class

''' <summary>
''' Outcome of a forwarded web trend request.
''' </summary>
<Serializable, ProtoContract>
Friend Class Get_Web_Trend_Data_Result
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
End Class
