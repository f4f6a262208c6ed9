Imports System.IO
Imports System.Threading
Imports Xunit

Public Class ApplyMigrationModelTests
    Public Sub New()
        TestRoot.Ensure()
    End Sub

    ''' <summary>
    ''' The table files are only appended to and are shared by all tests, so assertions look for
    ''' records with unique names rather than counting lines.
    ''' </summary>
    Private Shared Function Records(ByVal Table As String) As String()
        Return File.ReadAllLines(Path.Combine(CylaTia.Administration.GetMailConfigDirectory(""), Table & ".TAB"))
    End Function

    <Fact>
    Public Sub ModelIsAppliedToTheServerAndQueued()
        ' One postoffice name has a dot and the other has none. The records below expect the
        ' dotted name itself as a domain, while the plain name gets only the domain added
        ' explicitly for it.
        Dim Dotted As String = TestRoot.UniqueName("apply") & ".example"
        Dim Sales As String = TestRoot.UniqueName("sales")
        Dim Model As New Model.MigrationModel
        Dim First As Model.Postoffice = Model.AddPostoffice(Dotted)
        Dim Anna As Model.Mailbox = First.AddMailbox("anna", "pw1")
        Anna.MailboxLoginEnabled = False
        Anna.DiskQuota = 1000
        Anna.MailboxType = "ADMIN"
        Anna.Username = "anna.login"
        Anna.AddressMaps = "x;[SMTP:alias@other.org]"
        Dim Ben As Model.Mailbox = First.AddMailbox("ben", "pw2")
        Ben.RedirectStatus = 1
        Ben.RedirectionAddress = "ben@other.org"
        Dim Second As Model.Postoffice = Model.AddPostoffice(Sales)
        Second.AddDomain(Sales & ".org")
        Second.AddMailbox("carl", "pw3").MailboxEnabled = False

        Dim Queue As New MigrationQueue
        Dim Worker As New ApplyMigrationModelWorker(Model, Queue)
        Dim Progress As New Concurrent.ConcurrentBag(Of Integer)
        Dim Done As New ManualResetEvent(False)
        Dim Failure As Exception = Nothing
        AddHandler Worker.ProgressChanged, Sub(s, e) Progress.Add(e.ProgressPercentage)
        AddHandler Worker.RunWorkerCompleted, Sub(s, e)
                                                  Failure = e.Error
                                                  Done.Set()
                                              End Sub
        Worker.RunWorkerAsync()
        Assert.True(Done.WaitOne(20000))
        Assert.Null(Failure)
        ' Progress events are raised asynchronously and may arrive after RunWorkerCompleted and
        ' out of order, hence the bag, the wait and the sort. Three mailboxes give integer
        ' percentages 100\3=33, 200\3=66 and 300\3=100.
        TestRoot.WaitUntil(Function() Progress.Count = 3)
        Assert.Equal({33, 66, 100}, Progress.OrderBy(Function(p) p))

        Assert.Contains($"{Dotted}{vbTab}{Dotted}{vbTab}1", Records("POSTOFFICE"))
        Assert.Contains($"{Sales}{vbTab}{Sales}{vbTab}1", Records("POSTOFFICE"))
        Assert.Contains($"{Dotted}{vbTab}{Dotted}{vbTab}1", Records("DOMAIN"))
        Assert.Contains($"{Sales}.org{vbTab}{Sales}{vbTab}1", Records("DOMAIN"))
        Assert.DoesNotContain($"{Sales}{vbTab}{Sales}{vbTab}1", Records("DOMAIN"))
        ' Mailbox fields are name, postoffice, status, redirect address, redirect status and
        ' limit. Anna's DiskQuota becomes the limit 1000, ben without a quota gets -1, and carl,
        ' disabled, gets status 0.
        Assert.Contains($"anna{vbTab}{Dotted}{vbTab}1{vbTab}{vbTab}0{vbTab}1000", Records("MAILBOX"))
        Assert.Contains($"ben{vbTab}{Dotted}{vbTab}1{vbTab}ben@other.org{vbTab}1{vbTab}-1", Records("MAILBOX"))
        Assert.Contains($"carl{vbTab}{Sales}{vbTab}0{vbTab}{vbTab}0{vbTab}-1", Records("MAILBOX"))
        ' Logins are named mailbox@postoffice rather than by the model's Username, which goes to
        ' the queued operation instead. MailboxType gives the rights (USER when unset), and
        ' MailboxLoginEnabled=False gives status 0; StartsWith leaves the later fields unchecked.
        Assert.Contains(Records("LOGIN"), Function(r) r.StartsWith($"anna@{Dotted}{vbTab}pw1{vbTab}{Dotted}{vbTab}ADMIN{vbTab}0{vbTab}"))
        Assert.Contains(Records("LOGIN"), Function(r) r.StartsWith($"carl@{Sales}{vbTab}pw3{vbTab}{Sales}{vbTab}USER{vbTab}1{vbTab}"))
        Dim Maps As String() = Records("ADDRESSMAP")
        ' Each map points an SMTP address at the folder [SF:postoffice/mailbox], with status 1 and
        ' an empty last field. Carl's address uses the domain added for his postoffice.
        Assert.Contains($"[SMTP:anna@{Dotted}]{vbTab}[SF:{Dotted}/anna]{vbTab}{Dotted}{vbTab}1{vbTab}", Maps)
        Assert.Contains($"[SMTP:alias@other.org]{vbTab}[SF:{Dotted}/anna]{vbTab}{Dotted}{vbTab}1{vbTab}", Maps)
        Assert.Contains($"[SMTP:carl@{Sales}.org]{vbTab}[SF:{Sales}/carl]{vbTab}{Sales}{vbTab}1{vbTab}", Maps)
        ' Four maps in all target these two postoffices, three of them matched above.
        Assert.Equal(4, Maps.Count(Function(m) m.Contains($"[SF:{Dotted}/") OrElse m.Contains($"[SF:{Sales}/")))

        Dim Queued As MailboxMigrationOperation = Queue.FindMigrationOperation(Dotted, "anna")
        Assert.Equal(MigrationStatus.Queued, Queued.Status)
        Assert.Equal("pw1", Queued.Password)
        Assert.Equal("anna.login", Queued.Username)
        Assert.NotNull(Queue.FindMigrationOperation(Sales, "carl"))
    End Sub

    <Fact>
    Public Sub CancelledRunStopsBeforeTheNextMailboxAndPostoffice()
        Dim First As String = TestRoot.UniqueName("cancel")
        Dim Second As String = TestRoot.UniqueName("skipped")
        Dim Model As New Model.MigrationModel
        Model.AddPostoffice(First).AddMailbox("anna", "pw")
        Model.Postoffices(0).AddMailbox("ben", "pw")
        Model.AddPostoffice(Second).AddMailbox("carl", "pw")

        Dim Queue As New MigrationQueue
        Dim Worker As New ApplyMigrationModelWorker(Model, Queue) With {.WorkerSupportsCancellation = True}
        AddHandler Queue.MailboxQueuedForMigration, Sub(s, o) Worker.CancelAsync()
        ' This is called directly rather than through RunWorkerAsync, so the cancel raised when
        ' the first mailbox is queued is seen on this same thread before ben. CancelAsync needs
        ' WorkerSupportsCancellation, which is set above.
        Worker.ApplyMigrationModel()

        Assert.NotNull(Queue.FindMigrationOperation(First, "anna"))
        Assert.Null(Queue.FindMigrationOperation(First, "ben"))
        Assert.DoesNotContain(Records("POSTOFFICE"), Function(r) r.StartsWith(Second))
        ' Neither ben's mailbox record nor the second postoffice is written, so cancelling stops
        ' record creation as well as queueing.
        Assert.DoesNotContain(Records("MAILBOX"), Function(r) r.StartsWith("ben" & vbTab & First))
    End Sub
End Class
