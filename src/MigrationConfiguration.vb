Option Explicit On

''' <summary>
''' Manages all migration strategies for the entire server (but not the provider settings)
''' Note that all settings are persisted immediately
''' </summary>
Public Class MigrationConfiguration
    ''' <summary>
    ''' All migration strategies for the entire server (each mailbox is included in the 
    ''' list as a separate entry)
    ''' </summary>
    Public ReadOnly Property MigrationStrategies() As List(Of MailboxMigrationStrategy)
        Get
            ' Files are loaded into the cache once. The caller gets a new list, but its
            ' entries are the cached objects themselves.
            LoadMigrationStrategies()
            Return New List(Of MailboxMigrationStrategy)(Me.MigrationStrategiesCache.Values)
        End Get
    End Property

    ''' <summary>
    ''' Raised when a migration strategy has been created. 
    ''' </summary>
    Public Event StrategyAdded(ByVal Sender As MigrationConfiguration, ByVal Strategy As MailboxMigrationStrategy)

    Private MigrationStrategiesLoaded As Boolean = False
    Private MigrationStrategiesCache As New Dictionary(Of String, MailboxMigrationStrategy)
    Private Shared _Instance As MigrationConfiguration

    ''' <summary>
    ''' Raises the StrategyAdded event
    ''' </summary>
    Protected Sub RaiseStrategyAdded(ByVal Strategy As MailboxMigrationStrategy)
        RaiseEvent StrategyAdded(Me, Strategy)
    End Sub

    ''' <summary>
    ''' Ensures that all migration strategies have been loaded from the file system
    ''' </summary>
    Private Sub LoadMigrationStrategies()
        If MigrationStrategiesLoaded = False Then
            For Each MigrationStrategy As System.IO.FileInfo In MigrationQueue.MigrationStateDirectory.GetFiles("*.xml")
                Try
                    Dim DeserialisedObject As MailboxMigrationStrategy = MailboxMigrationStrategy.Deserialise(MigrationStrategy)
                    ' The key comes from the names inside the file. A Nothing result or a
                    ' duplicate key throws here and is skipped, so the first file loaded for a
                    ' key wins.
                    Dim ObjectKey As String = GetCacheKey(DeserialisedObject.Postoffice, DeserialisedObject.Mailbox)
                    MigrationStrategiesCache.Add(ObjectKey, DeserialisedObject)
                Catch ex As Exception
                    ' Corrupt operation
                End Try
            Next
        End If
        MigrationStrategiesLoaded = True
    End Sub

    Public Sub LogEvent(ByVal sDescription As String)
    End Sub

    Private Function GetCacheKey(Optional ByVal PostofficeName As String = "$any",
                                 Optional ByVal MailboxName As String = "") As String
        ' The key matches the serialisation file name without ".xml", e.g. "user1@sales".
        Return String.Format(IIf(String.IsNullOrEmpty(MailboxName), "{0}", "{1}@{0}"), PostofficeName, MailboxName)
    End Function

    ''' <summary>
    ''' Gets or creates a strategy implementation for the specified mailbox or postoffice.
    ''' </summary>
    ''' <param name="MailboxName">Specify empty string for postoffice scope migration strategy</param>
    ''' <param name="Create">When True the strategy will be cloned from the derived server/postoffice strategy</param>
    Private Function GetMigrationStrategy(Optional ByVal PostofficeName As String = "$any",
                                          Optional ByVal MailboxName As String = "",
                                          Optional ByVal Create As Boolean = False) As MailboxMigrationStrategy
        Dim CacheKey As String = GetCacheKey(PostofficeName, MailboxName)
        Dim ReturnValue As MailboxMigrationStrategy = Nothing

        ' Only the cache is consulted here. The full load happens only through
        ' MigrationStrategies.
        If Me.MigrationStrategiesCache.ContainsKey(CacheKey) Then
            ReturnValue = Me.MigrationStrategiesCache(CacheKey)
        Else
            ' Load this from the file system (if present)
            ReturnValue = MailboxMigrationStrategy.GetConfiguration(PostofficeName, MailboxName)

            ' Assumed denial - get the server scoped
            If (ReturnValue Is Nothing) Then
                ' Strategies are inherited mailbox, then postoffice, then server. The server
                ' lookup never returns Nothing, so the chain always ends in a strategy.
                If PostofficeName = "$any" Then
                    ReturnValue = MailboxMigrationStrategy.GetServerScopeConfiguration
                Else
                    ' This is a postoffice or a mailbox strategy that isn't on the file system
                    ' If told to create this strategy, it is cloned from the derived one

                    If Not String.IsNullOrEmpty(MailboxName) Then
                        ReturnValue = GetMigrationStrategy(PostofficeName, "", False)
                    Else
                        ReturnValue = GetMigrationStrategy("$any", "", False)
                    End If

                    ' Create returns a new object under the requested names, not yet saved.
                    ' Without Create the shared inherited instance is returned, so editing it
                    ' changes that wider scope.
                    If Create Then
                        ReturnValue = ReturnValue.Clone(PostofficeName, MailboxName)
                    End If

                End If
            End If

            If Not ReturnValue Is Nothing Then
                ' The key is taken from the returned object, so an inherited strategy is
                ' cached under its own scope. A mailbox with no strategy of its own misses the
                ' cache and is looked up on disk again on each call.
                CacheKey = GetCacheKey(ReturnValue.Postoffice, ReturnValue.Mailbox)
                If Not Me.MigrationStrategiesCache.ContainsKey(CacheKey) Then
                    LogEvent("MigrationStrategiesCache.Add migration strategy key (" & CacheKey & ")")
                    Me.MigrationStrategiesCache.Add(CacheKey, ReturnValue)
                    ' Raised only the first time a key enters the cache.
                    RaiseStrategyAdded(ReturnValue)
                End If
            Else
                LogEvent("MailboxMigrationStrategy.GetConfiguration failed for migration (" & PostofficeName & "/" & MailboxName & ")")
            End If
        End If

        Return ReturnValue
    End Function


    Public Function GetMailboxMigrationStrategy(ByVal PostofficeName As String, ByVal MailboxName As String) As MailboxMigrationStrategy
        Return GetMigrationStrategy(PostofficeName, MailboxName, False)
    End Function

    Public Function GetPostofficeMigrationStrategy(ByVal PostofficeName As String, Optional ByVal Create As Boolean = False) As MailboxMigrationStrategy
        Return GetMigrationStrategy(PostofficeName, "", Create)
    End Function

    Public ReadOnly Property ServerMigrationStrategy() As MailboxMigrationStrategy
        Get
            Return GetMigrationStrategy("$any", "", False)
        End Get
    End Property

    Public Sub RemoveMigrationStrategy(ByVal Strategy As MailboxMigrationStrategy)
        Dim CacheKey As String = GetCacheKey(Strategy.Postoffice, Strategy.Mailbox)
        If Me.MigrationStrategiesCache.ContainsKey(CacheKey) Then
            Me.MigrationStrategiesCache.Remove(CacheKey)
        End If

        ' Both the cache entry and the file go, so later lookups for this scope fall back to
        ' the inherited strategy.
        Strategy.RemoveSerialisation()
    End Sub

    Public Shared ReadOnly Property Instance() As MigrationConfiguration
        Get
            ' Created on first access, and the same instance is returned afterwards.
            If _Instance Is Nothing Then
                _Instance = New MigrationConfiguration
            End If

            Return _Instance
        End Get
    End Property

    Private Sub New()

    End Sub
End Class
