''' <summary>
''' Runs one queued mailbox through the IMAP migration engine with its strategy's settings.
''' </summary>
Public Class IMAPMigrationStrategyWorker
    Inherits MigrationStrategyWorker

    ''' <summary>
    ''' Held by reference, so its settings are read when MigrateMailbox runs, not at construction.
    ''' </summary>
    Private ReadOnly Strategy As IMAPMigrationStrategy

    Public Sub New(ByVal MailboxOperation As MailboxMigrationOperation, ByVal Strategy As IMAPMigrationStrategy)
        MyBase.New(MailboxOperation)
        Me.Strategy = Strategy
    End Sub

    Protected Overrides Sub MigrateMailbox(ByVal MailboxOperation As MailboxMigrationOperation)
        ' Server settings come from the strategy, and account and credentials from the queued
        ' operation. The engine takes both booleans as 1 or 0.
        MailboxFolderMigration.ImportIMAPMailbox(Strategy.RemoteServerAddress, Strategy.Port, MailboxOperation.Mailbox, MailboxOperation.Postoffice,
                                                 MailboxOperation.Username, MailboxOperation.Password, If(Strategy.UseSSL, 1, 0), If(Strategy.Incremental, 1, 0))
    End Sub
End Class
