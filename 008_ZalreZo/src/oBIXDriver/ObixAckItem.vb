' Holds one acknowledgement request as a read-only value. The constructor stores its five
' arguments in private fields, and each field is exposed only through a read-only property, so an
' item cannot change after it is built.
Namespace oBIXDriver

    ''' <summary>
    ''' One queued ack/silence write: the alarm id, its key, the alarm record, and the
    ''' user and source that requested it.
    ''' </summary>
    Friend NotInheritable Class ObixAckItem
        Private _AlarmId As String
        Private _Key As String
        Private _Record As ObixAlarmRecord
        Private _User As String
        Private _Source As String

        ''' <summary>
        ''' Arguments are stored as given, with no null or empty checks, so a property returns
        ''' Nothing exactly when its argument was Nothing.
        ''' </summary>
        Friend Sub New(ByVal alarmId As String, ByVal key As String, ByVal [record] As ObixAlarmRecord, ByVal user As String, ByVal source As String)
            _AlarmId = alarmId
            _Key = key
            _Record = [record]
            _User = user
            _Source = source
        End Sub

        Public ReadOnly Property AlarmId As String
            Get
                Return _AlarmId
            End Get
        End Property
        Public ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property
        Public ReadOnly Property Record As ObixAlarmRecord
            Get
                Return _Record
            End Get
        End Property
        Public ReadOnly Property User As String
            Get
                Return _User
            End Get
        End Property
        Public ReadOnly Property Source As String
            Get
                Return _Source
            End Get
        End Property
    End Class

End Namespace
