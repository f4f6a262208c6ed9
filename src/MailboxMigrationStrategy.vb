Option Explicit On

Imports System.Xml.Serialization

''' <summary>
''' Encapsulates the migration strategy used for a mailbox, or a derived strategy for a
''' postoffice or server.
''' 
''' The strategy will define whether to include this mailbox in a migration operation,
''' and what strategy to use for retrieval after the mailbox is inlcuded.
''' </summary>
Public Class MailboxMigrationStrategy

    ''' <summary>
    ''' Raised when the object has been serialised
    ''' </summary>
    Public Event Serialised(ByVal Sender As MailboxMigrationStrategy)

    ''' <summary>
    ''' The postoffice the mailbox strategy is applied to
    ''' </summary>
    Private _Postoffice As String

    ''' <summary>
    ''' The mailbox the strategy is applied to
    ''' </summary>
    Private _Mailbox As String

    ''' <summary>
    ''' The postoffice identifier used for the server scoped strategy
    ''' </summary>
    Public Const ServerScopeId As String = "$any"

    ''' <summary>
    ''' Whether the strategy is active
    ''' </summary>
    Private _Enabled As Boolean = False

    ''' <summary>
    ''' Detemine the scope of mailboxes affected by this configuration
    ''' </summary>
    Public ReadOnly Property Scope() As MigrationScope
        Get
            ' "$any" means server scope whatever Mailbox holds. Otherwise a non-empty mailbox
            ' gives Mailbox scope. For example, ("sales", "") is Postoffice scope and
            ' ("sales", "user1") is Mailbox scope.
            Dim ReturnValue As MigrationScope = MigrationScope.Server

            ' VB string comparison treats Nothing as "", so a Nothing postoffice is not the
            ' server id.
            If Me.Postoffice <> ServerScopeId Then
                If (String.IsNullOrEmpty(Me.Mailbox) = False) Then
                    ReturnValue = MigrationScope.Mailbox
                Else
                    ReturnValue = MigrationScope.Postoffice
                End If
            End If

            Return ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the postoffice.
    ''' </summary>
    Public Property Postoffice() As String
        Get
            Return Me._Postoffice
        End Get
        Set(ByVal value As String)
            Me._Postoffice = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the mailbox.
    ''' </summary>
    Public Property Mailbox() As String
        Get
            Return Me._Mailbox
        End Get
        Set(ByVal value As String)
            Me._Mailbox = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the strategy is enabled.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Return Me._Enabled
        End Get
        Set(ByVal value As Boolean)
            Me._Enabled = value
        End Set
    End Property

    Private _MigrationStrategy As MigrationStrategy

    ''' <summary>
    ''' Gets or sets the implemented strategy
    ''' </summary>
    Public Property MigrationStrategy() As MigrationStrategy
        Get
            Return _MigrationStrategy
        End Get
        Set(ByVal value As MigrationStrategy)
            _MigrationStrategy = value
        End Set
    End Property

    Private _SourceDescription As String

    ''' <summary>
    ''' Gets or sets a human readable description that indicates the provider type
    ''' for this strategy. 
    ''' </summary>
    ''' <remarks>Note that the actual provider is contained within the strategy</remarks>
    Public Property SourceDescription() As String
        Get
            Return _SourceDescription
        End Get
        Set(ByVal value As String)
            _SourceDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Duplicates this migration strategy
    ''' </summary>
    Public Function Clone(Optional ByVal PostofficeName As String = "$any",
                          Optional ByVal MailboxName As String = "") As MailboxMigrationStrategy
        ' Only the names, Enabled and a clone of MigrationStrategy are carried over.
        ' SourceDescription is not copied, and the file path is worked out from the new names.
        Dim Cloned As New MailboxMigrationStrategy

        Cloned.Postoffice = PostofficeName
        Cloned.Mailbox = MailboxName
        Cloned.Enabled = Me.Enabled

        If Not Me.MigrationStrategy Is Nothing Then
            Cloned.MigrationStrategy = Me.MigrationStrategy.Clone
        End If

        Return Cloned
    End Function

    ''' <summary>
    ''' Raises the Serialised event
    ''' </summary>
    Protected Sub RaiseSerialised()
        RaiseEvent Serialised(Me)
    End Sub

    ''' <summary>
    ''' Serialises this object and records it on the file system
    ''' </summary>
    Public Sub Serialise()
        ' FileMode.Create truncates any existing file. FileShare.None blocks other readers
        ' until the stream is closed, and only then is Serialised raised.
        Using objStream As System.IO.FileStream = Me.SerialisationFile.Open(IO.FileMode.Create, System.IO.FileAccess.Write, IO.FileShare.None)
            Serialiser.Serialize(objStream, Me)
        End Using

        RaiseSerialised()
    End Sub

    ''' <summary>
    ''' Removes the serialisation from the file system
    ''' </summary>
    Public Sub RemoveSerialisation()
        ' FileInfo.Delete does nothing when the file is already gone.
        Me.SerialisationFile.Delete()
    End Sub

    ''' <summary>
    ''' Returns Nothing when no file exists for the scope. An unreadable file instead gives a
    ''' new default strategy, which is disabled.
    ''' </summary>
    Public Shared Function GetConfiguration(Optional ByVal Postoffice As String = "$any",
                                            Optional ByVal Mailbox As String = "") As MailboxMigrationStrategy
        Dim ReturnValue As MailboxMigrationStrategy = Nothing

        Dim ConfigurationFile As System.IO.FileInfo = GetSerialisationFile(Postoffice, Mailbox)

        If (ConfigurationFile.Exists) Then
            ReturnValue = Deserialise(ConfigurationFile)

            If (ReturnValue Is Nothing) Then
                ReturnValue = New MailboxMigrationStrategy
            End If

            ' The names come from the arguments, which also picked the file, not from the file
            ' contents.
            ReturnValue._Postoffice = Postoffice
            ReturnValue._Mailbox = Mailbox
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Never returns Nothing. The fallback is a disabled server strategy that is not written to
    ''' disk.
    ''' </summary>
    Public Shared Function GetServerScopeConfiguration() As MailboxMigrationStrategy
        Dim ServerConfiguration As MailboxMigrationStrategy = GetConfiguration(ServerScopeId)
        If ServerConfiguration Is Nothing Then
            ServerConfiguration = New MailboxMigrationStrategy
            ServerConfiguration.Postoffice = ServerScopeId
        End If

        Return ServerConfiguration
    End Function

    Public Shared Function Deserialise(ByVal File As System.IO.FileInfo) As MailboxMigrationStrategy
        Dim ReturnValue As MailboxMigrationStrategy = Nothing
        ' Only failures during deserialisation are swallowed and give Nothing. Opening the
        ' file can still throw.
        Using objStream As System.IO.FileStream = File.OpenRead
            Try
                ReturnValue = CType(Serialiser.Deserialize(objStream), MailboxMigrationStrategy)
            Catch ex As Exception
            End Try
        End Using

        Return ReturnValue
    End Function

    Public Shared ReadOnly Property Serialiser() As XmlSerializer
        Get
            ' Built once on first use. The implementation types known at that moment are
            ' passed so MigrationStrategy subclasses can be written and read polymorphically.
            If (_Serialiser Is Nothing) Then
                ' Loading all properties of the potential types
                Dim ImplementationTypes As Type() = Global.CylaTia.Migration.MigrationStrategy.GetImplementations.ToArray

                _Serialiser = New XmlSerializer(GetType(MailboxMigrationStrategy), ImplementationTypes)
            End If

            Return _Serialiser
        End Get
    End Property

    ''' <summary>
    ''' Instances come only from the shared factory methods, Clone and deserialisation.
    ''' </summary>
    Private Sub New()

    End Sub

    Private Shared _Serialiser As System.Xml.Serialization.XmlSerializer

    Private _SerialisationFile As System.IO.FileInfo

    ''' <summary>
    ''' Gets the file containing the serialised representation of this object
    ''' </summary>
    Public ReadOnly Property SerialisationFile() As IO.FileInfo
        Get
            ' The path is fixed at first access. Changing Postoffice or Mailbox afterwards
            ' does not move the file.
            If Me._SerialisationFile Is Nothing Then
                Me._SerialisationFile = GetSerialisationFile(Me.Postoffice, Me.Mailbox)
            End If

            Return Me._SerialisationFile
        End Get
    End Property

    ''' <summary>
    ''' Gets the file that is used to store the serialised representation of the object
    ''' </summary>
    Public Shared Function GetSerialisationFile(Optional ByVal Postoffice As String = "$any",
                                                 Optional ByVal Mailbox As String = "") As System.IO.FileInfo
        Dim LocalName As String = String.Format(IIf(String.IsNullOrEmpty(Mailbox), "{0}.xml", "{1}@{0}.xml"), Postoffice, Mailbox)
        Return New System.IO.FileInfo(System.IO.Path.Combine(MigrationQueue.MigrationStateDirectory.FullName, LocalName))
    End Function
End Class
