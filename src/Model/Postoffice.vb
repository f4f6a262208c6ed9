' In-memory description of what to migrate: a model holds postoffices, and each postoffice holds
' domains and mailboxes with their settings. Collections are exposed only as copies, so entries
' are added through the Add methods, while the returned items are the shared instances.
Namespace Model
Public Class Mailbox
    Property Name As String
    Property Password As String
    Property Username As String
    Property EmailAddress As String
    Property AddressMaps As String
    ''' <summary>
    ''' These defaults apply when a source sets nothing: quota -1, mailbox and login enabled, type
    ''' USER and redirect status 0.
    ''' </summary>
    Property DiskQuota As Long = -1
    Property MailboxEnabled As Boolean = True
    Property MailboxLoginEnabled As Boolean = True
    Property FriendlyName As String
    Property MailboxType As String = "USER"
    Property RedirectStatus As Integer = 0
    Property RedirectionAddress As String
    Sub New(ByVal Name As String, ByVal Password As String)
        Me.Name = Name
        Me.Password = Password
    End Sub
End Class


Public Class MigrationModel
    Private _Postoffices As List(Of Postoffice) = New List(Of Postoffice)
    Public ReadOnly Property Postoffices As List(Of Postoffice)
        Get
            ' A new list over the same Postoffice objects; adding to it leaves the model
            ' unchanged, but editing an item changes it.
            Return New List(Of Postoffice)(_Postoffices)
        End Get
    End Property

    Public Function AddPostoffice(ByVal Name As String) As Postoffice
        Dim po = New Postoffice(Name)
        AddPostoffice(po)
        Return po
    End Function
    Public Sub AddPostoffice(ByVal Postoffice As Postoffice)
        ' No duplicate check is made, so two postoffices with one name are both kept and both
        ' applied.
        _Postoffices.Add(Postoffice)
    End Sub
End Class

Public Class Domain

    Public Property Name() As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal sDomainName As String)

        Name = sDomainName

    End Sub
End Class

Public Class Postoffice

    Property Name As String
    Private _Mailboxes As List(Of Mailbox) = New List(Of Mailbox)
    Private _Domains As List(Of Domain) = New List(Of Domain)
    Sub New(ByVal Name As String)
        Me.Name = Name
    End Sub
    Public ReadOnly Property Mailboxes As List(Of Mailbox)
        Get
            Return New List(Of Mailbox)(_Mailboxes)
        End Get
    End Property
    Public Function AddMailbox(ByVal Name As String, ByVal Password As String) As Mailbox
        Dim mbx = New Mailbox(Name, Password)
        _Mailboxes.Add(mbx)
        Return mbx
    End Function


    Public ReadOnly Property Domains As List(Of Domain)
        Get
            Return New List(Of Domain)(_Domains)
        End Get
    End Property
    ''' <summary>
    ''' Returns the new domain and, like AddMailbox, appends it without checking for an existing
    ''' name.
    ''' </summary>
    Public Function AddDomain(ByVal Name As String) As Domain
        Dim dom = New Domain(Name)
        _Domains.Add(dom)
        Return dom
    End Function
End Class

End Namespace
