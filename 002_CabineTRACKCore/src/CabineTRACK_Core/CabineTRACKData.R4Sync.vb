Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData

    ''' <summary>The kinds of transaction R4SyncManager copies to the legacy database.</summary>
    Friend Enum CIPTransactionTypeConstants As Integer
        CIP_A_Step
        CIP_B_Step
        CIPChamberTransition
        FlipperEvent
    End Enum

    Private Shared ReadOnly mInstance As New CabineTRACKData()

    ''' <summary>R4SyncManager's queue of transactions not yet handled.</summary>
    Private Shared ReadOnly mTransactions As New List(Of LookupCriteria)

    Public Shared ReadOnly Property SqlConnected As Boolean
        Get
            Return _isSqlConnected
        End Get
    End Property

    Public Shared ReadOnly Property OdbcConnected As Boolean
        Get
            Return _isOdbcConnected
        End Get
    End Property

    Public Shared Function GetInstance() As CabineTRACKData
        Return mInstance
    End Function

    Friend Function CountRecords() As Integer
        SyncLock mTransactions
            Return mTransactions.Count
        End SyncLock
    End Function

    ''' <summary>Takes the first transaction out of the queue; False when there is none.</summary>
    Friend Function LoadTransaction(ByRef transaction As LookupCriteria) As Boolean
        SyncLock mTransactions
            transaction = mTransactions.FirstOrDefault()
            mTransactions.Remove(transaction)
        End SyncLock
        Return transaction IsNot Nothing
    End Function

    ''' <summary>Puts a transaction back into the queue until it has been handled (its _lastActivityAt is set).</summary>
    Friend Function InsertTransaction(ByVal transaction As LookupCriteria) As Boolean
        If transaction._lastActivityAt = Date.MinValue Then
            SyncLock mTransactions
                mTransactions.Add(transaction)
            End SyncLock
        End If
        Return True
    End Function

    ''' <summary>The queued transaction is its own data: it loads, and it is to be copied.</summary>
    Friend Function TryLoadTransaction(ByVal transaction As LookupCriteria, ByRef copy As Boolean, ByRef message As String, ByRef skip As Boolean) As Boolean
        copy = True
        Return True
    End Function

End Class
End Namespace
