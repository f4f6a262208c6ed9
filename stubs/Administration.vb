' Plain stand-in for the mail server's administration API, a host program that is not rebuilt
' here: each Add... appends one tab-separated record to <CLASS>.TAB in the configuration folder.
Imports System.IO

Namespace CylaTia.Administration

    Public MustInherit Class AdministrationRecord
        Implements IDisposable

        Protected Sub AppendRecord(ParamArray Fields As Object())
            Dim TableFile As String = Path.Combine(GetMailConfigDirectory(""), Me.GetType().Name.ToUpperInvariant() & ".TAB")
            SyncLock GetType(AdministrationRecord)
                File.AppendAllText(TableFile, String.Join(vbTab, Fields) & vbCrLf)
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Postoffice
        Inherits AdministrationRecord
        Public Property Name As String
        Public Property Account As String
        Public Property Status As Integer

        Public Sub AddPostoffice()
            AppendRecord(Name, Account, Status)
        End Sub
    End Class

    Public Class Domain
        Inherits AdministrationRecord
        Public Property AccountName As String
        Public Property Status As Integer
        Public Property DomainName As String

        Public Sub AddDomain()
            AppendRecord(DomainName, AccountName, Status)
        End Sub
    End Class

    Public Class Mailbox
        Inherits AdministrationRecord
        Public Property MailboxName As String
        Public Property Postoffice As String
        Public Property Status As Integer
        Public Property RedirectAddress As String
        Public Property RedirectStatus As Integer
        Public Property Limit As Long

        Public Sub AddMailbox()
            AppendRecord(MailboxName, Postoffice, Status, RedirectAddress, RedirectStatus, Limit)
        End Sub
    End Class

    Public Class Login
        Inherits AdministrationRecord
        Public Property Account As String
        Public Property Description As String
        Public Property Host As String
        Public Property LastAttempt As Long
        Public Property LastSuccessfulLogin As Long
        Public Property LoginAttempts As Integer
        Public Property Password As String
        Public Property Rights As String
        Public Property UserName As String
        Public Property Status As Integer

        Public Sub AddLogin()
            AppendRecord(UserName, Password, Account, Rights, Status, Description, Host, LastAttempt, LastSuccessfulLogin, LoginAttempts)
        End Sub
    End Class

    Public Class AddressMap
        Inherits AdministrationRecord
        Public Property SourceAddress As String
        Public Property DestinationAddress As String
        Public Property Account As String
        Public Property Status As Integer
        Public Property Scope As String

        Public Sub AddAddressMap()
            AppendRecord(SourceAddress, DestinationAddress, Account, Status, Scope)
        End Sub
    End Class

End Namespace
