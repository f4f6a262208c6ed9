Imports System.Threading

''' <summary>
''' Migrates mailboxes from an IMAP server as the mail server's administration program and its
''' migration service do: server strategy, model, queue and queue processor.
''' Arguments: server port postoffice mailbox:password [mailbox:password ...]
''' </summary>
Module Program
    Function Main(ByVal Args As String()) As Integer
        ' Four arguments are the minimum (server, port, postoffice and at least one
        ' mailbox:password pair). Usage errors exit with 2 and configuration errors with 1.
        If Args.Length < 4 Then
            Console.Error.WriteLine("usage: CylaTiaMigrationExample.exe server port postoffice mailbox:password [mailbox:password ...]")
            Return 2
        End If

        ' Val reads only the leading number, so "993" and "993x" both give 993, and a port with no
        ' leading digits gives 0.
        Dim Strategy As New IMAPMigrationStrategy With {.RemoteServerAddress = Args(0), .Port = CInt(Val(Args(1)))}
        Dim ErrorDescription As String = Nothing
        If Not Strategy.ValidateConfiguration(ErrorDescription) Then
            Console.Error.Write(ErrorDescription)
            Return 1
        End If
        ' The IMAP strategy is set and enabled on the shared server configuration before Serialise
        ' is called, so what Serialise writes carries both values.
        Dim ServerStrategy As MailboxMigrationStrategy = MigrationConfiguration.Instance.ServerMigrationStrategy
        ServerStrategy.MigrationStrategy = Strategy
        ServerStrategy.Enabled = True
        ServerStrategy.Serialise()

        Dim Model As New Model.MigrationModel
        Dim Postoffice As Model.Postoffice = Model.AddPostoffice(Args(2))
        For Each Account As String In Args.Skip(3)
            ' Each argument needs a colon, because without one Parts(1) does not exist and the
            ' loop throws. Any text after a second colon is not used.
            Dim Parts As String() = Account.Split(":"c)
            Postoffice.AddMailbox(Parts(0), Parts(1))
        Next

        Dim Queue As New MigrationQueue
        Queue.LoadFromStorage()
        Dim Processor As New MigrationQueueProcessor(Queue) With {.Enabled = True}

        ' The model is applied on a background worker. Blocking on this event makes sure that
        ' worker has finished before the queue is searched for the operations below.
        Dim Applied As New ManualResetEvent(False)
        Dim Worker As New ApplyMigrationModelWorker(Model, Queue)
        AddHandler Worker.RunWorkerCompleted, Sub(Sender, e) Applied.Set()
        Worker.RunWorkerAsync()
        Applied.WaitOne()

        Dim Operations = Postoffice.Mailboxes.Select(Function(m) Queue.FindMigrationOperation(Postoffice.Name, m.Name)).ToList()
        ' Polls every 100 ms until each operation has either completed or failed, and the
        ' processor is no longer running it.
        While Operations.Any(Function(o) (o.Status <> MigrationStatus.Completed AndAlso Not o.HasFailure) OrElse Processor.IsProcessingOperation(o.Id))
            Thread.Sleep(100)
        End While

        For Each Operation As MailboxMigrationOperation In Operations
            Console.WriteLine($"{Operation.Id}{vbTab}{Operation.Status}{vbTab}{Operation.Progress:P0}{vbTab}{Operation.FailureMessage}")
        Next
        ' Returns 0 once the wait ends even if some operations failed; failures show only in the
        ' last printed column.
        Return 0
    End Function
End Module
