''' <summary>
''' Collection of migration operations, with a specific status
''' </summary>
Public Class MailboxMigrationOperationCollection
    Inherits List(Of MailboxMigrationOperation)

    Private _Status As MigrationStatus
    Private _QueueDirectory As System.IO.DirectoryInfo
    ''' <summary>
    ''' One lock guards the list and its queue files. SyncLock is re-entrant on the same thread,
    ''' so nested calls here take it again without deadlocking.
    ''' </summary>
    Private Mutex As New Object

    ''' <summary>
    ''' Returns the specific migration status thats implied by this list
    ''' </summary>
    Public ReadOnly Property Status() As MigrationStatus
        Get
            Return _Status
        End Get
    End Property

    ''' <summary>
    ''' Adds the specified operation to the collection (and queue)
    ''' </summary>
    Public Overloads Sub Add(ByVal Operation As MailboxMigrationOperation)
        SyncLock Mutex
            ' The operation is added and given this collection's status before it is written,
            ' so the file is always written for an operation already in the list.
            AddToCollection(Operation)
            SerialiseMigrationOperation(Operation)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes this operation. It will be automatically removed from the queue
    ''' </summary>
    Public Overloads Function Remove(ByVal Operation As MailboxMigrationOperation) As Boolean
        Dim ReturnValue As Boolean = False

        SyncLock Mutex
            ' The direct removal is tried first. The Id match below finds the instance held in
            ' the list when the caller passes a different object for the same operation.
            ReturnValue = MyBase.Remove(Operation)

            ' Object not found - perhaps the collection object (not an entry in this collection)
            ' was repeated (from a delayed call back, etc)
            If ReturnValue = False Then
                Dim ActualOperation As MailboxMigrationOperation = Nothing

                ' If the direct remove failed, try matching the migration ID.
                For Each InCollectionOperation As MailboxMigrationOperation In Me
                    If InCollectionOperation.Id = Operation.Id Then
                        ActualOperation = InCollectionOperation
                        Exit For
                    End If
                Next

                ' Object found, attempted removal method
                If ActualOperation IsNot Nothing Then
                    ReturnValue = MyBase.Remove(ActualOperation)
                End If
            End If

            If (ReturnValue = True) Then
                ' QueueDirectory refreshes on each access, so Exists reflects the disk now.
                ' The file is only deleted when an entry was actually removed.
                If Me.QueueDirectory.Exists Then
                    Operation.DeleteSerialisation()
                End If
            End If
        End SyncLock

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the migration operation for the specified mailbox, if one exists in the collection
    ''' </summary>
    Public Function FindMigrationOperation(ByVal Postoffice As String, ByVal Mailbox As String) As MailboxMigrationOperation
        Dim ReturnValue As MailboxMigrationOperation = Nothing

        ' Critical section to prevent the cache from being fiddled with (adds) during the enumeration
        ' Also prevents deserialisation operations from corrupting internal cache structure.
        SyncLock Mutex
            For Each MigrationOperation As MailboxMigrationOperation In Me
                ' Both names must match, case-insensitively under the current culture. The
                ' first match wins, and Nothing is returned when none matches.
                If MigrationOperation.Postoffice.Equals(Postoffice, StringComparison.CurrentCultureIgnoreCase) And
                   MigrationOperation.Mailbox.Equals(Mailbox, StringComparison.CurrentCultureIgnoreCase) Then
                    ReturnValue = MigrationOperation
                    Exit For
                End If
            Next
        End SyncLock

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Removes any entry in the collection for this postoffice/mailbox combination
    ''' </summary>
    Public Sub RemoveMigrationOperation(ByVal Postoffice As String, ByVal Mailbox As String)
        SyncLock Mutex
            ' The find and the remove share one lock, so no other thread can remove the entry
            ' between them.
            Dim InternalOperation As MailboxMigrationOperation = Me.FindMigrationOperation(Postoffice, Mailbox)
            If InternalOperation IsNot Nothing Then
                Me.Remove(InternalOperation)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Performs the adding of the object to the collection, without saving to the directory
    ''' </summary>
    Private Sub AddToCollection(ByVal Operation As MailboxMigrationOperation)
        SyncLock Mutex
            MyBase.Add(Operation)
            ' Any status the operation carried is overwritten, because membership in this
            ' collection defines its status.
            Operation.Status = Me.Status
        End SyncLock
    End Sub

    ''' <summary>
    ''' Serialises the associated migration operation
    ''' </summary>
    Private Sub SerialiseMigrationOperation(ByVal Operation As MailboxMigrationOperation)
        SyncLock Mutex
            ' The queue directory is only created when the first operation is written.
            If Not Me.QueueDirectory.Exists Then
                Me.QueueDirectory.Create()
            End If

            Operation.Serialise()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Construct a collection for the specific migration status
    ''' </summary>
    Public Sub New(ByVal Status As MigrationStatus)
        ' Each collection maps to one status directory, so None is rejected.
        If Status = MigrationStatus.None Then
            Throw New ArgumentException("MailboxMigrationOperationCollection must be given a status other than MigrationStatus.None", "Status")
        End If
        _Status = Status
    End Sub

    ''' <summary>
    ''' Clears the collection, then reloads all operations from the queue
    ''' </summary>
    ''' <remarks>Note that the boxes will have the same status as the collection status - so they did not actually load that status from a persisent store</remarks>
    Public Sub LoadFromStorage()
        SyncLock Mutex
            ' The in-memory list is replaced, not merged, by what is on disk.
            Me.Clear()

            If Me.QueueDirectory.Exists Then
                ' Only *.xml files are read. The file name without its extension identifies
                ' the operation, and the status comes from this collection, not from the file.
                For Each SerialisedOperation As System.IO.FileInfo In Me.QueueDirectory.GetFiles("*.xml")
                    ' A file that fails to load is skipped and left on disk. The other files
                    ' still load.
                    Try
                        Dim InternalOperation As MailboxMigrationOperation = MailboxMigrationOperation.Deserialise(System.IO.Path.GetFileNameWithoutExtension(SerialisedOperation.Name), Me.Status)
                        AddToCollection(InternalOperation)
                    Catch ex As Exception
                        ' Corrupted serialisation?
                    End Try
                Next
            End If
        End SyncLock
    End Sub

    Private ReadOnly Property QueueDirectory() As IO.DirectoryInfo
        Get
            ' The directory is resolved once per collection. FileSystemInfo caches its state,
            ' so later accesses call Refresh to keep Exists current.
            If Me._QueueDirectory Is Nothing Then
                Me._QueueDirectory = MigrationQueue.GetMigrationStatusDirectory(Me.Status)
            Else
                Me._QueueDirectory.Refresh()
            End If

            Return Me._QueueDirectory
        End Get
    End Property
End Class
