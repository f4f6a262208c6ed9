Imports System.IO
Imports Xunit

Public Class QueueTests
    Public Sub New()
        TestRoot.Ensure()
    End Sub

    ''' <summary>
    ''' Which status folder holds the Id.xml file shows the status the queue has stored for an
    ''' operation.
    ''' </summary>
    Private Shared Function FileIn(ByVal Status As MigrationStatus, ByVal Id As String) As String
        Return Path.Combine(MigrationQueue.GetMigrationStatusDirectory(Status).FullName, Id & ".xml")
    End Function

    <Fact>
    Public Sub QueueIsKeptOnDiskAndReadBack()
        Dim Postoffice As String = TestRoot.UniqueName("queue")
        Dim Queue As New MigrationQueue
        ' This first operation for anna, with password "old", is replaced by the next one queued
        ' for the same mailbox.
        Queue.QueueMailboxForMigration(New MailboxMigrationOperation With {.Postoffice = Postoffice, .Mailbox = "anna", .Password = "old"})
        Dim Anna As New MailboxMigrationOperation With {.Postoffice = Postoffice, .Mailbox = "anna", .Password = "secret", .Username = "anna.login",
            .OperationMigrationStrategy = New IMAPMigrationStrategy With {.RemoteServerAddress = "imap.example.org", .Port = 143}}
        Queue.QueueMailboxForMigration(Anna)
        Assert.True(File.Exists(FileIn(MigrationStatus.Queued, "anna@" & Postoffice)))
        Assert.Single(Queue.QueuedMigrations, Function(o) o.Postoffice = Postoffice)
        ' Lookup ignores case in both the postoffice and the mailbox name, and returns the object
        ' that was queued.
        Assert.Same(Anna, Queue.FindMigrationOperation(Postoffice.ToUpper(), "ANNA"))

        Dim Ben As New MailboxMigrationOperation With {.Postoffice = Postoffice, .Mailbox = "ben", .Password = "pw"}
        Queue.QueueMailboxForMigration(Ben)
        Queue.QueueMailboxForMigration(New MailboxMigrationOperation With {.Postoffice = Postoffice, .Mailbox = "carl"})
        ' Anna was queued first, so she is started first; her file moves from the Queued folder to
        ' the InProgress folder.
        Dim Started As MailboxMigrationOperation = Queue.CommenceNextQueuedMigration()
        Assert.Same(Anna, Started)
        Assert.Equal(MigrationStatus.InProgress, Anna.Status)
        Assert.False(File.Exists(FileIn(MigrationStatus.Queued, Anna.Id)))
        Assert.True(File.Exists(FileIn(MigrationStatus.InProgress, Anna.Id)))

        Dim Carl As MailboxMigrationOperation = Queue.FindMigrationOperation(Postoffice, "carl")
        ' Cancelling a queued operation deletes its file and removes it from the queue.
        Queue.CancelMigration(Carl)
        Assert.False(File.Exists(FileIn(MigrationStatus.Queued, Carl.Id)))
        Assert.Null(Queue.FindMigrationOperation(Postoffice, "carl"))

        ' A new queue that reads the folders rebuilds each operation, taking its status from the
        ' folder it was found in.
        Dim Reloaded As New MigrationQueue
        Reloaded.LoadFromStorage()
        Dim AnnaAgain As MailboxMigrationOperation = Reloaded.FindMigrationOperation(Postoffice, "anna")
        Assert.Equal(MigrationStatus.InProgress, AnnaAgain.Status)
        Assert.Equal(0, AnnaAgain.Attempts)
        Assert.Equal("secret", AnnaAgain.Password)
        Assert.Equal("anna.login", AnnaAgain.Username)
        Assert.Equal("imap.example.org", AnnaAgain.OperationMigrationStrategy.RemoteServerAddress)
        Assert.Equal(143, AnnaAgain.OperationMigrationStrategy.Port)
        Assert.Equal(MigrationStatus.Queued, Reloaded.FindMigrationOperation(Postoffice, "ben").Status)
        ' Ben had no Username, so it defaults to mailbox@postoffice.
        Assert.Equal($"ben@{Postoffice}", Reloaded.FindMigrationOperation(Postoffice, "ben").Username)

        ' Removing an in-progress operation deletes its file from the InProgress folder.
        Reloaded.RemoveMigrationOperation(Postoffice, "anna")
        Assert.False(File.Exists(FileIn(MigrationStatus.InProgress, Anna.Id)))
        Assert.Null(Reloaded.FindMigrationOperation(Postoffice, "anna"))
    End Sub

    <Fact>
    Public Sub CompletedMigrationIsMovedAndRequeuedFromCompleted()
        Dim Postoffice As String = TestRoot.UniqueName("done")
        Dim Queue As New MigrationQueue
        Dim Op As New MailboxMigrationOperation With {.Postoffice = Postoffice, .Mailbox = "anna"}
        Queue.QueueMailboxForMigration(Op)
        Queue.CommenceNextQueuedMigration()
        ' Marking an operation completed sets Progress to 1.0 and moves its file to the Completed
        ' folder.
        Queue.MarkMigrationAsCompleted(Op)
        Assert.Equal(1.0, Op.Progress)
        Assert.True(File.Exists(FileIn(MigrationStatus.Completed, Op.Id)))
        Assert.False(File.Exists(FileIn(MigrationStatus.InProgress, Op.Id)))

        ' Cancelling a completed operation leaves it in place and still findable.
        Queue.CancelMigration(Op)
        Assert.Same(Op, Queue.FindMigrationOperation(Postoffice, "anna"))

        ' Queueing the mailbox again replaces the completed entry: the Completed file is gone and
        ' the new entry is Queued.
        Queue.QueueMailboxForMigration(New MailboxMigrationOperation With {.Postoffice = Postoffice, .Mailbox = "anna"})
        Assert.False(File.Exists(FileIn(MigrationStatus.Completed, Op.Id)))
        Assert.Equal(MigrationStatus.Queued, Queue.FindMigrationOperation(Postoffice, "anna").Status)
    End Sub

    <Fact>
    Public Sub FlagFileNameHoldsMailboxAndPostoffice()
        Dim Name As String = MigrationStrategyWorker.GetMigrationFlagFileName("sales", "anna")
        Assert.EndsWith("Migrate\anna@sales.txt", Name)
        Assert.EndsWith("Migrate\anna@other.org.txt", MigrationStrategyWorker.GetMigrationFlagFileName("sales", "anna@other.org"))
        Assert.True(Directory.Exists(Path.GetDirectoryName(Name)))
    End Sub
End Class
