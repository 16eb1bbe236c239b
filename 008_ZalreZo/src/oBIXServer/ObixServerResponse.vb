Imports System.Text
Imports ZalreZo.oBIXCore

Namespace oBIXServer

''' <summary>One oBIX response, shared by the HTTP/1 and HTTP/2 carriers — it
'''   carries no protocol framing. Handlers set a typed root plus an ObixVersion
'''   and the negotiated ObixEncoding; the body is <i>lazy-encoded
'''   on first <see cref="Body"/> read</i>. The poll path detects a changed atomic
'''   by reference on Root and reuses Body for all subscribers.</summary>
Friend NotInheritable Class ObixServerResponse

    ''' <summary>HTTP status code.</summary>
    Friend ReadOnly Property Status As Integer

    ''' <summary>Response headers; the carrier writes them verbatim plus its own framing.</summary>
    Friend ReadOnly Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>MIME content type for Body, or Nothing when Body is empty.</summary>
    Friend Property ContentType As String

    ' Body setter stores raw bytes; the getter lazy-encodes Root into m_Body first.
    Private m_Body As Byte()
    ''' <summary>
    ''' Captured by SetRoot and read only when Encode runs.
    ''' </summary>
    Private m_Version As ObixVersion
    Private m_Encoding As ObixEncoding

    ''' <summary>The typed response root, or Nothing before SetRoot; the change-detection handle.</summary>
    Friend ReadOnly Property Root As ObixObject

    ''' <summary>Error body root.</summary>
    Friend Property Err As ObixObject

    ''' <summary>Walk counters of a built History-poll response, else Nothing.</summary>
    Friend Property PollCounters As ObixServerWatchCounters

    Friend Sub New(status As Integer)
        Me.Status = status
    End Sub

    ''' <summary>Sets the typed response root plus the version and encoding the
    '''   representation is produced in.</summary>
    Friend Sub SetRoot(obj As ObixObject, version As ObixVersion, encoding As ObixEncoding)
        ArgumentNullException.ThrowIfNull(obj, NameOf(obj))
        _Root = obj
        m_Version = version
        m_Encoding = encoding
        ' Drop any cached bytes so the next Body read encodes this root; otherwise bytes encoded
        ' or set earlier would still be returned.
        m_Body = Nothing
    End Sub

    ''' <summary>Produce Body from Root once; later calls are no-ops.</summary>
    Friend Sub Encode()
        ' A non-Nothing buffer means the body was encoded already or set directly, so raw bytes
        ' from the Body setter win over Root until the next SetRoot.
        If m_Body IsNot Nothing Then Return
        If Me.Root Is Nothing Then
            ' With no root the empty array is cached as well, so this branch runs only once.
            m_Body = Array.Empty(Of Byte)()
            Return
        End If
        Using ms As New IO.MemoryStream()
            ObixCodecs.[For](m_Encoding).Encode(Me.Root, m_Version, ms)
            m_Body = ms.ToArray()
        End Using
    End Sub

    ''' <summary>Response body bytes. A lazy getter (intentionally side-effecting)
    '''   encodes Root on first read; the setter stores raw bytes.</summary>
    Friend Property Body As Byte()
        Get
            Encode()
            Return m_Body
        End Get
        Set(value As Byte())
            ' Nothing is stored as an empty array, so clearing the body leaves it empty instead of
            ' making the next read encode Root.
            m_Body = If(value, Array.Empty(Of Byte)())
        End Set
    End Property

End Class

End Namespace
