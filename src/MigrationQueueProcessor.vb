Imports PriraTo.Threading
Imports System.ComponentModel

''' <summary>
''' Supplies the base queue manager with its next worker. In-progress migrations are resumed
''' before new ones are taken from the queue.
''' </summary>
Public Class MigrationQueueProcessor
    Inherits QueueProcessingManager

    Public bLog As Boolean = True
    Private _LogFilePath As String = ""
    Public Sub LogActivity(ByVal sActivity As String)
        If Not bLog Then Exit Sub
        Try
            ' The log path is resolved once and reused for later entries.
            If String.IsNullOrEmpty(_LogFilePath) Then _LogFilePath = CylaTia.Administration.GetMailConfigDirectory("") & "\Migrate\Service.Log"
        Catch ex As Exception : Throw ex : End Try

        Try
            If Not String.IsNullOrEmpty(_LogFilePath) Then
                Using o As System.IO.StreamWriter = System.IO.File.AppendText(_LogFilePath)
                    o.WriteLine("{0} {1}: {2}", DateTime.Now.ToLongTimeString, DateTime.Now.ToLongDateString, sActivity)
                End Using
            End If
        Catch ex As Exception : Throw ex : End Try
    End Sub

    Private _Queue As MigrationQueue

    ''' <summary>
    ''' Returns Nothing when nothing is runnable, when the processor is disabled, or when the
    ''' strategy yields no worker.
    ''' </summary>
    Protected Overrides Function GetNextOperation() As PriraTo.Threading.QueueProcessingWorker
        LogActivity("GetNextOperation")
        ' question is, who is responsible for refreshing the in-memory queue ?

        Dim NextMailbox As MailboxMigrationOperation = Nothing
        Dim NextWorker As MigrationStrategyWorker = Nothing
        Dim Strategy As MigrationStrategy = Nothing

        If Queue IsNot Nothing Then
            For Each Op In Queue.InProgressMigrations
                Dim bInProcess As Boolean = IsProcessingOperation(Op.Id)
                ' An operation that failed within RetryInterval is skipped. With the default
                ' of 1 minute, a failure 40 seconds ago holds the operation back.
                Dim bFailedRecently As Boolean = Op.HasFailure AndAlso Op.TimeSinceLastFailure < RetryInterval
                ' An incremental operation that has already run waits until
                ' IncrementalRetryInterval has passed since its last attempt. With the default
                ' of 30 minutes, an attempt 10 minutes ago holds it back.
                Dim bRetryTooSoon As Boolean = (Not bFailedRecently) AndAlso Op.OperationMigrationStrategy IsNot Nothing AndAlso Op.OperationMigrationStrategy.Incremental AndAlso _
                                                Op.Attempts > 0 AndAlso Op.TimeSinceLastAttempt < Me.IncrementalRetryInterval

                If (Not bInProcess) And (Not bFailedRecently) And (Not bRetryTooSoon) Then
                    If Op.OperationMigrationStrategy Is Nothing Then
                        ' this is an in-progress migration that has either not selected a strategy, or has failed to select a strategy yet.

                        ' get the current strategy for the mailbox 
                        ' quesiton. Should we resume these at all if the strategy is no longer set ? OR, should we engage the mailbox-server-names-resolvers here ?
                        ' answer = no need; CommenceNextMigration performs this

                        ' if this in-progress (and hence incremental) migration does NOT have a strategy specific to it's mailbox configuration, test whether the server has the 
                        ' strategy that was used when the migration was started; run that until done, rather than commencing a NEW strategy
                        Dim MailboxStrategy As MailboxMigrationStrategy = MigrationConfiguration.Instance.GetMailboxMigrationStrategy(Op.Postoffice, Op.Mailbox)
                        ' A configured strategy that is not executable leaves the operation
                        ' untouched, and the scan moves on without recording a failure.
                        If MailboxStrategy IsNot Nothing AndAlso MailboxStrategy.MigrationStrategy IsNot Nothing Then
                            If MailboxStrategy.MigrationStrategy.Executable Then
                                Op.StrategyName = MailboxStrategy.MigrationStrategy.Name
                                NextMailbox = Op
                                Strategy = MailboxStrategy.MigrationStrategy
                                Exit For
                            End If
                        Else
                            LogActivity("GetNextOperation::InProcessMigrations:" & Op.Mailbox & "@" & Op.Postoffice & " - No Strategy")
                            Op.FailureMessage = "No strategy defined for server or postoffice [" & Op.Postoffice & "]"
                            Op.Serialise()
                        End If
                    ElseIf Op.OperationMigrationStrategy.Executable Then
                        NextMailbox = Op
                        Strategy = Op.OperationMigrationStrategy
                        Exit For
                    End If
                Else
                    LogActivity("GetNextOperation::" & Op.Mailbox & "@" & Op.Postoffice & " - in progress or failed")
                End If
            Next

            If NextMailbox Is Nothing Then
                LogActivity("GetNextOperation::NextOperation: No resumable in-progress operations; commence the next executable queued operation")

                ' Operations still running that cannot be cancelled are passed as an ignore
                ' list keyed by Id, so the same operation is not started twice. Only the keys
                ' are used.
                Dim OpsWeAreRunningSoDoNotAddMoreOfThese = GetOperationsInProgressWhichDoNotSupportCancellation()
                Dim OperationsToIgnore As New Dictionary(Of String, Object)
                If OpsWeAreRunningSoDoNotAddMoreOfThese IsNot Nothing Then
                    For Each key In OpsWeAreRunningSoDoNotAddMoreOfThese.Keys
                        OperationsToIgnore.Add(key, Nothing)
                    Next
                End If
                LogActivity("GetNextOperation::CommenceNextQueuedMigration")
                NextMailbox = Queue.CommenceNextQueuedMigration(True, Me.RetryInterval, OperationsToIgnore)
                If NextMailbox IsNot Nothing Then
                    LogActivity("GetNextOperation::NextOperation:" & NextMailbox.Mailbox & "@" & NextMailbox.Postoffice)
                    If NextMailbox.OperationMigrationStrategy Is Nothing Then
                        ' this mailbox has never been migrated before; it has only just been picked up from the queue

                        LogActivity("GetNextOperation::Determining Stategy:" & NextMailbox.Mailbox & "@" & NextMailbox.Postoffice)
                        ' so, look up it's strategy
                        ' if we are running as a service, we need to retrieve the strategy from what has been saved to disk
                        Strategy = MigrationConfiguration.Instance.GetMailboxMigrationStrategy(NextMailbox.Postoffice, NextMailbox.Mailbox).MigrationStrategy
                        Try
                            ' assign the selected strategy to the operation - so that when the queue is serialised, we have some persistence as to the type of migration we are performing
                            ' (admin could change the strategy via the backend at ANY time)
                            NextMailbox.OperationMigrationStrategy = TryCast(Strategy, IMAPMigrationStrategy)
                        Catch ex As Exception
                            ' ignore this error; the strategy is NOT restartable then, so there's no need to assign it here
                        End Try
                    Else
                        ' a strategy was defined  - so get the entire STRATEGY DEFINITION - since the "migration only" elements may not have been persisted 
                        ' EVEN though we if finding the NEXT operation to commence.
                        Strategy = NextMailbox.OperationMigrationStrategy
                    End If
                Else
                    ' queue is empty; nothing to do
                End If
            End If

            ' When disabled, an operation may already have been moved to in-progress without
            ' getting a worker. The in-progress scan picks it up again on a later call.
            If Me.Enabled AndAlso NextMailbox IsNot Nothing AndAlso Strategy IsNot Nothing Then
                ' The earlier failure message is cleared and saved before the new run starts.
                NextMailbox.FailureMessage = String.Empty
                NextMailbox.Serialise()
                NextMailbox.StrategyName = Strategy.Name

                LogActivity("GetNextOperation::Loading Execution Worker and Progress Handlers for: " & NextMailbox.Mailbox & "@" & NextMailbox.Postoffice)
                NextWorker = Strategy.GetExecutionWorker(NextMailbox)
                If NextWorker IsNot Nothing Then
                    ' These handlers are removed again in OnMigrationOperationComplete.
                    AddHandler NextWorker.RunWorkerCompleted, AddressOf OnMigrationOperationComplete
                    AddHandler NextWorker.ProgressChanged, AddressOf OnMigrationOperationProgressChanged
                Else
                    LogActivity("GetNextOperation::GetExecutionWorker Is Nothing")
                End If
            End If

            If Me.Enabled AndAlso NextMailbox Is Nothing Then
                LogActivity("GetNextOperation::Currently Loaded Queue appears to be empty. we will refresh from disk (since we are running as a service)")
                ' we do NOT re-load from storage here - since the admin-interface is now responsive, and doesn't partake of MA/JW/SM etc type
                ' migrations; rather it only LOADS data, so there is no need to reload
                ' then ASP migrations use the programming model (pick up in-memory data from disk when starting and update both disk and memory when completed)
            End If
        Else
            LogActivity("Migration Queue is not set")
        End If


        Return NextWorker
    End Function

    Private Sub OnMigrationOperationProgressChanged(ByVal Sender As Object, ByVal Info As System.ComponentModel.ProgressChangedEventArgs)
        Try
            ' A report of 100 is ignored; completion handling sets the final progress.
            ' Otherwise the percentage is stored as a fraction, so 45 becomes 0.45. Any
            ' exception is swallowed so a progress report never ends the worker.
            If Info.ProgressPercentage < 100 Then
                Dim SenderWorker As MigrationStrategyWorker = CType(Sender, MigrationStrategyWorker)
                Dim SenderOp As MailboxMigrationOperation = SenderWorker.MailboxOperation
                ' The operation is looked up in the queue again so the update lands on the
                ' instance the queue holds. If the lookup finds nothing, the following access
                ' fails and ends in the catch.
                SenderOp = Queue.FindMigrationOperation(SenderOp.Postoffice, SenderOp.Mailbox)

                Const HUNDRED As Double = 100.0#
                SenderOp.Progress = Info.ProgressPercentage / HUNDRED
                '' serialise to disk instead
                SenderOp.Serialise()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OnMigrationOperationComplete(ByVal Sender As Object, ByVal Info As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim SenderWorker As MigrationStrategyWorker = CType(Sender, MigrationStrategyWorker)
        Dim SenderOp As MailboxMigrationOperation = SenderWorker.MailboxOperation
        ' The lookup returns Nothing if the mailbox was removed from the queue meanwhile. In
        ' that case only the event log entry is written.
        SenderOp = Queue.FindMigrationOperation(SenderOp.Postoffice, SenderOp.Mailbox)

        Dim OpId As String = SenderWorker.MailboxOperation.Id
        RemoveHandler SenderWorker.RunWorkerCompleted, AddressOf OnMigrationOperationComplete
        RemoveHandler SenderWorker.ProgressChanged, AddressOf OnMigrationOperationProgressChanged

        If Info.Error IsNot Nothing Then
            Try
                ' A failure to write the event log is ignored so the failure can still be
                ' recorded on the operation.
                System.Diagnostics.EventLog.WriteEntry("CylaTia Migration Centre", String.Format("OnMigrationOperationComplete:: Encountered an error during the migration of {0}: {1}", _
                                                                                                    OpId, Info.Error.ToString))
            Catch ex As Exception : End Try

            If SenderOp IsNot Nothing Then
                SenderOp.FailureMessage = Info.Error.Message
                SenderOp.LastFailureTime = Date.Now
                SenderOp.Serialise()
            End If
        End If

        ' Cancelled or failed operations stay in the in-progress list, and a later in-progress
        ' scan picks them up again.
        If (Not Info.Cancelled) AndAlso (Info.Error Is Nothing) And (Not SenderOp Is Nothing) Then
            ' the operation completed successfully; move it to the completed list in the queue
            Dim Incremental As Boolean = False
            If SenderOp.OperationMigrationStrategy IsNot Nothing Then Incremental = SenderOp.OperationMigrationStrategy.Incremental
            ' Non-incremental migrations move to completed. Incremental ones stay in progress
            ' with LastAttemptTime stamped, which holds them back for
            ' IncrementalRetryInterval.
            If Not Incremental Then
                ' once the user has defined a strategy for a server, the migration is able to be run every night (incrementally) unless the user selects to cancel the mailbox migration; 
                ' and remove it from incremental replication
                Queue.MarkMigrationAsCompleted(SenderOp)
            Else
                ' support incremental replication (typically used to keep Exchange servers in-sync with the source CylaTia installation)
                ' reset the current progress and operation data - so that the next time THIS mailbox is processed, it represents the latest state of the mailbox
                SenderOp.LastAttemptTime = System.DateTime.Now
                SenderOp.Progress = 1
                SenderOp.Serialise()
            End If
        End If
    End Sub

#Region "Incremental Operation Support"
    Public Property IncrementalRetryInterval As TimeSpan = TimeSpan.FromMinutes(30)
    Public Property RetryInterval As TimeSpan = TimeSpan.FromMinutes(1)

#End Region

    Public Sub New(ByVal Queue As MigrationQueue)
        _Queue = Queue

        ' Registry values default to 10 workers, 1 minute and 30 minutes. The intervals are
        ' read as minutes through CDbl, so 0.5 means 30 seconds.
        ConcurrencyLimit = CInt(CylaTiaRegistry.GetValue("Services\Migration", "Queue Processing Concurrency Limit", 10))
        RetryInterval = TimeSpan.FromMinutes(CDbl(CylaTiaRegistry.GetValue("Services\Migration", "Retry Interval", 1)))
        IncrementalRetryInterval = TimeSpan.FromMinutes(CDbl(CylaTiaRegistry.GetValue("Services\Migration", "Incremental Retry Interval", 30)))
        ' Queuing a mailbox triggers CommenceOperations, so new work starts without waiting
        ' for another trigger.
        AddHandler Queue.MailboxQueuedForMigration, AddressOf CommenceOperations
    End Sub

    Private ReadOnly Property Queue As MigrationQueue
        Get
            Return _Queue
        End Get
    End Property
End Class
