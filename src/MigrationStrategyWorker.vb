' Base background worker that migrates one mailbox operation, leaving the actual copy to
' MigrateMailbox in subclasses. The operation is fixed in the constructor and exposed as
' MailboxOperation and Id. Any failure text is stored on the operation before the exception
' propagates. A shared helper builds the path of the per-mailbox flag file.
Imports System.ComponentModel
Imports System.Collections.Concurrent

Imports PriraTo.Threading
Imports CylaTia.Migration.Model
Imports CylaTia.Administration

Public MustInherit Class MigrationStrategyWorker
    Inherits QueueProcessingWorker

    Protected MustOverride Sub MigrateMailbox(ByVal MailboxOperation As MailboxMigrationOperation)
    Private _MailboxOperation As MailboxMigrationOperation


    Public Sub MigrateMailboxAsync()
        RunWorkerAsync(MailboxOperation)
    End Sub

    Public ReadOnly Property MailboxOperation As MailboxMigrationOperation
        Get
            Return _MailboxOperation
        End Get
    End Property

    Public Overrides ReadOnly Property Id As String
        Get
            ' Delegates to the operation, so the worker's identity is the operation's Id.
            Return MailboxOperation.Id
        End Get
    End Property

    Protected Overrides Sub Work(ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            MigrateMailbox(MailboxOperation)
        Catch ex As Exception
            ' Stored before rethrowing so the operation keeps the full failure text even though
            ' the exception still propagates.
            MailboxOperation.FailureMessage = ex.ToString
            Throw ex
        End Try
    End Sub

    Public Sub New(ByVal MailboxOperation As MailboxMigrationOperation)
        _MailboxOperation = MailboxOperation
        WorkerReportsProgress = True

    End Sub
    Public Shared Function GetMigrationFlagFileName(ByVal Postoffice As String, ByVal Mailbox As String) As String

        Dim FileName As String = CylaTia.Administration.modConfig.GetMailConfigDirectory("")
        FileName += "\Migrate"
        Try
            IO.Directory.CreateDirectory(FileName)
        Catch ex As Exception

        End Try

        If String.IsNullOrEmpty(Postoffice) Or Mailbox.Contains("@") Then
            FileName += "\" & Mailbox
        Else
            FileName += "\" & Mailbox
            FileName += "@"
            FileName += Postoffice
        End If


        FileName += ".txt"

        Return FileName
    End Function

End Class
