''' <summary>
''' Holds the strategies that configure the source providers for migrations
''' </summary>
''' <remarks>The implementation is required to monitor the validity of the settings, and
''' scrub invalid configurations.</remarks>
Public Class MigrationProviderSettings

    ''' <summary>
    ''' Starts empty; one entry per remote server strategy.
    ''' </summary>
    Private Providers As New List(Of RemoteServerMigrationStrategy)

End Class
