' Holds one mailbox's migration settings and progress, stored as an XML file named after Id inside
' a directory that MigrationQueue chooses from the current Status. Paired Raw properties carry the
' stored values, while the visible properties add defaults: the email address falls back to
' Mailbox@Postoffice and the username to the email address. Serialise and DeleteSerialisation hold
' the item's lock file in exclusive mode, and Deserialise holds it in shared mode, while they
' touch the file. Status is not stored in the file, and because the directory depends on Status,
' DeleteSerialisation has to run before Status changes to remove the copy in the old directory.
Imports System
Imports System.IO
Imports System.Xml.Serialization
Imports PriraTo.Threading
Imports CylaTia.Administration.Migration
Imports System.ComponentModel


<DefaultProperty("Mailbox")>
Public Class MailboxMigrationOperation

    Private _EmailAddress As String
    Private _Username As String
    Private _LastAttemptTime As DateTime = DateTime.MinValue
    Private _Attempts As Integer = 0
    Private _LastFailureTime As DateTime = DateTime.MinValue

    <Category("General")>
    <Description("The name of the postoffice to which the mailbox to be migrated belongs.")>
    Public Property Postoffice As String

    <Category("General")>
    <Description("The name of the mailbox to be migrated.")>
    Public Property Mailbox As String

    <XmlIgnore>
    <Category("General")>
    <Description("The email address associated with the mailbox.")>
    Public Property EmailAddress As String
        Get
            ' An empty stored address falls back to Mailbox@Postoffice, so mailbox "sales" in
            ' postoffice "main" gives "sales@main".
            Return IIf(String.IsNullOrEmpty(EmailAddressRaw), $"{Mailbox}@{Postoffice}", EmailAddressRaw)
        End Get
        Set(value As String)
            EmailAddressRaw = value
        End Set
    End Property

    ''' <summary>
    ''' Only this form is written to XML under "EmailAddress", so a derived default is never stored
    ''' and is worked out again after loading.
    ''' </summary>
    <Browsable(False)>
    <XmlElement("EmailAddress")>
    Public Property EmailAddressRaw As String
        Get
            Return _EmailAddress
        End Get
        Set(value As String)
            _EmailAddress = value
        End Set
    End Property

    <Category("General")>
    <Description("The login username associated with the mailbox.")>
    <XmlIgnore>
    Public Property Username As String
        Get
            ' Falls back to EmailAddress, which may itself be the derived Mailbox@Postoffice.
            Return (IIf(String.IsNullOrEmpty(_Username), EmailAddress, _Username))
        End Get
        Set(value As String)
            _Username = value
        End Set
    End Property

    ''' <summary>
    ''' Stored form of the username; an empty value keeps the fallback to EmailAddress after
    ''' loading.
    ''' </summary>
    <Browsable(False)>
    <XmlElement("Username")>
    Public Property UsernameRaw As String
        Get
            Return _Username
        End Get
        Set(value As String)
            _Username = value
        End Set
    End Property

    <Category("General")>
    <Description("The password associated with the mailbox.")>
    Public Property Password As String

    ''' <summary>
    ''' Not written to XML; the directory that holds the file stands for the status instead.
    ''' </summary>
    <Browsable(False)>
    <XmlIgnore>
    Public Property Status As MigrationStatus = MigrationStatus.None

    <Browsable(False)>
    Public Property Progress As Double

    <Browsable(False)>
    <XmlIgnore>
    Public Property LastAttemptTime As DateTime
        Get
            ' Before any attempt this reads DateTime.MinValue, whatever time is stored.
            Return (IIf(_Attempts > 0, _LastAttemptTime, DateTime.MinValue))
        End Get
        Set(value As DateTime)
            ' Each assignment counts one attempt, so setting this property is how an attempt is
            ' recorded.
            _Attempts += 1
            _LastAttemptTime = value
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property Attempts As Integer
        Get
            Return (_Attempts)
        End Get
    End Property

    ''' <summary>
    ''' The stored time and count are read back as they are, so reading a file counts no attempt.
    ''' </summary>
    <Browsable(False)>
    <XmlElement("LastAttemptTime")>
    Public Property LastAttemptTimeRaw As DateTime
        Get
            Return _LastAttemptTime
        End Get
        Set(value As DateTime)
            _LastAttemptTime = value
        End Set
    End Property

    <Browsable(False)>
    <XmlElement("Attempts")>
    Public Property AttemptsRaw As Integer
        Get
            Return _Attempts
        End Get
        Set(value As Integer)
            _Attempts = value
        End Set
    End Property

    Public ReadOnly Property TimeSinceLastAttempt As TimeSpan
        Get
            ' With no attempts this is TimeSpan.MaxValue, larger than any real interval.
            Return (CType(IIf(_Attempts > 0, DateTime.Now - LastAttemptTime, TimeSpan.MaxValue), TimeSpan))
        End Get
    End Property

    <BrowsableAttribute(False)>
    <XmlElement("MigrationSettings")>
    Public Property OperationMigrationStrategy As IMAPMigrationStrategy

    <Browsable(False)>
    Public Property FailureMessage As String

    <Browsable(False)>
    Public Property LastFailureTime As DateTime
        Get
            ' A failure time is reported only while FailureMessage is non-empty; clearing the
            ' message hides the stored time without erasing it.
            Return (IIf(HasFailure, _LastFailureTime, DateTime.MinValue))
        End Get
        Set(value As DateTime)
            _LastFailureTime = value
        End Set
    End Property


    Public ReadOnly Property TimeSinceLastFailure As TimeSpan
        Get
            ' Likewise TimeSpan.MaxValue while there is no failure message.
            Return (CType(IIf(HasFailure, DateTime.Now - LastFailureTime, TimeSpan.MaxValue), TimeSpan))
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property HasFailure As Boolean
        Get
            Return (Not String.IsNullOrEmpty(FailureMessage))
        End Get
    End Property

    Public Sub Serialise()

        Dim oXmlSerialiser As XmlSerializer = New XmlSerializer(GetType(MailboxMigrationOperation))

        Dim oStatusDirectory As DirectoryInfo = MigrationQueue.GetMigrationStatusDirectory(Status)

        ' The lock is held for the whole write, and FileMode.Create truncates any earlier copy so
        ' the file holds only this serialisation.
        Using MigrationLockFile As FileLockAcquirer = New FileLockAcquirer(MigrationQueue.GetMigrationLockFile(Id, Status), AcquisitionMode.Exclusive, -1)
            Using oOutputFileStream As FileStream = File.Open(Path.Combine(oStatusDirectory.FullName, SerialisationFileName), FileMode.Create, FileAccess.Write)
                oXmlSerialiser.Serialize(oOutputFileStream, Me)
            End Using
        End Using

    End Sub

    Public Shared Function Deserialise(ByVal Id As String, ByVal Status As MigrationStatus) As MailboxMigrationOperation

        Dim oMigrationOperation As MailboxMigrationOperation

        Dim oXmlSerialiser As XmlSerializer = New XmlSerializer(GetType(MailboxMigrationOperation))

        ' The file and its lock are located from the given Id and Status in the same way Serialise
        ' finds them.
        Dim oSerialisationFile As FileInfo = GetSerialisationFile(Id, Status)

        Using oMigrationLockFile As FileLockAcquirer = New FileLockAcquirer(MigrationQueue.GetMigrationLockFile(Id, Status), AcquisitionMode.[Shared], -1)
            Using oInputFileStream As FileStream = oSerialisationFile.OpenRead
                ' Status on the returned object is not read from the file and stays None.
                oMigrationOperation = CType(oXmlSerialiser.Deserialize(oInputFileStream), MailboxMigrationOperation)
            End Using
        End Using

        Return (oMigrationOperation)

    End Function

    Private ReadOnly Property SerialisationFileName As String
        Get
            Return (GetSerialisationFileName(Id))
        End Get
    End Property

    Private Shared Function GetSerialisationFileName(ByVal Id As String) As String
        Return ($"{Id}.xml")
    End Function


    Public Sub DeleteSerialisation()

        Dim oStatusDirectory As DirectoryInfo = MigrationQueue.GetMigrationStatusDirectory(Status)

        Using MigrationLockFile As FileLockAcquirer = New FileLockAcquirer(MigrationQueue.GetMigrationLockFile(Id, Status), AcquisitionMode.Exclusive, -1)
            File.Delete(Path.Combine(oStatusDirectory.FullName, SerialisationFileName))
        End Using

    End Sub

    <Browsable(False)>
    <XmlIgnore>
    Public ReadOnly Property Id As String
        Get
            ' Id is derived, so changing Mailbox or Postoffice changes the file name and lock used
            ' from then on.
            Return ($"{Mailbox}@{Postoffice}")
        End Get
    End Property

    Private Shared Function GetSerialisationFile(ByVal Id As String, ByVal Status As MigrationStatus) As FileInfo
        Dim oStatusDirectory As DirectoryInfo = MigrationQueue.GetMigrationStatusDirectory(Status)

        Return (New FileInfo(Path.Combine(oStatusDirectory.FullName, GetSerialisationFileName(Id))))
    End Function

    <Browsable(False)>
    Public Property StrategyName As String
End Class
