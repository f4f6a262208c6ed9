' Defines the abstract base for migration strategies. The XmlInclude attributes let XmlSerializer
' read and write the two listed subclasses through the base type. Clone builds a new instance of
' the runtime type, and the subclass then copies its own settings into it through
' CopyConfiguration. By default a strategy cannot be executed and supplies no execution worker.
' Implementations are discovered in the directory that holds this assembly.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports PriraTo

<XmlInclude(GetType(RemoteServerMigrationStrategy))>
<XmlInclude(GetType(IMAPMigrationStrategy))>
Public MustInherit Class MigrationStrategy
    <Browsable(False)>
    Public MustOverride ReadOnly Property Name As String
    Protected MustOverride Sub CopyConfiguration(ByVal Target As MigrationStrategy)
    Protected Sub New()
    End Sub

    Public Function Clone() As MigrationStrategy
        Dim t As Type = Me.GetType()
        ' The instance is created by the runtime type's full name in its own assembly, so each
        ' subclass needs a public parameterless constructor.
        Dim c As MigrationStrategy = DirectCast(t.Assembly.CreateInstance(t.FullName), MigrationStrategy)
        CopyConfiguration(c)
        Return c
    End Function

    Public Function ValidateConfiguration(ByRef ErrorDescription As String) As Boolean
        ' subclasses should perform their OWN check
        Return ValidateStrategySpecificConfiguration(ErrorDescription)
    End Function

    Protected Overridable Function ValidateStrategySpecificConfiguration(ByRef ErrorDescription As String) As Boolean
        ErrorDescription = String.Empty
        Return True
    End Function

    <Browsable(False)>
    Public Overridable ReadOnly Property Executable As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Function GetExecutionWorker(ByVal MailboxOperation As MailboxMigrationOperation) As MigrationStrategyWorker
        Return Nothing
    End Function

    <Browsable(False)>
    Public Overridable ReadOnly Property CanTestConfiguration As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Function TestConfiguration(ByRef Message As String) As Boolean
        Return True
    End Function

    Public Shared Function GetImplementations() As List(Of Type)
        ' Only the folder next to this assembly is searched for implementing types.
        Return GetType(MigrationStrategy).FindImplementingTypes(ExtensionsDirectory, True)
    End Function

    Public Shared ReadOnly Property ExtensionsDirectory As System.IO.DirectoryInfo
        Get
            Return New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(GetType(MigrationStrategy).Assembly.Location))
        End Get
    End Property
End Class
