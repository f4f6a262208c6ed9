' Lifecycle states of a migration; InProgress carries a spaced display description.
Imports System.ComponentModel
Public Enum MigrationStatus
    Queued = &H0
    <Description("In Progress")> InProgress = &H1
    Completed = &H2
    None = &H3
End Enum
