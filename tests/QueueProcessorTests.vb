Imports System.IO
Imports Xunit

''' <summary>
''' The queue and the processor joined as the migration service joins them, against an IMAP
''' responder on the loopback address.
''' </summary>
Public Class QueueProcessorTests
    ''' <summary>
    ''' Ensure must run before any library call so that CYLATIA_ROOT already points at the shared
    ''' test folder.
    ''' </summary>
    Public Sub New()
        TestRoot.Ensure()
    End Sub

    ''' <summary>
    ''' Queues a mailbox of a new postoffice whose strategy is IMAP on Port (none when Port is 0).
    ''' </summary>
    Private Shared Function StartProcessing(ByVal Port As Integer, ByVal Password As String, ByRef Processor As MigrationQueueProcessor, Optional ByVal Incremental As Boolean = False) As MailboxMigrationOperation
        ' A unique postoffice keeps this test's strategy file and queue entries apart from those
        ' of other tests.
        Dim Postoffice As String = TestRoot.UniqueName("imap")
        If Port <> 0 Then
            ' The postoffice strategy is pointed at the responder's port and saved, so the
            ' processor finds it by postoffice; with Port 0 nothing is saved and the mailbox has
            ' no strategy.
            Dim Strategy As MailboxMigrationStrategy = MigrationConfiguration.Instance.GetPostofficeMigrationStrategy(Postoffice, True)
            Strategy.MigrationStrategy = New IMAPMigrationStrategy With {.RemoteServerAddress = "localhost", .Port = Port, .Incremental = Incremental}
            Strategy.Serialise()
        End If
        Dim Queue As New MigrationQueue
        ' Retry intervals of 2 s and 1 s keep the retry tests down to a few seconds of sleeping.
        Processor = New MigrationQueueProcessor(Queue) With {.Enabled = True, .RetryInterval = TimeSpan.FromSeconds(2), .IncrementalRetryInterval = TimeSpan.FromSeconds(1)}
        Dim Op As New MailboxMigrationOperation With {.Postoffice = Postoffice, .Mailbox = "anna", .Password = Password}
        ' The processor is already built on this queue and enabled, so queueing the operation is
        ' enough to start its migration.
        Queue.QueueMailboxForMigration(Op)
        Return Op
    End Function

    <Fact>
    Public Sub QueuedMailboxIsMigratedAndCompleted()
        Using Imap As New ImapResponder("secret")
            Dim Processor As MigrationQueueProcessor = Nothing
            Dim Op As MailboxMigrationOperation = StartProcessing(Imap.Port, "secret", Processor)

            ' Completion shows as the operation's Id.xml file appearing in the Completed status
            ' folder.
            Dim Completed As String = Path.Combine(MigrationQueue.GetMigrationStatusDirectory(MigrationStatus.Completed).FullName, Op.Id & ".xml")
            TestRoot.WaitUntil(Function() File.Exists(Completed))
            Assert.Equal(MigrationStatus.Completed, Op.Status)
            ' The username the processor logs in with is Op.Id, since no Username was set on the
            ' operation.
            Assert.Equal($"a1 LOGIN ""{Op.Id}"" ""secret""", Imap.LastLogin)
            Assert.Equal(1.0, Op.Progress)
            Assert.Equal("IMAP", Op.StrategyName)
            Assert.False(Op.HasFailure)
            ' The operation's file is moved to Completed, not copied, so no InProgress file is
            ' left behind.
            Assert.False(File.Exists(Path.Combine(MigrationQueue.GetMigrationStatusDirectory(MigrationStatus.InProgress).FullName, Op.Id & ".xml")))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLoginIsRecordedAndRetriedOnlyAfterRetryInterval()
        Using Imap As New ImapResponder("secret")
            Dim Processor As MigrationQueueProcessor = Nothing
            Dim Op As MailboxMigrationOperation = StartProcessing(Imap.Port, "wrong", Processor)

            ' A refused login sets LastFailureTime but leaves the operation InProgress, so it can
            ' be retried.
            TestRoot.WaitUntil(Function() Op.LastFailureTime <> Date.MinValue)
            Assert.Equal(MigrationStatus.InProgress, Op.Status)
            ' FailureMessage holds the server's reply line exactly as it was sent.
            Assert.Equal("a1 NO [AUTHENTICATIONFAILED] Invalid credentials", Op.FailureMessage)
            Assert.True(Op.LastFailureTime > Date.Now.AddMinutes(-1))

            ' Still inside the 2 s RetryInterval after the failure, so this call starts no new
            ' attempt and the login count stays at 1.
            Processor.CommenceOperations()
            Threading.Thread.Sleep(300)
            Assert.Equal(1, Imap.Logins)

            ' After 2 more seconds the RetryInterval has passed, so this call does retry and the
            ' responder sees a second login.
            Threading.Thread.Sleep(2000)
            Processor.CommenceOperations()
            TestRoot.WaitUntil(Function() Imap.Logins = 2)
            ' HasFailure only turns true after the second refusal, and the status still stays
            ' InProgress.
            TestRoot.WaitUntil(Function() Op.HasFailure)
            Assert.Equal(MigrationStatus.InProgress, Op.Status)
        End Using
    End Sub

    <Fact>
    Public Sub IncrementalMigrationStaysInProgressUntilItsInterval()
        Using Imap As New ImapResponder("secret")
            Dim Processor As MigrationQueueProcessor = Nothing
            Dim Op As MailboxMigrationOperation = StartProcessing(Imap.Port, "secret", Processor, Incremental:=True)

            ' An incremental migration reaches Progress 1.0 but stays InProgress instead of moving
            ' to Completed.
            TestRoot.WaitUntil(Function() Op.Progress = 1.0)
            Assert.Equal(MigrationStatus.InProgress, Op.Status)
            Assert.True(Op.LastAttemptTime > Date.Now.AddMinutes(-1))

            ' Still inside the 1 s IncrementalRetryInterval measured from LastAttemptTime, so no
            ' new login happens.
            Processor.CommenceOperations()
            Threading.Thread.Sleep(300)
            Assert.Equal(1, Imap.Logins)

            ' 300 ms plus 1000 ms is longer than the 1 s interval, so this call starts the next
            ' incremental pass.
            Threading.Thread.Sleep(1000)
            Processor.CommenceOperations()
            TestRoot.WaitUntil(Function() Op.Attempts > 1)
            Assert.Equal(2, Imap.Logins)
        End Using
    End Sub

    <Fact>
    Public Sub MailboxWithoutExecutableStrategyStaysQueued()
        Dim Processor As MigrationQueueProcessor = Nothing
        ' Port 0 saves no strategy, so the processor has nothing it can run; the 300 ms gives it
        ' time to act, yet the operation stays Queued with no strategy attached.
        Dim Op As MailboxMigrationOperation = StartProcessing(0, "secret", Processor)
        Threading.Thread.Sleep(300)
        Assert.Equal(MigrationStatus.Queued, Op.Status)
        Assert.Null(Op.OperationMigrationStrategy)
    End Sub
End Class
