''' <summary>
''' Represents a queue containing operations for migrating mailboxes. Note that this class offers atomic thread-safety for all 
''' public properties and methods. That is, to achieve thread-safety this class will block access until lengthy procedures
''' (such as enumerating through the collection) have completed.
''' </summary>
''' <remarks> This class is usually wrapped to provide asynchronous operations, which is from a queue management and queue-processing
''' point-of-view.
''' </remarks>
Public Class MigrationQueue
#Region "Events"
    Public Event MailboxQueuedForMigration(ByVal Sender As Object, ByVal Operation As MailboxMigrationOperation)
    Public Event MailboxRemovedFromQueue(ByVal Sender As Object, ByVal Operation As MailboxMigrationOperation)
    Public Event LoadedFromStorage(ByVal Sender As Object)
#End Region

#Region "Private Variables"
    Private Shared _MigrationStateDirectory As System.IO.DirectoryInfo
    ''' <summary>
    ''' Each operation is held in exactly one of these three collections, matching its status.
    ''' Every move between them happens under Mutex.
    ''' </summary>
    Private _QueuedMigrations As New MailboxMigrationOperationCollection(MigrationStatus.Queued)
    Private _InProgressMigrations As New MailboxMigrationOperationCollection(MigrationStatus.InProgress)
    Private _CompletedMigrations As New MailboxMigrationOperationCollection(MigrationStatus.Completed)
    Private Mutex As New Object
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns a copy, so callers can enumerate it without holding the lock while other threads
    ''' change the queue.
    ''' </summary>
    Public ReadOnly Property QueuedMigrations As List(Of MailboxMigrationOperation)
        Get
            SyncLock Mutex
                Return New List(Of MailboxMigrationOperation)(_QueuedMigrations)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property InProgressMigrations As List(Of MailboxMigrationOperation)
        Get
            SyncLock Mutex
                Return New List(Of MailboxMigrationOperation)(_InProgressMigrations)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property CompletedMigrations As List(Of MailboxMigrationOperation)
        Get
            SyncLock Mutex
                Return New List(Of MailboxMigrationOperation)(_CompletedMigrations)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property TotalMigrations As Integer
        Get
            Dim ReturnValue As Integer = 0
            SyncLock Mutex
                ReturnValue = _QueuedMigrations.Count + _InProgressMigrations.Count + _CompletedMigrations.Count
            End SyncLock
            Return ReturnValue
        End Get
    End Property
#End Region

#Region "Queue Management"
    Private Sub RaiseMailboxQueuedForMigration(ByVal Operation As MailboxMigrationOperation)
        RaiseEvent MailboxQueuedForMigration(Me, Operation)
    End Sub

    ''' <summary>
    ''' Any existing entry for the same postoffice and mailbox is removed first, whichever list
    ''' it is in. This keeps at most one operation per mailbox, and re-queuing a completed
    ''' mailbox moves it back to queued. The event is raised after the lock is released.
    ''' </summary>
    Public Sub QueueMailboxForMigration(ByVal Operation As MailboxMigrationOperation)
        SyncLock Mutex
            RemoveMigrationOperation(Operation.Postoffice, Operation.Mailbox)
            _QueuedMigrations.Add(Operation)
        End SyncLock
        RaiseMailboxQueuedForMigration(Operation)
    End Sub

    Private Sub RaiseMailboxRemovedFromQueue(ByVal Operation As MailboxMigrationOperation)
        RaiseEvent MailboxRemovedFromQueue(Me, Operation)
    End Sub

    ''' <summary>
    ''' Only queued or in-progress operations can be cancelled; completed ones are left alone.
    ''' OrElse stops at the first list that held the operation, and the event fires only when
    ''' something was removed.
    ''' </summary>
    Public Sub CancelMigration(ByVal Operation As MailboxMigrationOperation)
        Dim Removed As Boolean = False
        SyncLock Mutex
            Removed = (_QueuedMigrations.Remove(Operation)) OrElse (_InProgressMigrations.Remove(Operation))
        End SyncLock
        If Removed Then
            RaiseMailboxRemovedFromQueue(Operation)
        End If
    End Sub

    Public Sub LoadFromStorage()
        SyncLock Mutex
            _QueuedMigrations.LoadFromStorage()
            _InProgressMigrations.LoadFromStorage()
            _CompletedMigrations.LoadFromStorage()
        End SyncLock
        RaiseLoadedFromStorage()
    End Sub

    Protected Sub RaiseLoadedFromStorage()
        RaiseEvent LoadedFromStorage(Me)
    End Sub

    ''' <summary>
    ''' The lists are searched in the order queued, in-progress, completed, and the first match
    ''' wins. Returns Nothing when the mailbox is in none of them.
    ''' </summary>
    Public Function FindMigrationOperation(ByVal Postoffice As String, ByVal Mailbox As String) As MailboxMigrationOperation
        Dim ReturnValue As MailboxMigrationOperation = Nothing
        SyncLock Mutex
            ReturnValue = _QueuedMigrations.FindMigrationOperation(Postoffice, Mailbox)
            If ReturnValue Is Nothing Then ReturnValue = _InProgressMigrations.FindMigrationOperation(Postoffice, Mailbox)
            If ReturnValue Is Nothing Then ReturnValue = _CompletedMigrations.FindMigrationOperation(Postoffice, Mailbox)
        End SyncLock
        Return ReturnValue
    End Function

    Public Sub RemoveMigrationOperation(ByVal Postoffice As String, ByVal Mailbox As String)
        SyncLock Mutex
            _QueuedMigrations.RemoveMigrationOperation(Postoffice, Mailbox)
            _InProgressMigrations.RemoveMigrationOperation(Postoffice, Mailbox)
            _CompletedMigrations.RemoveMigrationOperation(Postoffice, Mailbox)
        End SyncLock
    End Sub

#End Region

#Region "Migration"
    ''' <summary>
    ''' Same as the full overload with no failure window and nothing to ignore.
    ''' </summary>
    Public Function CommenceNextQueuedMigration(Optional ByVal ExecutableOnly As Boolean = False) As MailboxMigrationOperation
        Return CommenceNextQueuedMigration(ExecutableOnly, TimeSpan.Zero)
    End Function

    Public Sub LogEvent(sDescription As String)

    End Sub

    ''' <summary>
    ''' Scans the queued list in order and takes the first operation that passes the filters. It
    ''' is moved to in-progress inside the same lock, so two callers can never receive the same
    ''' operation. OperationsToIgnore is matched on Operation.Id, and Nothing means nothing is
    ''' ignored. Returns Nothing when no queued operation qualifies.
    ''' </summary>
    Public Function CommenceNextQueuedMigration(ByVal ExecutableOnly As Boolean, _
                                                               ByVal RecentFailureIgnoreWindow As TimeSpan, _
                                                               Optional ByVal OperationsToIgnore As Dictionary(Of String, Object) = Nothing) As MailboxMigrationOperation
        Dim NextOperation As MailboxMigrationOperation = Nothing
        SyncLock Mutex
            For Each Operation In _QueuedMigrations
                If Operation.OperationMigrationStrategy Is Nothing Then
                    ' this is important! imagine if we are running in the background and the strategy for a mailbox has changed,
                    ' and we didn't pick this up. this is dangerous as the mailbox strategy may be set to OFFLINE !
                    ' therefore we have to retrieve the strategy BEFORE assuming the job is executable
                    Dim MigrationStrategy As MailboxMigrationStrategy = MigrationConfiguration.Instance.GetMailboxMigrationStrategy(Operation.Postoffice, Operation.Mailbox)
                    ' When ExecutableOnly is False, an operation is taken even if its mailbox
                    ' has no configured strategy.
                    If ExecutableOnly AndAlso ((MigrationStrategy Is Nothing) OrElse (MigrationStrategy.MigrationStrategy Is Nothing OrElse (Not MigrationStrategy.MigrationStrategy.Executable))) Then
                        LogEvent("Unable find a matching strategy for this migration (" & Operation.Postoffice & "/" & Operation.Mailbox & ")")
                        Continue For
                    End If

                    If OperationsToIgnore IsNot Nothing AndAlso OperationsToIgnore.ContainsKey(Operation.Id) Then
                        LogEvent("Unable find a matching strategy for this migration (" & Operation.Postoffice & "/" & Operation.Mailbox & ")")
                        Continue For
                    End If

                    NextOperation = Operation
                    Exit For                ' the operation is not strategy found or the one assigned IS executable - use it
                Else
                    ' the mailbox DOES have a strategy assigned

                    If ExecutableOnly AndAlso (Not Operation.OperationMigrationStrategy.Executable) Then
                        Continue For        ' we only want to execute from executable strategies, this one is not executable - try another
                    End If
                    If OperationsToIgnore IsNot Nothing AndAlso OperationsToIgnore.ContainsKey(Operation.Id) Then
                        Continue For
                    End If

                    NextOperation = Operation
                    Exit For                ' the operation is not strategy found or the one assigned IS executable - use it
                End If
            Next

            ' The move to in-progress must stay inside the lock. Otherwise another caller
            ' could pick the same operation between the scan and the move.
            If NextOperation IsNot Nothing Then
                _QueuedMigrations.Remove(NextOperation)         ' move the migration to the XXX_InProgress state
                _InProgressMigrations.Add(NextOperation)
            End If
        End SyncLock
        Return NextOperation
    End Function

    Public Sub MarkMigrationAsReplicated(ByVal Operation As MailboxMigrationOperation)
    End Sub

    Public Sub MarkMigrationAsCompleted(ByVal Operation As MailboxMigrationOperation)
        ' A progress of 1 means 100%.
        Operation.Progress = 1F
        SyncLock Mutex
            ' An operation cancelled meanwhile is no longer in progress and is not completed.
            If _InProgressMigrations.Remove(Operation) Then _CompletedMigrations.Add(Operation)
        End SyncLock
    End Sub
#End Region

#Region "Migration State Helper functions"
    ''' <summary>
    ''' Created on first access under the mail configuration directory, then cached. Later
    ''' changes to that directory are not picked up while the process runs.
    ''' </summary>
    Public Shared ReadOnly Property MigrationStateDirectory As System.IO.DirectoryInfo
        Get
            If _MigrationStateDirectory Is Nothing Then
                If (Not System.IO.Directory.Exists(System.IO.Path.Combine(CylaTia.Administration.GetMailConfigDirectory(""), "Migration"))) Then
                    System.IO.Directory.CreateDirectory(System.IO.Path.Combine(CylaTia.Administration.GetMailConfigDirectory(""), "Migration"))
                End If

                _MigrationStateDirectory = New System.IO.DirectoryInfo(System.IO.Path.Combine(CylaTia.Administration.GetMailConfigDirectory(""), "Migration"))
            End If

            Return _MigrationStateDirectory
        End Get
    End Property

    ''' <summary>
    ''' One subdirectory per status, named after the enum member; for example
    ''' MigrationStatus.Queued maps to "Queued". This only builds the path and does not create
    ''' the folder.
    ''' </summary>
    Public Shared Function GetMigrationStatusDirectory(ByVal Status As MigrationStatus) As System.IO.DirectoryInfo
        Return New System.IO.DirectoryInfo(System.IO.Path.Combine(MigrationStateDirectory.FullName, Status.ToString))
    End Function

    ''' <summary>
    ''' For Id "abc" and MigrationStatus.InProgress this gives &lt;state
    ''' directory&gt;\InProgress\_abc.blk.
    ''' </summary>
    Public Shared Function GetMigrationLockFile(ByVal Id As String, ByVal Status As MigrationStatus) As System.IO.FileInfo
        Dim sFileName As String = System.IO.Path.Combine(GetMigrationStatusDirectory(Status).FullName, String.Format("_{0}.blk", Id))
        Return New System.IO.FileInfo(sFileName)
    End Function
#End Region

End Class
