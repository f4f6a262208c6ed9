Imports System.IO
Imports Xunit

Public Class StrategyConfigurationTests
    Public Sub New()
        TestRoot.Ensure()
    End Sub

    <Fact>
    Public Sub PostofficeStrategyIsSavedInheritedReadBackAndRemoved()
        Dim Postoffice As String = TestRoot.UniqueName("config")
        Dim Configuration As MigrationConfiguration = MigrationConfiguration.Instance
        ' With True, a strategy bound to this new postoffice is returned; without it (see the end
        ' of this test) a postoffice with no strategy of its own gets the server-scope one.
        Dim Strategy As MailboxMigrationStrategy = Configuration.GetPostofficeMigrationStrategy(Postoffice, True)
        Strategy.Enabled = True
        Strategy.MigrationStrategy = New IMAPMigrationStrategy With {.RemoteServerAddress = "imap.example.org", .Port = 143, .Incremental = True}
        ' Serialise writes the strategy to Postoffice.xml in MigrationStateDirectory.
        Strategy.Serialise()

        Dim Saved As String = Path.Combine(MigrationQueue.MigrationStateDirectory.FullName, Postoffice & ".xml")
        Assert.True(File.Exists(Saved))
        ' A mailbox without a strategy of its own inherits the very same postoffice strategy
        ' instance.
        Assert.Same(Strategy, Configuration.GetMailboxMigrationStrategy(Postoffice, "anna"))

        ' Reading from disk gives a separate object, with the concrete IMAP type and its settings
        ' restored.
        Dim ReadBack As MailboxMigrationStrategy = MailboxMigrationStrategy.GetConfiguration(Postoffice)
        Dim Imap As IMAPMigrationStrategy = Assert.IsType(Of IMAPMigrationStrategy)(ReadBack.MigrationStrategy)
        Assert.Equal(MigrationScope.Postoffice, ReadBack.Scope)
        Assert.True(ReadBack.Enabled)
        Assert.Equal("imap.example.org", Imap.RemoteServerAddress)
        Assert.Equal(143, Imap.Port)
        Assert.True(Imap.Incremental)
        Assert.Contains(Configuration.MigrationStrategies, Function(s) s.Postoffice = Postoffice)

        ' Removing deletes the saved file, and lookups for the postoffice fall back to the
        ' server-scope strategy.
        Configuration.RemoveMigrationStrategy(Strategy)
        Assert.False(File.Exists(Saved))
        Assert.Equal(MailboxMigrationStrategy.ServerScopeId, Configuration.GetPostofficeMigrationStrategy(Postoffice).Postoffice)
    End Sub

    <Fact>
    Public Sub ImplementationsAreFoundAndCloneCopiesSettings()
        ' IMAPMigrationStrategy is listed as an implementation, and RemoteServerMigrationStrategy
        ' is left out.
        Assert.Contains(GetType(IMAPMigrationStrategy), MigrationStrategy.GetImplementations())
        Assert.DoesNotContain(GetType(RemoteServerMigrationStrategy), MigrationStrategy.GetImplementations())

        Dim Original As New IMAPMigrationStrategy With {.RemoteServerAddress = "mail.example.org", .Port = 993, .UseSSL = True, .Incremental = True}
        Dim Copy As IMAPMigrationStrategy = Assert.IsType(Of IMAPMigrationStrategy)(Original.Clone())
        Assert.NotSame(Original, Copy)
        ' Comparing as strings lets one assertion check the string, integer and boolean settings
        ' together.
        Assert.Equal({"mail.example.org", "993", "True", "True"}, {Copy.RemoteServerAddress, CStr(Copy.Port), CStr(Copy.UseSSL), CStr(Copy.Incremental)})
    End Sub

    <Fact>
    Public Sub ValidationReportsEveryMissingSetting()
        Dim Description As String = Nothing
        Dim Strategy As New IMAPMigrationStrategy
        ' Validation collects every problem into one Description, so both messages appear at once.
        Assert.False(Strategy.ValidateConfiguration(Description))
        Assert.Contains("Remote server address must not be left empty.", Description)
        Assert.Contains("Port must be a positive integer.", Description)

        Strategy.RemoteServerAddress = "localhost"
        Strategy.Port = 143
        Assert.True(Strategy.ValidateConfiguration(Description))
        ' Valid settings return True and clear Description.
        Assert.Equal("", Description)
    End Sub

    <Fact>
    Public Sub MailboxStrategyOfItsOwnOverridesThePostoffice()
        Dim Postoffice As String = TestRoot.UniqueName("scope")
        Dim Configuration As MigrationConfiguration = MigrationConfiguration.Instance
        Dim PostofficeStrategy As MailboxMigrationStrategy = Configuration.GetPostofficeMigrationStrategy(Postoffice, True)
        PostofficeStrategy.MigrationStrategy = New IMAPMigrationStrategy With {.Port = 143}
        PostofficeStrategy.Serialise()

        ' Clone with a mailbox name gives a mailbox-scoped copy; only the copy's Port is changed
        ' to 993.
        Dim Own As MailboxMigrationStrategy = PostofficeStrategy.Clone(Postoffice, "ben")
        CType(Own.MigrationStrategy, IMAPMigrationStrategy).Port = 993
        Own.Serialise()

        Dim Found As MailboxMigrationStrategy = Configuration.GetMailboxMigrationStrategy(Postoffice, "ben")
        Assert.Equal(MigrationScope.Mailbox, Found.Scope)
        Assert.Equal(993, CType(Found.MigrationStrategy, IMAPMigrationStrategy).Port)
        Assert.True(File.Exists(Path.Combine(MigrationQueue.MigrationStateDirectory.FullName, $"ben@{Postoffice}.xml")))
    End Sub
End Class
