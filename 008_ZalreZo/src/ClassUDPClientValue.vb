' Holds the latest value, Boolean quality and OPC quality for one source tag path, together with a
' map from target parameter paths to the update delegates registered for that source. Targets come
' in through the constructor and AddTagParameter and leave through RemoveTagParameter, whose True
' result means no targets are left. GetAllDelegates and GetTargetTagParameters return new arrays
' built from the map, and UpdateValue overwrites the stored value that the read-only properties
' expose.
Option Explicit On
Option Infer Off
Imports System.Collections.Generic

Friend Class ClassUDPClientValue
    ''' <summary>
    ''' Keyed by target parameter path, so each target path holds at most one delegate; values are
    ''' stored as Object and cast back to the delegate type in GetAllDelegates.
    ''' </summary>
    Private colTargetTagParameters As New Dictionary(Of String, Object)
    Private m_SourceTagPath As String
    Private m_Value As Object = New Object
    Private m_Quality As Boolean = False
    Private m_OPCQuality As Int16 = 0
    Friend LastUDPRecieveTime As Date = Date.UtcNow

    Public ReadOnly Property Value As Object
        Get
            Return m_Value
        End Get
    End Property
    Public ReadOnly Property Quality As Boolean
        Get
            Return m_Quality
        End Get
    End Property
    Public ReadOnly Property OPCQuality As Int16
        Get
            Return m_OPCQuality
        End Get
    End Property

    Public Sub New(SourceFullParameterPath As String, TargetFullParameterPath As String, ByRef DelegateUpdateValue As ModuleCommon.DelegateUDPClientTagUpdateValues)
        m_SourceTagPath = SourceFullParameterPath
        ' Quality stays False until the first UpdateValue call supplies a real one.
        m_Quality = False
        colTargetTagParameters.Add(TargetFullParameterPath, DelegateUpdateValue)
    End Sub

    Public ReadOnly Property SourceTagPath As String
        Get
            Return m_SourceTagPath
        End Get
    End Property

    Friend Sub AddTagParameter(TargetFullParameterPath As String, ByRef DelegateUpdateValue As ModuleCommon.DelegateUDPClientTagUpdateValues)
        ' Dictionary.Add throws on a key that is already present; the exception is swallowed, so a
        ' duplicate target path keeps its first delegate and the new one is dropped.
        Try
            colTargetTagParameters.Add(TargetFullParameterPath, DelegateUpdateValue)
        Catch Ex As Exception

        End Try
    End Sub

    Friend Function GetAllDelegates() As ModuleCommon.DelegateUDPClientTagUpdateValues()
        Dim colDelegates() As ModuleCommon.DelegateUDPClientTagUpdateValues

        Try
            colDelegates = System.Array.Empty(Of ModuleCommon.DelegateUDPClientTagUpdateValues)
            ' Each delegate grows the array by one slot and fills the last one. For example, an
            ' empty array of length 0 is ReDim'd to upper bound 0, giving length 1, and the
            ' delegate goes into index 0.
            For Each convertDelegate As ModuleCommon.DelegateUDPClientTagUpdateValues In colTargetTagParameters.Values
                ReDim Preserve colDelegates(colDelegates.GetLength(0))
                colDelegates(colDelegates.GetLength(0) - 1) = convertDelegate
            Next
            Return colDelegates
        Catch Ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPClientValue: GetAllDelegates: Main Exception: " & Ex.Message)
            Return System.Array.Empty(Of ModuleCommon.DelegateUDPClientTagUpdateValues)
        End Try
    End Function
    Friend Function RemoveTagParameter(TargetFullParameterPath As String) As Boolean
        Try
            ' An already empty map counts as having no targets left, so the result is True without
            ' a lookup.
            If colTargetTagParameters.Count < 1 Then Return True
            If colTargetTagParameters.ContainsKey(TargetFullParameterPath) = True Then
                colTargetTagParameters.Remove(TargetFullParameterPath)
            End If
            ' True only when this removal, or an earlier one, has emptied the map; otherwise
            ' False, including when the path was not registered.
            If colTargetTagParameters.Count < 1 Then Return True
            Return False
        Catch Ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPClientValue: RemoveTagParameter: Main Exception: " & Ex.Message)
            Return False
        End Try

    End Function

    Friend Function GetTargetTagParameters() As String()
        Try
            Dim colListing As New List(Of String)
            Dim colIndex As Integer = 0
            For Each ConvertTagPath As String In colTargetTagParameters.Keys
                colListing.Add(ConvertTagPath)
                colIndex += 1
            Next
            Return colListing.ToArray()
        Catch Ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPClientValue: GetTargetTagParameters: Main Exception: " & Ex.Message)
            Return System.Array.Empty(Of String)
        End Try
    End Function


    ''' <summary>
    ''' Replaces all three fields together, so readers of Value, Quality and OPCQuality see the
    ''' state of the last call.
    ''' </summary>
    Friend Sub UpdateValue(Value As Object, Quality As Boolean, OPCQuality As Int16)
        m_Value = Value
        m_Quality = Quality
        m_OPCQuality = OPCQuality
    End Sub

End Class
