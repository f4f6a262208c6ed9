''' <summary>
''' Levels at which a migration can be scoped: mailbox, postoffice or server.
''' </summary>
Public Enum MigrationScope
    Mailbox = &H0
    Postoffice = &H1
    Server = &H2
End Enum
