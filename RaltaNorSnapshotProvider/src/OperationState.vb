''' <summary>
''' Created on the thread that calls CreateAsync, so the AsyncOperation captures that thread's
''' synchronization context. Post and PostOperationCompleted then run ReportProgress and
''' ReportComplete there, not on the worker thread.
''' </summary>
Friend Class OperationState

    ' Filled in by the worker and handed over in one piece through PostOperationCompleted.
    Public Cancelled As Boolean = False
    Public [Error] As Exception = Nothing
    Public ReadOnly Operation As AsyncOperation = Nothing
    Public Result As List(Of SnapshotObject) = Nothing

    Public Sub New()
        Me.Operation = AsyncOperationManager.CreateOperation(Guid.NewGuid())
    End Sub

End Class
