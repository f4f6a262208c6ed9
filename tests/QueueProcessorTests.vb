Imports System.IO
Imports Xunit

''' <summary>
''' The queue and the processor joined as the migration service joins them, against an IMAP
''' responder on the loopback address.
''' </summary>
Public Class QueueProcessorTests
    Public Sub New()
        TestRoot.Ensure()
    End Sub

    Private Shared Sub ConfigureImap(ByVal Postoffice As String, ByVal Port As Integer, Optional ByVal Incremental As Boolean = False)
        Dim Strategy As MailboxMigrationStrategy = MigrationConfiguration.Instance.GetPostofficeMigrationStrategy(Postoffice, True)
        Strategy.MigrationStrategy = New IMAPMigrationStrategy With {.RemoteServerAddress = "localhost", .Port = Port, .Incremental = Incremental}
        Strategy.Serialise()
    End Sub

    Private Shared Function StartProcessing(ByVal Postoffice As String, ByVal Password As String, ByRef Processor As MigrationQueueProcessor) As MailboxMigrationOperation
        Dim Queue As New MigrationQueue
        Processor = New MigrationQueueProcessor(Queue) With {.Enabled = True, .RetryInterval = TimeSpan.FromSeconds(2)}
        Dim Op As New MailboxMigrationOperation With {.Postoffice = Postoffice, .Mailbox = "anna", .Password = Password}
        Queue.QueueMailboxForMigration(Op)
        Return Op
    End Function

    <Fact>
    Public Sub QueuedMailboxIsMigratedAndCompleted()
        Using Imap As New ImapResponder("secret")
            Dim Postoffice As String = TestRoot.UniqueName("imap")
            ConfigureImap(Postoffice, Imap.Port)
            Dim Processor As MigrationQueueProcessor = Nothing
            Dim Op As MailboxMigrationOperation = StartProcessing(Postoffice, "secret", Processor)

            Dim Completed As String = Path.Combine(MigrationQueue.GetMigrationStatusDirectory(MigrationStatus.Completed).FullName, Op.Id & ".xml")
            TestRoot.WaitUntil(Function() File.Exists(Completed))
            Assert.Equal(MigrationStatus.Completed, Op.Status)
            Assert.Equal($"a1 LOGIN ""anna@{Postoffice}"" ""secret""", Imap.LastLogin)
            Assert.Equal(1.0, Op.Progress)
            Assert.Equal("IMAP", Op.StrategyName)
            Assert.False(Op.HasFailure)
            Assert.False(File.Exists(Path.Combine(MigrationQueue.GetMigrationStatusDirectory(MigrationStatus.InProgress).FullName, Op.Id & ".xml")))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLoginIsRecordedAndRetriedOnlyAfterRetryInterval()
        Using Imap As New ImapResponder("secret")
            Dim Postoffice As String = TestRoot.UniqueName("refused")
            ConfigureImap(Postoffice, Imap.Port)
            Dim Processor As MigrationQueueProcessor = Nothing
            Dim Op As MailboxMigrationOperation = StartProcessing(Postoffice, "wrong", Processor)

            TestRoot.WaitUntil(Function() Op.LastFailureTime <> Date.MinValue)
            Assert.Equal(MigrationStatus.InProgress, Op.Status)
            Assert.Equal("a1 NO [AUTHENTICATIONFAILED] Invalid credentials", Op.FailureMessage)
            Assert.True(Op.LastFailureTime > Date.Now.AddMinutes(-1))

            Processor.CommenceOperations()
            Threading.Thread.Sleep(300)
            Assert.Equal(1, Imap.Logins)

            Threading.Thread.Sleep(2000)
            Processor.CommenceOperations()
            TestRoot.WaitUntil(Function() Imap.Logins = 2)
            TestRoot.WaitUntil(Function() Op.HasFailure)
            Assert.Equal(MigrationStatus.InProgress, Op.Status)
        End Using
    End Sub

    <Fact>
    Public Sub UnreachableServerIsRecordedAsFailure()
        Dim Postoffice As String = TestRoot.UniqueName("closed")
        Dim Port As Integer = TestRoot.FreePort()
        ConfigureImap(Postoffice, Port)
        Dim Processor As MigrationQueueProcessor = Nothing
        Dim Op As MailboxMigrationOperation = StartProcessing(Postoffice, "secret", Processor)

        TestRoot.WaitUntil(Function() Op.LastFailureTime <> Date.MinValue)
        Assert.Equal($"Could not connect to localhost:{Port}", Op.FailureMessage)
    End Sub

    <Fact>
    Public Sub IncrementalMigrationStaysInProgressUntilItsInterval()
        Using Imap As New ImapResponder("secret")
            Dim Postoffice As String = TestRoot.UniqueName("incremental")
            ConfigureImap(Postoffice, Imap.Port, Incremental:=True)
            Dim Processor As MigrationQueueProcessor = Nothing
            Dim Op As MailboxMigrationOperation = StartProcessing(Postoffice, "secret", Processor)
            Processor.IncrementalRetryInterval = TimeSpan.FromSeconds(1)

            TestRoot.WaitUntil(Function() Op.Progress = 1.0)
            Assert.Equal(MigrationStatus.InProgress, Op.Status)
            Assert.True(Op.LastAttemptTime > Date.Now.AddMinutes(-1))

            Processor.CommenceOperations()
            Threading.Thread.Sleep(300)
            Assert.Equal(1, Imap.Logins)

            Threading.Thread.Sleep(1000)
            Processor.CommenceOperations()
            TestRoot.WaitUntil(Function() Op.Attempts > 1)
            Assert.Equal(2, Imap.Logins)
        End Using
    End Sub

    <Fact>
    Public Sub MailboxWithoutExecutableStrategyStaysQueued()
        Dim Processor As MigrationQueueProcessor = Nothing
        Dim Op As MailboxMigrationOperation = StartProcessing(TestRoot.UniqueName("none"), "secret", Processor)
        Threading.Thread.Sleep(300)
        Assert.Equal(MigrationStatus.Queued, Op.Status)
        Assert.Null(Op.OperationMigrationStrategy)
    End Sub
End Class
