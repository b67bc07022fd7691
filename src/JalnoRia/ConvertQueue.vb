' Runs conversion jobs one at a time on a single background thread and reports each job's start
' and finish back through the UI dispatcher. Add stamps each job with the current cancellation
' token before queuing it. CancelAll cancels every job already queued or running, then swaps in a
' fresh source so jobs added later are unaffected. The worker fills in each job's Result and posts
' Finished for every job it takes, but posts Started only for jobs that reach Conversion.Run.
' Shutdown cancels, closes the queue and waits briefly for the worker.
Imports System.Collections.Concurrent
Imports System.Windows.Threading

Friend NotInheritable Class Job
    Public Source As String
    Public Keep As KeepOptions
    Public Mode As SaveMode
    Public FromWatch As Boolean
    Public Token As Threading.CancellationToken
    Public Entry As HistoryEntry
    Public Result As Outcome
    Public Quiet As Boolean
End Class

Friend NotInheritable Class ConvertQueue
    Private ReadOnly jobs As New BlockingCollection(Of Job)()
    Private ReadOnly ui As Dispatcher
    Private ReadOnly gate As New Object()
    ''' <summary>
    ''' Replaced on every CancelAll, so it is read and swapped only under gate.
    ''' </summary>
    Private cancelSource As New Threading.CancellationTokenSource()
    Private ReadOnly worker As Threading.Thread

    Public Event Started(job As Job)
    Public Event Finished(job As Job)

    Public Sub New(dispatcher As Dispatcher)
        ui = dispatcher
        worker = New Threading.Thread(AddressOf Work) With {
            .IsBackground = True,
            .Name = "JALNORIA Conversion Worker"
        }
        worker.Start()
    End Sub

    Public Sub Add(j As Job)
        SyncLock gate
            ' Taking the token under the same lock means a job never receives a token from a
            ' source that is being replaced.
            j.Token = cancelSource.Token
        End SyncLock
        jobs.Add(j)
    End Sub

    Public Sub CancelAll()
        SyncLock gate
            cancelSource.Cancel()
            cancelSource = New Threading.CancellationTokenSource()
        End SyncLock
    End Sub

    Public Sub Shutdown()
        CancelAll()
        jobs.CompleteAdding()
        ' The wait is capped at 5000 ms; because the worker is a background thread, the process
        ' can still exit if a conversion outlasts the wait.
        worker.Join(5000)
    End Sub

    Private Sub Work()
        ' Blocks while the queue is empty and ends only after CompleteAdding has been called and
        ' every queued job has been taken.
        For Each j In jobs.GetConsumingEnumerable()
            If j.Token.IsCancellationRequested Then
                j.Result = New Outcome() With {.Canceled = True, .Message = New Msg("msg_canceled")}
            ElseIf j.FromWatch AndAlso Conversion.IsAlreadyCleaned(j.Source, j.Token) Then
                j.Quiet = True
                j.Result = New Outcome() With {.Skipped = True, .Message = New Msg("skip_already")}
            Else
                Post(AddressOf OnStarted, j)
                j.Result = Conversion.Run(j.Source, j.Keep, j.Mode, j.Token)
            End If
            Post(AddressOf OnFinished, j)
        Next
    End Sub

    Private Sub Post(handler As Action(Of Job), j As Job)
        ' BeginInvoke returns at once, so the worker never waits on UI handlers; the events are
        ' raised on the dispatcher thread in posting order.
        ui.BeginInvoke(handler, j)
    End Sub

    Private Sub OnStarted(j As Job)
        RaiseEvent Started(j)
    End Sub

    Private Sub OnFinished(j As Job)
        RaiseEvent Finished(j)
    End Sub
End Class
