' Stand-in for the PriraTo threading library, which is not available here: the background
' worker, queue processing and file lock classes with only the members this library calls.
Imports System.ComponentModel
Imports System.IO

Namespace PriraTo.Threading

    ''' <summary>
    ''' A BackgroundWorker whose subclasses put their work in Work, with progress counted
    ''' against TotalWork.
    ''' </summary>
    Public MustInherit Class BackgroundWorkerWithCancellationWait
        Inherits BackgroundWorker

        Private _WorkDone As Integer

        Public Property TotalWork As Integer

        Protected MustOverride Sub Work(ByVal e As DoWorkEventArgs)

        Protected Overrides Sub OnDoWork(ByVal e As DoWorkEventArgs)
            Work(e)
        End Sub

        Public Sub ResetProgress()
            _WorkDone = 0
        End Sub

        ''' <summary>
        ''' Reports the share of TotalWork done so far as a percentage.
        ''' </summary>
        Public Sub IncrementProgress(ByVal UserState As Object)
            Dim Done As Integer = System.Threading.Interlocked.Increment(_WorkDone)
            If TotalWork > 0 Then ReportProgress(Done * 100 \ TotalWork, UserState)
        End Sub
    End Class

    Public MustInherit Class QueueProcessingWorker
        Inherits BackgroundWorkerWithCancellationWait

        Public MustOverride ReadOnly Property Id As String
    End Class

    ''' <summary>
    ''' Starts the workers that GetNextOperation hands out, up to ConcurrencyLimit at a time, and
    ''' commences again whenever one of them ends.
    ''' </summary>
    Public MustInherit Class QueueProcessingManager
        Private ReadOnly Running As New Dictionary(Of String, QueueProcessingWorker)

        Public Property Enabled As Boolean
        Public Property ConcurrencyLimit As Integer

        Protected MustOverride Function GetNextOperation() As QueueProcessingWorker

        Public Sub CommenceOperations()
            SyncLock Running
                While Enabled AndAlso Running.Count < ConcurrencyLimit
                    Dim Worker As QueueProcessingWorker = GetNextOperation()
                    If Worker Is Nothing Then Exit While
                    Running(Worker.Id) = Worker
                    AddHandler Worker.RunWorkerCompleted, AddressOf OnWorkerCompleted
                    Worker.RunWorkerAsync()
                End While
            End SyncLock
        End Sub

        Private Sub OnWorkerCompleted(ByVal Sender As Object, ByVal e As RunWorkerCompletedEventArgs)
            Dim Worker As QueueProcessingWorker = CType(Sender, QueueProcessingWorker)
            RemoveHandler Worker.RunWorkerCompleted, AddressOf OnWorkerCompleted
            SyncLock Running
                Running.Remove(Worker.Id)
            End SyncLock
            CommenceOperations()
        End Sub

        Public Function IsProcessingOperation(ByVal Id As String) As Boolean
            SyncLock Running
                Return Running.ContainsKey(Id)
            End SyncLock
        End Function

        Public Function GetOperationsInProgressWhichDoNotSupportCancellation() As Dictionary(Of String, QueueProcessingWorker)
            SyncLock Running
                Return Running.Where(Function(Entry) Not Entry.Value.WorkerSupportsCancellation).ToDictionary(Function(Entry) Entry.Key, Function(Entry) Entry.Value)
            End SyncLock
        End Function
    End Class

    Public Enum AcquisitionMode
        Exclusive
        [Shared]
    End Enum

    ''' <summary>
    ''' Holds an exclusive or shared lock on a lock file until disposed, waiting up to Timeout
    ''' milliseconds (-1: no limit) while another holder has it.
    ''' </summary>
    Public Class FileLockAcquirer
        Implements IDisposable

        Private _Stream As FileStream

        Public Sub New(ByVal LockFile As FileInfo, ByVal Mode As AcquisitionMode, ByVal Timeout As Integer)
            Dim Waited As New Stopwatch
            Waited.Start()
            Do
                Try
                    If Mode = AcquisitionMode.Exclusive Then
                        _Stream = New FileStream(LockFile.FullName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                    Else
                        _Stream = New FileStream(LockFile.FullName, FileMode.OpenOrCreate, FileAccess.Read, FileShare.Read)
                    End If
                    Exit Do
                Catch ex As IOException When TypeOf ex IsNot DirectoryNotFoundException
                    If Timeout <> -1 AndAlso Waited.ElapsedMilliseconds >= Timeout Then Throw New TimeoutException("Lock not acquired: " & LockFile.FullName, ex)
                    System.Threading.Thread.Sleep(10)
                End Try
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Stream.Dispose()
        End Sub
    End Class

End Namespace
