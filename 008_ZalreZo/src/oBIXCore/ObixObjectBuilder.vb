Namespace oBIXCore

''' <summary>
''' The mutable builder for an <see cref="ObixObject"/>, which a reader fills step by step
''' before the immutable object is created.
''' Validation happens when <see cref="ObixObjectBuilder.Build" /> creates the object.
''' </summary>
''' <remarks>
''' The builder is mutable and should not be handed to consumers; the immutable
''' <see cref="ObixObject"/> is the result they get to see. The only creator of
''' <see cref="ObixObject"/> instances is its constructor, reached through
''' <code>Dim x As ObixObject = builder.Build()</code>
''' The builder avoids a constructor with a very long parameter list and keeps the assembly of
''' an object in one place.
''' </remarks>
Public NotInheritable Class ObixObjectBuilder
    ''' <summary>
    ''' Kind is the only value required up front; everything else may stay absent.
    ''' </summary>
    Public Sub New(kind As ObixKind)
        Me.Kind = kind
    End Sub

    Public Property Kind As ObixKind

    Public Property Name As String

    Public Property Href As String

    Public Property Rid As String

    ''' <summary>
    ''' The lists start empty so a reader or ToBuilder can add to them directly. Assigning Nothing
    ''' is allowed, and Build treats it as empty.
    ''' </summary>
    Public Property [Is] As List(Of String) = New List(Of String)()

    Public Property [Of] As List(Of String) = New List(Of String)()

    Public Property [In] As List(Of String) = New List(Of String)()

    Public Property [Out] As List(Of String) = New List(Of String)()

    Public Property Ts As List(Of String) = New List(Of String)()

    Public Property Val As String

    Public Property IsNull As Boolean

    Public Property Display As String

    Public Property DisplayName As String

    Public Property Icon As String

    Public Property Min As String

    Public Property Max As String

    Public Property Precision As Integer?

    Public Property Range As String

    Public Property Status As String

    Public Property Tz As String

    Public Property Unit As String

    Public Property Writable As Boolean?

    ''' <summary>
    ''' The children, in document order; an object without children carries none.
    ''' </summary>
    Public Property Children As List(Of ObixObject) = New List(Of ObixObject)()

    ''' <summary>
    ''' Constructs and returns a new immutable <see cref="ObixObject"/> from the builder's current state.
    ''' The lists are copied, so later changes to the builder do not affect the object.
    ''' </summary>
    Public Function Build() As ObixObject
        ' Each call validates the current state and copies it into a fresh object, so one builder
        ' may be edited and built again. It throws ArgumentException when a list holds a Nothing
        ' item or a Nothing child.
        Return New ObixObject(Me)
    End Function
End Class

''' <summary>
''' A parsed, immutable oBIX document as the client gets to see it: the root
''' <see cref="ObixObject"/> together with the document's version and encoding.
''' The root may itself contain further objects, such as list or feed objects.
''' </summary>
Public NotInheritable Class ObixDocument
    ''' <summary>
    ''' The document only holds these three values, and an unknown version is passed as Nothing.
    ''' </summary>
    Public Sub New(root As ObixObject, version AS Nullable(Of ObixVersion),  encoding AS ObixEncoding)
        Me.Root = root
        Me.Version = version
        Me.Encoding = encoding
    End Sub

    ''' <summary>
    ''' The root object of the document.
    ''' </summary>
    Public ReadOnly Property Root As ObixObject

    ''' <summary>
    ''' The oBIX version of the document; <c>Nothing</c> when not known.
    ''' </summary>
    Public ReadOnly Property Version AS Nullable(Of ObixVersion)

    ''' <summary>
    ''' The encoding the document was read in.
    ''' </summary>
    Public ReadOnly Property Encoding AS ObixEncoding
End Class

End Namespace
