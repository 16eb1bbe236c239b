' Holds an object addressed for a write, together with the root of the document it came from and
' that document's base URI, and looks up a named op among the object's children.
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    '------------------------------------------------------------------
    Friend NotInheritable Class ObixWriteTarget

        Friend Sub New(addressed As ObixObject, documentRoot As ObixObject, baseUri As Uri)
            Me.Addressed = addressed
            Me.DocumentRoot = documentRoot
            Me.BaseUri = baseUri
        End Sub

        'The op of that name among the addressed object's children.
        Friend Function FindOp(name As String) As ObixObject
            ' An empty name matches nothing. The comparison is ordinal, so case must match
            ' exactly, and the first op found wins.
            If String.IsNullOrEmpty(name) Then Return Nothing
            For Each child In Addressed.Children
                If child.Kind = ObixKind.Op AndAlso String.Equals(child.Name, name, StringComparison.Ordinal) Then Return child
            Next
            Return Nothing
        End Function

        Public ReadOnly Addressed As ObixObject
        Public ReadOnly DocumentRoot As ObixObject
        Public ReadOnly BaseUri As Uri

    End Class

End Namespace
