''' <summary>
''' Pairs a tag name with an integer order number; the constructor sets both, and the read-write
''' properties can change them later.
''' </summary>
Public Class ClassDBFieldTag_45
    Private m_Tag As String
    Private m_Order As Integer
    Public Property Tag() As String

        Get

            Return m_Tag

        End Get

        Set(ByVal value As String)

            m_Tag = value

        End Set

    End Property
    Public Property Order() As Integer

        Get

            Return m_Order

        End Get

        Set(ByVal value As Integer)

            m_Order = value

        End Set

    End Property
    ''' <summary>
    ''' Both values are stored exactly as given, with no check for empty names, negative numbers or
    ''' duplicate order numbers.
    ''' </summary>
    Public Sub New(ByVal TagName As String, ByVal OrderNumber As Integer)

        MyBase.New

        m_Tag = TagName
        m_Order = OrderNumber

    End Sub

End Class
