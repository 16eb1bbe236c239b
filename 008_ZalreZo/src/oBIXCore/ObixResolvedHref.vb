Namespace oBIXCore

    '''<summary>The result of resolving a reference against the caller's current object.</summary>
    Public NotInheritable Class ObixResolvedHref

        '''<summary>Creates a resolved reference from its target and resolved URI.</summary>
        Public Sub New(target As ObixObject, uri As Uri)
            ' The values are stored as given; the constructor accepts Nothing for either.
            _Target = target
            _Uri = uri
        End Sub

        '''<summary>The object the reference resolves to.</summary>
        Public ReadOnly Property Target As ObixObject

        '''<summary>The resolved URI of the target.</summary>
        Public ReadOnly Property Uri As Uri

    End Class

End Namespace
