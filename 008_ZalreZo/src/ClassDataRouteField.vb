' Holds one routing entry: a destination tag, either a source tag or a literal source value with
' its data type, and a delay that cannot go below zero. The entry stores itself in a shared
' SerializationInfo under keys built from a caller-supplied prefix and index, so several entries
' can live in one container's data. The four-argument constructor reads those same keys back, so
' it must get the prefix and index that GetObjectData used. Errors in either path are logged when
' logging is enabled and are not rethrown.
Imports System.Runtime.Serialization

<System.Serializable()>
Public Class ClassDataRouteField
    Private m_DestinationTag As String = ""

    Property DestinationTag() As String
        Get
            Return m_DestinationTag
        End Get
        Set(ByVal value As String)
            ' An empty string is ignored and the old tag kept: setting "A" and then "" leaves "A".
            If value <> "" Then
                m_DestinationTag = value
            End If
        End Set
    End Property

    Private m_UseSourceTag As Boolean = False
    Property UseSourceTag() As Boolean
        Get
            Return m_UseSourceTag
        End Get
        Set(ByVal value As Boolean)
            m_UseSourceTag = value
        End Set
    End Property

    Private m_SourceTag As String = ""
    Property SourceTag() As String
        Get
            Return m_SourceTag
        End Get
        Set(ByVal value As String)
            m_SourceTag = value
        End Set
    End Property

    Private m_SourceDataType As ClassFENREVELProperties.RouteDataTypes = ClassFENREVELProperties.RouteDataTypes.Double_x_Float
    Property SourceDataType() As ClassFENREVELProperties.RouteDataTypes
        Get
            Return m_SourceDataType
        End Get
        Set(ByVal value As ClassFENREVELProperties.RouteDataTypes)
            m_SourceDataType = value
        End Set
    End Property

    Private m_SourceValue As String = "0"
    Property SourceValue() As String
        Get
            Return m_SourceValue
        End Get
        Set(ByVal value As String)
            m_SourceValue = value
        End Set
    End Property

    Private m_DelayTime As Double = 0.0
    Property DelayTime() As Double
        Get
            Return m_DelayTime
        End Get
        Set(ByVal value As Double)
            ' Negative delays are clamped, so -2.5 is stored as 0.0.
            If value < 0.0 Then
                value = 0.0
            End If
            m_DelayTime = value
        End Set
    End Property

    Public Sub New( _
    ByVal newDestinationTag As String, _
    ByVal newUseSourceTag As Boolean, _
    ByVal newSourceTag As String, _
    ByVal newSourceDataType As ClassFENREVELProperties.RouteDataTypes, _
    ByVal newSourceValue As String, _
    ByVal newDelayTime As Double _
    )
        ' Fields are assigned directly, so the empty-tag and negative-delay checks in the property
        ' setters do not apply here.
        Try
            m_DestinationTag = newDestinationTag
            m_UseSourceTag = newUseSourceTag
            m_SourceTag = newSourceTag
            m_SourceDataType = newSourceDataType
            m_SourceValue = newSourceValue
            m_DelayTime = newDelayTime

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDataRouteField: New: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

    Public Sub New()
        'Required for serialization
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer, ByVal BaseNameForLoading As String)
        Try
            Dim intTemp As Integer
            ' Keys are prefix, field name, then index: prefix "Route" with index 3 gives
            ' "RouteDataRouteFieldVersion3". If a key is missing, the Get call throws, the catch
            ' logs it, and fields not yet read keep their defaults.
            Dim Version As Integer = info.GetInt32(BaseNameForLoading & "DataRouteFieldVersion" & intIndex)


            ' A version below 1 reads nothing and leaves every field at its initial value.
            If Version >= 1 Then
                m_DestinationTag = info.GetString(BaseNameForLoading & "DestinationTag" & intIndex)
                m_UseSourceTag = info.GetBoolean(BaseNameForLoading & "UseSourceTag" & intIndex)
                m_SourceTag = info.GetString(BaseNameForLoading & "SourceTag" & intIndex)
                ' The enum is stored as its integer value and cast back here.
                intTemp = info.GetInt32(BaseNameForLoading & "SourceDataType" & intIndex)
                m_SourceDataType = CType(intTemp, ClassFENREVELProperties.RouteDataTypes)
                m_SourceValue = info.GetString(BaseNameForLoading & "SourceValue" & intIndex)
                m_DelayTime = info.GetDouble(BaseNameForLoading & "DelayTime" & intIndex)
            End If

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDataRouteField: New: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer, ByVal BaseNameForLoading As String)
        Try
            ' The loader reads this field set for any version of 1 or higher. Adding a field
            ' therefore needs a higher version number here and a matching version guard around the
            ' new read.
            Dim Version As Integer = 1
            info.AddValue(BaseNameForLoading & "DataRouteFieldVersion" & intIndex, Version)
            info.AddValue(BaseNameForLoading & "DestinationTag" & intIndex, m_DestinationTag)
            info.AddValue(BaseNameForLoading & "UseSourceTag" & intIndex, m_UseSourceTag)
            info.AddValue(BaseNameForLoading & "SourceTag" & intIndex, m_SourceTag)
            ' The enum is converted to its underlying Integer so it is written as an Int32, which
            ' matches the GetInt32 read on load.
            Dim intTemp As Integer = m_SourceDataType
            info.AddValue(BaseNameForLoading & "SourceDataType" & intIndex, intTemp)
            info.AddValue(BaseNameForLoading & "SourceValue" & intIndex, m_SourceValue)
            info.AddValue(BaseNameForLoading & "DelayTime" & intIndex, m_DelayTime)

        Catch ex As Exception
            ' An exception partway through leaves the keys already added in the SerializationInfo.
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDataRouteField: GetObjectData: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

End Class
