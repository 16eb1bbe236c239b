Imports ZalreZo.oBIXCore

Namespace oBIXDriver
    Friend Module ObixReplies
        ''' <summary>States what a failed reply held, the server's words if it gave any, or else a network statement.</summary>
        Friend Function Describe(reply As ObixResponse) As String
            If Not String.IsNullOrEmpty(reply.Message) Then Return reply.Message
            Return ObixHttpSession.FailureName(reply.Failure)
        End Function

        ''' <summary>Returns the key of an address for comparing addresses, what identifies an object inside its server.</summary>
        Friend Function KeyOf(uri As Uri) As String
            ' Scheme, host and port are dropped and trailing slashes trimmed, so "/obix/a/" and
            ' "/obix/a" give the same key. The query stays part of the key.
            Return uri.PathAndQuery.TrimEnd("/"c)
        End Function

        ''' <summary>Finds the base of a reply's document, its href if it states one, else the address it was read from.</summary>
        Friend Function BaseOf(reply As ObixResponse) As Uri
            Dim root As ObixObject = reply.Document.Root
            If String.IsNullOrEmpty(root.Href) Then Return reply.Uri
            ' A root href that does not resolve falls back to the address the reply was read from.
            Return If(ObixHrefs.Resolve(reply.Uri, root.Href), reply.Uri)
        End Function
    End Module
End Namespace
