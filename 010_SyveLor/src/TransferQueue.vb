' Holds one transfer queue's name, number, capacity, expected wait, current count and a status
' whose stored values 0, 1 and 2 mean Ready, Queuing and NotAvailable.
Namespace SyveLor

    Public Class TransferQueue
        Public Enum TransferQueueStatus
            Ready = 0
            Queuing = 1
            NotAvailable = 2
        End Enum

        Public Property Name As String
        Public Property Number As String
        Public Property MaxInQueue As Integer
        Public Property ExpectedWait As Integer
        Public Property CurrentQueueCount As Integer
        Public Property Status As TransferQueueStatus
    End Class

End Namespace
