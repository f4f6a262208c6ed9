''' <summary>
''' Migrates a mailbox from a remote IMAP server through the mail server's IMAP migration engine.
''' </summary>
Public Class IMAPMigrationStrategy
    Inherits RemoteServerMigrationStrategy

    Public Overrides ReadOnly Property Name As String
        Get
            Return "IMAP"
        End Get
    End Property

    Public Overrides ReadOnly Property Executable As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function GetExecutionWorker(ByVal MailboxOperation As MailboxMigrationOperation) As MigrationStrategyWorker
        Return New IMAPMigrationStrategyWorker(MailboxOperation, Me)
    End Function
End Class
