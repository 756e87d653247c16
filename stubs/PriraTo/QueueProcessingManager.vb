' Stand-in for the maker's utility library (PriraTo.Threading): polls for operations and runs them, up to ConcurrencyLimit at once.
Imports System.Threading

Namespace PriraTo.Threading

  Public MustInherit Class QueueProcessingManager

    Private Shared ReadOnly PollInterval As TimeSpan = TimeSpan.FromSeconds(2)

    Private Shared ReadOnly ChoosingLock As New Object
    Private ReadOnly RunningWorkers As New List(Of QueueProcessingWorker)
    Private ReadOnly StopRequested As New ManualResetEvent(False)
    Private PollingThread As Thread

    Public Property ConcurrencyLimit As Integer = 1

    ''' <summary>
    ''' The next operation to run, or Nothing when none is waiting.
    ''' </summary>
    Protected MustOverride Function GetNextOperation() As QueueProcessingWorker

    Public Sub StartProcessing(ProcessImmediately As Boolean)
      StopRequested.Reset()
      PollingThread = New Thread(Sub() Poll(ProcessImmediately)) With {.IsBackground = True}
      PollingThread.Start()
    End Sub

    Private Sub Poll(ProcessImmediately As Boolean)
      If Not ProcessImmediately AndAlso StopRequested.WaitOne(PollInterval) Then Return
      Do
        Dim FreeSlots As Integer
        SyncLock RunningWorkers
          RunningWorkers.RemoveAll(Function(Worker) Not Worker.IsBusy)
          FreeSlots = ConcurrencyLimit - RunningWorkers.Count
        End SyncLock
        For Slot As Integer = 1 To FreeSlots
          ' Chosen and started under one lock shared by all managers, so another manager asking
          ' what runs never falls between the two. GetNextOperation may ask other managers what
          ' they run, so it is asked outside this manager's own lock.
          SyncLock ChoosingLock
            Dim Operation As QueueProcessingWorker = GetNextOperation()
            If Operation Is Nothing Then Exit For
            SyncLock RunningWorkers
              RunningWorkers.Add(Operation)
              Operation.Start()
            End SyncLock
          End SyncLock
        Next
      Loop Until StopRequested.WaitOne(PollInterval)
    End Sub

    Public Function OperationIsBeingProcessed(Operation As QueueProcessingWorker) As Boolean
      SyncLock RunningWorkers
        Return RunningWorkers.Exists(Function(Worker) Worker.IsBusy AndAlso Worker.Id = Operation.Id)
      End SyncLock
    End Function

    ''' <summary>
    ''' Ends polling, then cancels the running operations and waits for them.
    ''' </summary>
    Public Sub StopProcessing()
      StopRequested.Set()
      If PollingThread IsNot Nothing Then PollingThread.Join()
      Dim Running As QueueProcessingWorker()
      SyncLock RunningWorkers
        Running = RunningWorkers.ToArray()
      End SyncLock
      For Each Worker As QueueProcessingWorker In Running
        Worker.CancelAndWait()
      Next
    End Sub

  End Class

End Namespace
