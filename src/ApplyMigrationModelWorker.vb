' Pushes an in-memory migration model into the mail server on a background worker and queues each
' mailbox it reaches for data migration. For each postoffice it creates the postoffice and its
' domains. Then, for each mailbox, it creates a mailbox record, a login, address maps and a queued
' migration operation, and disposes each administration object in a Finally block. The constructor
' sets TotalWork to the total mailbox count, and the loop reports one unit of progress per queued
' mailbox. Cancellation is checked before each postoffice and each mailbox, so a cancelled run
' leaves the objects it already created in place.
Imports System.ComponentModel
Imports System.Collections.Concurrent

Imports PriraTo.Threading
Imports CylaTia.Migration.Model

Imports CylaTia.Administration

Public Class ApplyMigrationModelWorker
    Inherits BackgroundWorkerWithCancellationWait

    ''' <summary>
    ''' Set once by the constructor; Postoffices returns a copy, so the list walked below is a
    ''' snapshot taken when the loop starts.
    ''' </summary>
    Private Model As CylaTia.Migration.Model.MigrationModel
    Private Queue As MigrationQueue
    Public Sub ApplyMigrationModel()
        For Each Postoffice In Model.Postoffices
            ' Checked before any server object is created for the postoffice, so cancelling
            ' between postoffices creates nothing further.
            If CancellationPending Then Exit Sub
            Dim p = New CylaTia.Administration.Postoffice()
            Try
                p.Name = Postoffice.Name
                ' The postoffice name doubles as the account name, and every domain, mailbox,
                ' login and address map below uses it as its Account or Postoffice.
                p.Account = Postoffice.Name
                p.Status = 1
                p.AddPostoffice()
                ' A postoffice with no domains whose name looks like a domain, such as
                ' example.com, gets that name as its only domain. Domains returns a fresh copy on
                ' each read, so the added domain is included in the loop below and in the
                ' per-mailbox address maps.
                If Postoffice.Domains.Count = 0 And Postoffice.Name.Contains(".") Then
                    'add the postoffice name as a domain name
                    Postoffice.AddDomain(Postoffice.Name)
                End If

                For Each Domain In Postoffice.Domains
                    Dim d = New CylaTia.Administration.Domain()
                    Try
                        d.AccountName = Postoffice.Name
                        d.Status = 1
                        d.DomainName = Domain.Name
                        d.AddDomain()
                    Finally
                        If d IsNot Nothing Then d.Dispose()
                    End Try
                Next

                For Each Mailbox In Postoffice.Mailboxes

                    ' Exit For only leaves the mailbox loop; the Finally still disposes the
                    ' postoffice object, and the check at the top of the outer loop then exits the
                    ' Sub.
                    If CancellationPending Then Exit For
                    Dim mbx = New CylaTia.Administration.Mailbox()

                    Try
                        mbx.MailboxName = Mailbox.Name
                        mbx.Postoffice = Postoffice.Name
                        ' Enabled maps to status 1 and disabled to 0, the same mapping used for
                        ' the login status below.
                        If Mailbox.MailboxEnabled Then
                            mbx.Status = 1
                        Else
                            mbx.Status = 0
                        End If
                        mbx.RedirectAddress = Mailbox.RedirectionAddress
                        mbx.RedirectStatus = Mailbox.RedirectStatus
                        ' Passed through unchanged, including the model default of -1 when the
                        ' source set no quota.
                        mbx.Limit = Mailbox.DiskQuota
                        mbx.AddMailbox()
                    Finally
                        If mbx IsNot Nothing Then mbx.Dispose()
                    End Try


                    Dim l = New CylaTia.Administration.Login()
                    Try
                        l.Account = Postoffice.Name
                        l.Description = ""
                        l.Host = ""
                        l.LastAttempt = 0
                        l.LastSuccessfulLogin = 0
                        l.LoginAttempts = 0
                        l.Password = Mailbox.Password
                        l.Rights = Mailbox.MailboxType
                        l.UserName = Mailbox.Name & "@" & Postoffice.Name
                        If Mailbox.MailboxLoginEnabled Then
                            l.Status = 1
                        Else
                            l.Status = 0
                        End If

                        l.AddLogin()
                    Finally
                        If l IsNot Nothing Then
                            l.Dispose()
                        End If
                    End Try

                    'For each domain add an address map
                    For Each Domain In Postoffice.Domains
                        Dim am = New CylaTia.Administration.AddressMap()
                        Try
                            am.SourceAddress = "[SMTP:" & Mailbox.Name & "@" & Domain.Name & "]"
                            am.DestinationAddress = "[SF:" & Postoffice.Name & "/" & Mailbox.Name & "]"
                            am.Account = Postoffice.Name
                            am.Status = 1
                            am.Scope = ""
                            am.AddAddressMap()
                        Finally
                            If am IsNot Nothing Then
                                am.Dispose()
                            End If
                        End Try
                    Next

                    'add any AddressMaps supplied in the mailbox
                    Dim maps = Split(Mailbox.AddressMaps, ";")

                    ' AddressMaps is a semicolon-separated list; only entries containing [SMTP:
                    ' are added, and they are used verbatim as the source, so empty pieces and
                    ' other entries are skipped.
                    For Each map In maps
                        If map.Contains("[SMTP:") Then
                            Dim am = New CylaTia.Administration.AddressMap()
                            Try

                                am.SourceAddress = map
                                am.DestinationAddress = "[SF:" & Postoffice.Name & "/" & Mailbox.Name & "]"
                                am.Account = Postoffice.Name
                                am.Status = 1
                                am.Scope = ""
                                am.AddAddressMap()
                            Finally
                                If (am IsNot Nothing) Then
                                    am.Dispose()
                                End If
                            End Try

                        End If
                    Next

                    ' The operation carries the credentials for the later copy of mailbox data and
                    ' is queued only after the mailbox, login and maps exist.
                    Dim MigrationOperation As MailboxMigrationOperation = New MailboxMigrationOperation()

                    MigrationOperation.Postoffice = Postoffice.Name
                    MigrationOperation.Mailbox = Mailbox.Name
                    MigrationOperation.Password = Mailbox.Password
                    MigrationOperation.Username = Mailbox.Username
                    MigrationOperation.OperationMigrationStrategy = Nothing
                    Queue.QueueMailboxForMigration(MigrationOperation)
                    ' One unit per mailbox, matching the per-mailbox count summed into TotalWork
                    ' by the constructor.
                    IncrementProgress(Nothing)
                Next
            Finally
                If p IsNot Nothing Then p.Dispose()
            End Try
        Next




    End Sub

    ''' <summary>
    ''' Runs on the worker thread; the DoWorkEventArgs are not used.
    ''' </summary>
    Protected Overrides Sub Work(e As System.ComponentModel.DoWorkEventArgs)
        ApplyMigrationModel()
    End Sub

    Sub New(ByVal Model As MigrationModel, ByVal Queue As MigrationQueue)
        Me.Model = Model
        Me.Queue = Queue
        WorkerReportsProgress = True
        ' Counted once here, so the progress total reflects the model as it stood at construction.
        TotalWork = 0
        For Each PostOffice In Model.Postoffices
            TotalWork += PostOffice.Mailboxes.Count
        Next


    End Sub
End Class
