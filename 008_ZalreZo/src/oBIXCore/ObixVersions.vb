' Maps oBIX version values to their namespace URIs and their "1.x" text, and maps back from a
' namespace. It also works out which version a lobby document declares. The reverse lookups return
' Nothing when they find no match, and the forward lookups throw.
Namespace oBIXCore
Public Module ObixVersions

    Public Const Namespace11 As String = "http://docs.oasis-open.org/obix/ns/201506/schema/obix"

    Public Const Namespace11Schema As String = "http://docs.oasis-open.org/obix/ns/201506"

    Public Const Namespace10 As String = "http://obix.org/ns/schema/1.0"

    Public Function NamespaceOf(version As ObixVersion) As String
        Select Case version
            Case ObixVersion.V1_1 : Return Namespace11
            Case ObixVersion.V1_0 : Return Namespace10
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(version), version, "not an oBIX version")
        End Select
    End Function

    Public Function FromNamespace(ns As String) As ObixVersion?
        Select Case ns
            ' Both the 1.1 schema namespace and its shorter base URI resolve to V1_1.
            Case Namespace11, Namespace11Schema : Return ObixVersion.V1_1
            Case Namespace10 : Return ObixVersion.V1_0
            ' An unknown namespace yields Nothing rather than throwing as NamespaceOf does, so
            ' callers can probe arbitrary namespaces.
            Case Else : Return Nothing
        End Select
    End Function

    Public Function ToText(version As ObixVersion) As String
        Select Case version
            Case ObixVersion.V1_1 : Return "1.1"
            Case ObixVersion.V1_0 : Return "1.0"
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(version), version, "not an oBIX version")
        End Select
    End Function

    Public Function FromLobby(lobby As ObixDocument) As ObixVersion?
        ArgumentNullException.ThrowIfNull(lobby, NameOf(lobby))
        If Not ObixContracts.Implements(lobby.Root, "obix:Lobby") Then Return Nothing
        ' Any JSON-encoded lobby is reported as V1_1 whatever lobby.Version holds.
        If lobby.Encoding = ObixEncoding.Json Then Return ObixVersion.V1_1
        Return lobby.Version
    End Function

End Module
End Namespace
