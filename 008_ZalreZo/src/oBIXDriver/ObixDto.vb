Namespace oBIXDriver

    ''' One contained object parsed off a listing response — an element of some
    ''' parent's <c>contract</c> list of references (see
    ''' <see cref="ObixBrowseChildren"/>). Name is the href leaf; OtherServer
    ''' marks an href on another server.
    Friend NotInheritable Class ObixBrowseItem

        Public Property Name As String = ""
        Public Property Href As String = ""
        Public Property OtherServer As Boolean
        Public Property DisplayName As String = ""
        Public Property Display As String = ""
        Public Property Element As String = ""
        ''' <summary>
        ''' Brackets are needed because Is is a Visual Basic keyword. It starts as the shared empty
        ''' array, so it can be enumerated without a Nothing check.
        ''' </summary>
        Public Property [Is] As IReadOnlyList(Of String) = Array.Empty(Of String)()
        Public Property Kind As String = ""
        Public Property ValueChild As String = ""
        Public Property Unit As String = ""
        Public Property Writable As Boolean
        ''' <summary>
        ''' Err starts empty, whereas the Failure properties of the result classes start as Nothing.
        ''' </summary>
        Public Property Err As String = ""

    End Class

    ''' The immediate children of an object — one listing level. A Failure means
    ''' the fetch failed or the object couldn't be parsed; Object is the listed
    ''' object whose <c>contract</c> the children came from.
    Friend NotInheritable Class ObixBrowseChildren

        ''' <summary>
        ''' Unlike the other strings, Failure has no initializer and stays Nothing until set. Object
        ''' likewise stays Nothing until set.
        ''' </summary>
        Public Property Failure As String
        Public Property [Object] As ObixBrowseItem
        Public Property Children As IReadOnlyList(Of ObixBrowseItem) = Array.Empty(Of ObixBrowseItem)()
        Public Property Total As Integer
        Public Property Cut As Boolean
        ''' <summary>
        ''' Here OtherServer is a count, not the per-item flag on ObixBrowseItem.
        ''' </summary>
        Public Property OtherServer As Integer

    End Class

    ''' One leaf point gathered by a points walk. Item is the leaf; Path is the
    ''' dot path of its branch from the walked root; Level is how many branches deep.
    Friend NotInheritable Class ObixBrowsePoint

        Public Property Item As ObixBrowseItem
        Public Property Path As String = ""
        Public Property Level As Integer

    End Class

    ''' The leaf points found under an object — the combination of the browse
    ''' walks. Depth caps how far below the walked root; Level counts branches
    ''' walked (objects listed); Read is the leaves resolved for values; Failed
    ''' leaves the server couldn't resolve (FirstFailure the first
    ''' cause); Cut is "Depth"/"Level" when truncated; Unread leaf points not
    ''' resolved; Unlisted branches not listed (Deeper: truncated at the Depth
    ''' cap vs walked when the Level cap ran out; StoppedAt: the endpoints);
    ''' Repeated loop back-edges skipped; OtherServer the off-server branches
    ''' skipped. Batch: batch-resolved vs walked per branch;
    ''' BatchRefused: the server can't do batch reads (walked instead).
    Friend NotInheritable Class ObixBrowsePoints

        Public Property Failure As String
        Public Property [Object] As ObixBrowseItem
        Public Property Points As IReadOnlyList(Of ObixBrowsePoint) = Array.Empty(Of ObixBrowsePoint)()
        Public Property Depth As Integer
        Public Property Level As Integer
        Public Property Read As Integer
        Public Property Failed As Integer
        ''' <summary>
        ''' FirstFailure starts empty rather than Nothing, so it cannot be tested the same way as
        ''' Failure.
        ''' </summary>
        Public Property FirstFailure As String = ""
        ''' <summary>
        ''' Cut is a string here, not the Boolean of ObixBrowseChildren. Empty means no truncation.
        ''' </summary>
        Public Property Cut As String = ""
        Public Property Unread As Integer
        Public Property Unlisted As Integer
        Public Property Deeper As Integer
        Public Property StoppedAt As IReadOnlyList(Of String) = Array.Empty(Of String)()
        Public Property Repeated As Integer
        Public Property OtherServer As Integer
        Public Property Batch As Boolean
        Public Property BatchRefused As Boolean

    End Class

    ''' One leaf resolved for current value. Given is the path/uri as asked;
    ''' Item the resolved leaf (null when unresolved); Relative its path relative
    ''' to nearest containing point (dot-joined); Failure carries the reason
    ''' when unresolved.
    Friend NotInheritable Class ObixPointRead

        Public Property Given As String = ""
        ''' <summary>
        ''' Item has no initializer and stays Nothing when the leaf is unresolved.
        ''' </summary>
        Public Property Item As ObixBrowseItem
        Public Property Relative As String = ""
        ''' <summary>
        ''' Failure stays Nothing unless set, while Relative starts empty.
        ''' </summary>
        Public Property Failure As String

    End Class

    ''' The current values of leaf points — one per given path/uri, each through
    ''' the containing-point rule. A Failure means the given points couldn't
    ''' be read at all. BatchRefused: the server can't do batch reads (singles used).
    Friend NotInheritable Class ObixPointReads

        Public Property Failure As String
        Public Property Points As IReadOnlyList(Of ObixPointRead) = Array.Empty(Of ObixPointRead)()
        Public Property BatchRefused As Boolean

    End Class

End Namespace
