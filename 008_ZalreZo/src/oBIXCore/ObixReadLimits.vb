Imports System.IO

Namespace oBIXCore

    ''' <summary>
    ''' The bounds a codec keeps while it reads a document: how deep objects may nest and how many
    ''' bytes the document may have. A document past either is refused with an
    ''' <see cref="ObixFormatException"/> (<see cref="ObixFormatError.Depth"/> or
    ''' <see cref="ObixFormatError.TooLarge"/>), so a peer can't make the reader hold more than this.
    ''' </summary>
    ''' <remarks>Immutable, so the shared <see cref="[Default]"/> can be handed to every reader.</remarks>
    Public NotInheritable Class ObixReadLimits

        ''' <summary>The limits used where a caller gives none: 64 levels and 16 MiB.</summary>
        Public Shared ReadOnly [Default] As New ObixReadLimits(64, 16L * 1024 * 1024)

        ''' <param name="maxDepth">the deepest nesting of objects allowed, the root counting as 1.</param>
        ''' <param name="maxBytes">the most bytes the encoded document may have.</param>
        Public Sub New(maxDepth As Integer, maxBytes As Long)
            If maxDepth < 1 Then Throw New ArgumentOutOfRangeException(NameOf(maxDepth), maxDepth, "at least one level")
            If maxBytes < 0 Then Throw New ArgumentOutOfRangeException(NameOf(maxBytes), maxBytes, "not negative")
            Me.MaxDepth = maxDepth
            Me.MaxBytes = maxBytes
        End Sub

        ''' <summary>The deepest nesting of objects allowed; the root is at depth 1.</summary>
        Public ReadOnly Property MaxDepth As Integer

        ''' <summary>The most bytes a document may have.</summary>
        Public ReadOnly Property MaxBytes As Long

        ''' <summary>The error for a document nested deeper than <see cref="MaxDepth"/>.</summary>
        Public Function TooDeep() As ObixFormatException
            Return New ObixFormatException(ObixFormatError.Depth,
                String.Format("The document nests objects deeper than {0} levels.", MaxDepth))
        End Function

        ''' <summary>The error for a document over <see cref="MaxBytes"/>.</summary>
        Public Function TooLarge() As ObixFormatException
            Return New ObixFormatException(ObixFormatError.TooLarge,
                String.Format("The document is over the limit of {0} bytes.", MaxBytes))
        End Function

        ''' <summary>Refuses a declared length over the limit; an unknown length passes.</summary>
        Public Sub CheckLength(length As Long?)
            If length.HasValue AndAlso length.Value > MaxBytes Then Throw TooLarge()
        End Sub

        ''' <summary>Refuses a text whose UTF-8 form is over the limit.</summary>
        Public Sub CheckText(text As String)
            ArgumentNullException.ThrowIfNull(text, NameOf(text))
            ' A UTF-8 character has at most 3 bytes per UTF-16 unit, so short texts need no count.
            If 3L * text.Length <= MaxBytes Then Return
            If System.Text.Encoding.UTF8.GetByteCount(text) > MaxBytes Then Throw TooLarge()
        End Sub

        ''' <summary>A read-only view of <paramref name="body"/> that throws <see cref="TooLarge"/> as
        ''' soon as more than <see cref="MaxBytes"/> bytes were read through it.</summary>
        Public Function Guard(body As Stream) As Stream
            ArgumentNullException.ThrowIfNull(body, NameOf(body))
            Return New GuardedStream(body, Me)
        End Function

        ''' <summary>Counts the bytes read from the inner stream; leaves the inner stream open.</summary>
        Private NotInheritable Class GuardedStream
            Inherits Stream

            Private ReadOnly m_Inner As Stream
            Private ReadOnly m_Limits As ObixReadLimits
            Private m_Read As Long

            Public Sub New(inner As Stream, limits As ObixReadLimits)
                m_Inner = inner
                m_Limits = limits
            End Sub

            Private Function Counted(count As Integer) As Integer
                m_Read += count
                If m_Read > m_Limits.MaxBytes Then Throw m_Limits.TooLarge()
                Return count
            End Function

            Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
                Return Counted(m_Inner.Read(buffer, offset, count))
            End Function

            Public Overrides Async Function ReadAsync(buffer() As Byte, offset As Integer, count As Integer,
                                                      cancellationToken As Threading.CancellationToken) As Task(Of Integer)
                Return Counted(Await m_Inner.ReadAsync(buffer, offset, count, cancellationToken).ConfigureAwait(False))
            End Function

            Public Overrides ReadOnly Property CanRead As Boolean
                Get
                    Return m_Inner.CanRead
                End Get
            End Property

            Public Overrides ReadOnly Property CanSeek As Boolean
                Get
                    Return False
                End Get
            End Property

            Public Overrides ReadOnly Property CanWrite As Boolean
                Get
                    Return False
                End Get
            End Property

            Public Overrides ReadOnly Property Length As Long
                Get
                    Throw New NotSupportedException()
                End Get
            End Property

            Public Overrides Property Position As Long
                Get
                    Return m_Read
                End Get
                Set(value As Long)
                    Throw New NotSupportedException()
                End Set
            End Property

            Public Overrides Sub Flush()
            End Sub

            Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
                Throw New NotSupportedException()
            End Function

            Public Overrides Sub SetLength(value As Long)
                Throw New NotSupportedException()
            End Sub

            Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
                Throw New NotSupportedException()
            End Sub

        End Class

    End Class

End Namespace
