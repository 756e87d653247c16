' Stand-in for the maker's utility library (PriraTo.Threading): one queued operation, run on a BackgroundWorker.
Imports System.ComponentModel
Imports System.Threading

Namespace PriraTo.Threading

  Public MustInherit Class QueueProcessingWorker

    Private _BackgroundWorker As BackgroundWorker
    Private _Finished As ManualResetEvent

    ''' <summary>
    ''' Two workers with the same Id are the same operation.
    ''' </summary>
    Public MustOverride ReadOnly Property Id As String

    Protected MustOverride Sub Work(e As DoWorkEventArgs)

    ''' <summary>
    ''' True once the queue running this worker asks it to stop; False when no queue runs it.
    ''' </summary>
    Public ReadOnly Property CancellationPending As Boolean
      Get
        Return _BackgroundWorker IsNot Nothing AndAlso _BackgroundWorker.CancellationPending
      End Get
    End Property

    Friend ReadOnly Property IsBusy As Boolean
      Get
        Return _Finished IsNot Nothing AndAlso Not _Finished.WaitOne(0)
      End Get
    End Property

    Friend Sub Start()
      _Finished = New ManualResetEvent(False)
      _BackgroundWorker = New BackgroundWorker With {.WorkerSupportsCancellation = True}
      AddHandler _BackgroundWorker.DoWork, Sub(sender, e)
                                             Try
                                               Work(e)
                                             Finally
                                               _Finished.Set()
                                             End Try
                                           End Sub
      _BackgroundWorker.RunWorkerAsync()
    End Sub

    Friend Sub CancelAndWait()
      _BackgroundWorker.CancelAsync()
      _Finished.WaitOne()
    End Sub

  End Class

End Namespace
