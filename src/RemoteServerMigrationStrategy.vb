' Shared settings and checks for migration strategies that pull mail from a remote server:
' address, port, SSL and incremental mode. The attributes group, label and describe the properties
' for a property-grid style editor. Copying and validation handle these common settings first,
' then call overridable hooks so that protocol-specific subclasses add their own.
Imports System.Text
Imports System.ComponentModel

Public MustInherit Class RemoteServerMigrationStrategy
    Inherits MigrationStrategy
    Private _RemoteServerAddress As String

    <DisplayName("Server Address")> _
    <Description("The address of the remote server from which the mailbox will be migrated.")> _
    <Category("Mail Server Connection Settings")> _
    Property RemoteServerAddress() As String
        Get
            Return _RemoteServerAddress
        End Get
        Set(ByVal value As String)
            _RemoteServerAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0, which validation rejects, so a port must be set before the strategy validates.
    ''' </summary>
    Private _Port As Integer

    <Category("Mail Server Connection Settings")> _
    <Description("The port for connecting to the remote server.")> _
    Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value
        End Set
    End Property


    Private _UseSSL As Boolean = False
    <Category("Mail Server Connection Settings")> _
    <DisplayName("Use SSL")> _
    <Description("Configures whether SSL will be used to connect to the remote server.")> _
    <DefaultValue(False)> _
    Property UseSSL() As Boolean
        Get
            Return _UseSSL
        End Get
        Set(ByVal value As Boolean)
            _UseSSL = value
        End Set
    End Property

    Private _Incremental As Boolean = False
    <Category("Migration Options")> _
    <DisplayName("Incremental")> _
    <Description("Configures whether to migrate mailbox changes to CylaTia or to import as a single attempt.")> _
    <DefaultValue(False)> _
    Property Incremental() As Boolean
        Get
            Return _Incremental
        End Get
        Set(ByVal value As Boolean)
            _Incremental = value
        End Set
    End Property


    Protected Overrides Sub CopyConfiguration(ByVal Target As MigrationStrategy)
        ' DirectCast throws InvalidCastException if Target is not a RemoteServerMigrationStrategy,
        ' so copying only works between strategies of this family.
        Dim rTarget As RemoteServerMigrationStrategy = DirectCast(Target, RemoteServerMigrationStrategy)
        rTarget.RemoteServerAddress = Me.RemoteServerAddress
        rTarget.Port = Me.Port
        rTarget.UseSSL = Me.UseSSL
        rTarget.Incremental = Me.Incremental

        ' Called after the common fields are set, so an override finds them already copied onto
        ' Target.
        CopyProtocolSpecificConfiguration(Target)
    End Sub
    Protected Overridable Sub CopyProtocolSpecificConfiguration(ByVal Target As MigrationStrategy)

    End Sub
    ''' <summary>
    ''' Collects every failure rather than stopping at the first: an empty address with port 0
    ''' yields two lines and False, followed by any protocol message.
    ''' </summary>
    Protected Overrides Function ValidateStrategySpecificConfiguration(ByRef ErrorDescription As String) As Boolean
        Dim sb As StringBuilder = New StringBuilder()
        Dim success As Boolean = True

        If String.IsNullOrEmpty(RemoteServerAddress) Then
            success = False
            sb.AppendLine("Remote server address must not be left empty.")
        End If

        If Port <= 0 Then
            success = False
            sb.AppendLine("Port must be a positive integer.")
        End If

        Dim ValidationError As String = String.Empty

        ' And evaluates both sides, so protocol checks run and add their text even when the common
        ' checks already failed; that text is appended without a line break of its own.
        success = success And ValidateProtocolSpecificConfiguration(ValidationError)
        sb.Append(ValidationError)

        ErrorDescription = sb.ToString()

        Return success
    End Function

    ''' <summary>
    ''' The default hook accepts any configuration with no message; subclasses override it to add
    ''' their own checks.
    ''' </summary>
    Protected Overridable Function ValidateProtocolSpecificConfiguration(ByRef ErrorDescription As String) As Boolean
        ErrorDescription = String.Empty
        Return True
    End Function
End Class
