''' <summary>
''' Describes one trace pen: a tag path, which is also the text returned by ToString (for example
''' when the pen appears in a list), a gain defaulting to 1 and an offset defaulting to 0, a history
''' tag, and a statistical reduction choice that defaults to Avg. The setters store values as given,
''' with no validation or change events. The constructor fills only the tag path, so the history tag
''' starts as an empty string.
''' </summary>
Friend Class Pen
    Private m_TagPath As String = ""
    Friend Property TagPath As String
        Get
            Return m_TagPath
        End Get
        Set(value As String)
            m_TagPath = value
        End Set
    End Property

    Private m_Gain As Double = 1
    Friend Property Gain As Double
        Get
            Return m_Gain
        End Get
        Set(value As Double)
            m_Gain = value
        End Set
    End Property

    Private m_Offset As Double = 0
    Friend Property Offset As Double
        Get
            Return m_Offset
        End Get
        Set(value As Double)
            m_Offset = value
        End Set
    End Property

    Private m_HistoryTag As String = ""
    Friend Property HistoryTag As String
        Get
            Return m_HistoryTag
        End Get
        Set(value As String)
            m_HistoryTag = value
        End Set
    End Property

    Enum TypeOfStatProcessTypes
        Avg
        Max
        Min
        LastSample
    End Enum
    Private m_HistoryStatProcessing As TypeOfStatProcessTypes = TypeOfStatProcessTypes.Avg
    Friend Property HistoryStatProcessing As TypeOfStatProcessTypes
        Get
            Return m_HistoryStatProcessing
        End Get
        Set(value As TypeOfStatProcessTypes)
            m_HistoryStatProcessing = value
        End Set
    End Property

    Sub New(TagPath As String)
        Me.m_TagPath = TagPath
    End Sub

    Public Overrides Function ToString() As String
        Return m_TagPath
    End Function

End Class
