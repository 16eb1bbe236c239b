Namespace oBIXDriver

    ' The gate through which the client and the connection reach the
    ' engine's log facilities.  * They are handed the log's destinations as
    ' bound actions.  * The tracing switch is consulted through a bound
    ' function, so it is read fresh with every call.
    Friend NotInheritable Class ObixSessionLog

        ' Friend Shared Read-only Fields ****************************************

        Friend Shared ReadOnly Engine As New ObixSessionLog(Function() OASLogs.m_LogTransactionsoBIX, AddressOf OASLogs.LogTransaction, AddressOf OASLogs.LogError)

        ' Friend Constructors ***************************************************

        Friend Sub New(transactionsOn As Func(Of Boolean), transaction As Action(Of String), errorLog As Action(Of String))

            ' The delegates are stored unchecked. A Nothing here fails only when the member using
            ' it is first called.
            m_TransactionsOn = transactionsOn
            m_Transaction = transaction
            m_Error = errorLog

        End Sub

        ' Friend Properties *****************************************************

        ' True when tracing of the exchanges is switched on.
        Friend ReadOnly Property TransactionsOn As Boolean
            Get
                ' Invoked on each read, so a change of the engine's switch takes effect without
                ' rebuilding this object.
                Return m_TransactionsOn.Invoke()
            End Get
        End Property ' ReadOnly Property TransactionsOn As Boolean

        ' Friend Subroutines ****************************************************

        Friend Sub Transaction(text As String)

            ' The text is built by the caller before the switch is tested. Check TransactionsOn
            ' first where building it is costly.
            If m_TransactionsOn.Invoke() Then m_Transaction.Invoke(text)

        End Sub 'Transaction

        Friend Sub [Error](text As String)

            ' Errors are passed on whatever the tracing switch says.
            m_Error.Invoke(text)

        End Sub 'Error

        ' Fields ************************************************************************************************************************

        Private ReadOnly m_TransactionsOn As Func(Of Boolean)
        Private ReadOnly m_Transaction As Action(Of String)
        Private ReadOnly m_Error As Action(Of String)

    End Class

End Namespace
