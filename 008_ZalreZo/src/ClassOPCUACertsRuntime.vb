' Holds two data carriers for OPC UA work and a module of file helpers for the client certificate
' stores. ClassOPCUADataValues keeps its own copies of parallel arrays of node keys, values,
' qualities and timestamps, together with an update rate. ClassOPCUANodeIDandNamespace bundles one
' node's identity with its monitoring settings. ClassOPCUATrust builds each store's certs folder
' path through PkiBase and CertsDir. ListStore, MoveByThumbprint and OwnCertDer read .der files
' from those folders, and they report failures by returning an empty list, False or Nothing rather
' than by throwing.
Imports System.IO

Public Class ClassOPCUADataValues
    Friend UpdateRateInMS As Integer
    Friend NodeIDsandNamespaces() As String
    Friend Values() As Object
    Friend Qualities() As Boolean
    Friend TimeStamps() As Date

    ''' <summary>
    ''' Each array is copied into a freshly sized one, so the caller can reuse its arrays
    ''' afterwards. An empty input gives ReDim(-1), which is an empty array. A Nothing argument
    ''' throws on GetLength. The arrays are meant to be parallel, but their lengths are not checked
    ''' against each other.
    ''' </summary>
    Public Sub New(ByVal NewUpdateRateInMS As Integer, ByVal NewNodeIDsAndNamespaces() As String, ByVal NewValues() As Object, ByVal NewQualities() As Boolean, ByVal NewTimeStamps() As Date)
        UpdateRateInMS = NewUpdateRateInMS
        ReDim NodeIDsandNamespaces(NewNodeIDsAndNamespaces.GetLength(0) - 1)
        NewNodeIDsAndNamespaces.CopyTo(NodeIDsandNamespaces, 0)
        ReDim Values(NewValues.GetLength(0) - 1)
        NewValues.CopyTo(Values, 0)
        ReDim Qualities(NewQualities.GetLength(0) - 1)
        NewQualities.CopyTo(Qualities, 0)
        ReDim TimeStamps(NewTimeStamps.GetLength(0) - 1)
        NewTimeStamps.CopyTo(TimeStamps, 0)
    End Sub
End Class

Public Class ClassOPCUANodeIDandNamespace
    Friend NodeID As String
    Friend TheNamespace As String
    Friend IdType As ClassParameterOPCUATag.IdTypes
    Friend RegisterNodeID As Boolean
    Friend QueueSize As UInteger
    Friend DiscardOldest As Boolean
    Friend SamplingInterval As Double
    Friend DataChangeTrigger As ClassOASProperties.OPCUADataChangeTriggerTypes
    Friend DeadbandType As ClassOASProperties.OPCUADeadbandTypes
    Friend Deadband As Double

    Public Sub New(ByVal NewNodeID As String, ByVal NewNamespace As String, ByVal NewIdType As Integer, ByVal NewRegisterNodeID As Boolean, ByVal NewQueueSize As UInteger, ByVal NewDiscardOldest As Boolean, ByVal NewSamplingInterval As Double, ByVal NewDataChangeTrigger As ClassOASProperties.OPCUADataChangeTriggerTypes, ByVal NewDeadbandType As ClassOASProperties.OPCUADeadbandTypes, ByVal NewDeadband As Double)
        NodeID = NewNodeID
        TheNamespace = NewNamespace
        ' CType from Integer to an enum does not check the range, so an undefined number is stored
        ' as it is.
        IdType = CType(NewIdType, ClassParameterOPCUATag.IdTypes)
        RegisterNodeID = NewRegisterNodeID
        QueueSize = NewQueueSize
        DiscardOldest = NewDiscardOldest
        SamplingInterval = NewSamplingInterval
        DataChangeTrigger = NewDataChangeTrigger
        DeadbandType = NewDeadbandType
        Deadband = NewDeadband
    End Sub
End Class

' ============================================================================
'  ClassOPCUATrust — filesystem helpers for the OPC UA client certificate
'  stores.
'
'  Storage layout (below the pki base folder)
'   • own/certs/       the app's own certificate (.der)
'   • <store>/certs/   certificates of any other store (e.g. trusted,
'                      rejected), one .der file each
'  On Windows the pki base folder lives under
'  SpecialFolder.CommonApplicationData, elsewhere under baseDir/OPCUA.
' ============================================================================
Friend Module ClassOPCUATrust

    ''' <summary>
    ''' The result always ends with a separator, so CertsDir can append the store name directly. On
    ''' the non-Windows branch, baseDir is joined without a separator, so it is expected to end with
    ''' one.
    ''' </summary>
    Private Function PkiBase() As String
        Dim Sep As Char = Path.DirectorySeparatorChar
        Dim R As String
        If OASSystem.WinOS Then
            R = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
                Sep & OEMSettings.OEM_ProgramData_Folder & Sep & "pki" & Sep
        Else
            R = OASSystem.baseDir & "OPCUA" & Sep & "pki" & Sep
        End If
        Return R
    End Function

    Private Function CertsDir(ByVal store As String) As String
        ' For example, CertsDir("trusted") gives PkiBase & "trusted" & sep & "certs", with no
        ' trailing separator.
        Return PkiBase() & store & Path.DirectorySeparatorChar & "certs"
    End Function

    Private Function NormTp(ByVal tp As String) As String
        ' Makes thumbprints comparable: Nothing becomes "", and spaces and colons are removed
        ' before upper-casing, so "ab:cd 12" becomes "ABCD12".
        Return (If(tp, "") & "").Replace(" ", "").Replace(":", "").ToUpperInvariant()
    End Function

    ' ------------------------------------------------------------------------
    '  TrustEntry — single GUI row: thumbprint, file name, cert report. The
    '  store itself is given to ListStore via a parameter, so entries from
    '  any store can be represented in the same list type.
    ' ------------------------------------------------------------------------
    Friend Class TrustEntry
        ''' <summary>
        ''' The empty-string defaults keep unset rows from showing Nothing in the GUI.
        ''' </summary>
        Public Property Thumbprint As String = ""
        Public Property FileName   As String = ""
        Public Property Report     As CertReport = Nothing
    End Class

    ' ------------------------------------------------------------------------
    '  Public API: ListStore(store) — enumerates the store's certificates,
    '  inspects each .der and returns a list
    ' ------------------------------------------------------------------------
    Friend Function ListStore(ByVal store As String) As List(Of TrustEntry)
        Dim Result As New List(Of TrustEntry)()
        Try
            Dim CertsFolder As String = CertsDir(store)
            ' A missing folder means an empty store, not an error.
            If Not Directory.Exists(CertsFolder) Then Return Result

            For Each CertPath In Directory.GetFiles(CertsFolder, "*.der")
                Try
                    ' A file that fails inspection is skipped by the inner Catch, so one bad
                    ' certificate does not hide the rest. Any error outside the loop still returns
                    ' whatever was collected up to that point.
                    Dim Rep = CertInspector.Inspect(New CertInspectSpec() With {.CertPath = CertPath, .SourceKind = CertSourceKind.PublicCert, .ExpectedRole = CertExpectedRole.PeerCaAnchor})
                    Result.Add(New TrustEntry() With {
                        .Thumbprint = Rep.ThumbprintSha1,
                        .FileName   = Path.GetFileName(CertPath),
                        .Report     = Rep
                    })
                Catch
                End Try
            Next
        Catch
        End Try

        Return Result
    End Function

    ' ------------------------------------------------------------------------
    '  Public API: MoveByThumbprint(fromStore, toStore, thumbprint) — moves
    '  the first certificate whose thumbprint matches into the target store
    ' ------------------------------------------------------------------------
    Friend Function MoveByThumbprint(ByVal fromStore As String, ByVal toStore As String, ByVal thumbprint As String) As Boolean
        Try
            Dim FromDir As String = CertsDir(fromStore)
            Dim ToDir   As String = CertsDir(toStore)
            If Not Directory.Exists(FromDir) Then Return False
            ' The target folder is created up front, so a first move into a new store works.
            Directory.CreateDirectory(ToDir)

            Dim TargetTp As String = NormTp(thumbprint)
            ' A blank or separator-only thumbprint would otherwise match nothing, so it is
            ' rejected early.
            If TargetTp = "" Then Return False

            For Each CertPath In Directory.GetFiles(FromDir, "*.der")
                Dim Rep As CertReport
                Try
                    Rep = CertInspector.Inspect(New CertInspectSpec() With {.CertPath = CertPath, .SourceKind = CertSourceKind.PublicCert})
                Catch
                    Continue For
                End Try

                ' Both sides are normalized, so "AB:CD" matches "abcd".
                If NormTp(Rep.ThumbprintSha1) <> TargetTp Then Continue For

                Dim DestPath As String = Path.Combine(ToDir, Path.GetFileName(CertPath))
                ' A same-named file already in the target store is overwritten, because File.Move
                ' fails if the destination exists.
                If File.Exists(DestPath) Then File.Delete(DestPath)
                File.Move(CertPath, DestPath)
                ' Only the first match is moved, and any later duplicates stay in the source
                ' store.
                Return True
            Next

            Return False
        Catch
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------
    '  Public API: OwnCertDer() — returns the DER content + name of the app's
    '  own certificate (from pki/own/certs/*.der); Nothing on error.
    ' ------------------------------------------------------------------------
    Friend Function OwnCertDer(ByRef fileName As String) As Byte()
        ' The default name is set before any early return, so callers see it even when Nothing is
        ' returned.
        fileName = "oas-opcua-client.der"
        Try
            Dim CertsFolder As String = CertsDir("own")
            If Not Directory.Exists(CertsFolder) Then Return Nothing

            Dim Files() As String = Directory.GetFiles(CertsFolder, "*.der")
            If Files.Length = 0 Then Return Nothing

            Dim MachineTag As String = Environment.MachineName.ToUpperInvariant()
            Dim PathPick As String = Nothing
            For Each f In Files
                ' Prefers a file whose name contains the machine name, compared without regard to
                ' case. With several matches, the first one that GetFiles returns wins.
                If Path.GetFileNameWithoutExtension(f).ToUpperInvariant().Contains(MachineTag) Then
                    PathPick = f
                    Exit For
                End If
            Next
            If PathPick Is Nothing Then
                Dim NewestUtc As Date = Date.MinValue
                For Each f In Files
                    Dim mt As Date = File.GetLastWriteTimeUtc(f)
                    ' Falls back to the file written most recently. Because the test is strictly
                    ' greater, the earlier file is kept when timestamps are equal.
                    If mt > NewestUtc Then NewestUtc = mt : PathPick = f
                Next
            End If
            If PathPick Is Nothing Then Return Nothing

            fileName = Path.GetFileName(PathPick)
            Return File.ReadAllBytes(PathPick)
        Catch
            Return Nothing
        End Try
    End Function

End Module
