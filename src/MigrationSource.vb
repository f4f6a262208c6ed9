' Defines the abstract source that turns its postoffices into a migration model, either by direct
' calls or on a background worker. The async methods wrap the requested action and its argument in
' an ActionData and start the worker. Work then dispatches on that action and stores the result in
' e.Result for the completion handler. Derived classes supply the postoffice names, per-postoffice
' mailbox counts and models. Cancellation is checked between steps, so a cancelled run can return
' a partial or empty model.
Imports System.ComponentModel
Imports PriraTo.Threading

Public MustInherit Class MigrationSource
    Inherits BackgroundWorkerWithCancellationWait

    Public MustOverride Function GetPostofficeNames() As Generic.List(Of String)
    Protected MustOverride Function ConstructPostofficeModel(ByVal PostofficeName As String) As Model.Postoffice
    Protected MustOverride Function CountMailboxesInPostoffice(ByVal PostofficeName As String) As Integer
    Public Function ConstructModel() As Model.MigrationModel
        Dim MM As New Model.MigrationModel
        Dim PostofficeNames = GetPostofficeNames()

        If Not CancellationPending Then
            ' A failure to reset progress is swallowed so that model construction still goes
            ' ahead.
            Try
                ResetProgress()
            Catch ex As Exception
            End Try
            ' All mailboxes are counted before any model is built, so TotalWork is known before
            ' work starts; counts of 3 and 5 add 8 to it.
            For Each Po In PostofficeNames
                If CancellationPending Then Exit For
                TotalWork = TotalWork + CountMailboxesInPostoffice(Po)
            Next
        End If

        ' A second pass builds the models, and a postoffice whose model comes back as Nothing is
        ' left out.
        If Not CancellationPending Then
            For Each Po In PostofficeNames
                If CancellationPending Then Exit For

                Dim PoModel = ConstructPostofficeModel(Po)
                If PoModel IsNot Nothing Then MM.AddPostoffice(PoModel)
            Next
        End If
        Return MM
    End Function

    Public Sub ConstructModelAsync()
        RunWorkerAsync(New ActionData(ActionType.ConstructModel))
    End Sub

    Private Enum ActionType
        GetPostofficeNames
        ConstructModelOfPostoffice
        ConstructModel
    End Enum

    Private Class ActionData
        Public Property Action As ActionType
        Public Property Argument As Object

        Public Sub New(ByVal Action As ActionType, Optional ByVal Argument As Object = Nothing)
            Me.Action = Action
            Me.Argument = Argument
        End Sub
    End Class

    Public Sub GetPostofficeNamesAsync()
        RunWorkerAsync(New ActionData(ActionType.GetPostofficeNames))
    End Sub


    Public Function ConstructModelOfPostoffice(ByVal PostofficeName As String) As Model.MigrationModel
        Dim MM As New Model.MigrationModel

        Try
            ResetProgress()
        Catch ex As Exception
        End Try
        ' TotalWork is assigned here rather than added to, because only this one postoffice is
        ' processed.
        TotalWork = CountMailboxesInPostoffice(PostofficeName)
        If Not CancellationPending Then
            Dim Po = ConstructPostofficeModel(PostofficeName)
            ' A model finished after cancellation was requested is discarded, so the returned
            ' model stays empty.
            If Po IsNot Nothing And Not CancellationPending Then MM.AddPostoffice(Po)
        End If
        Return MM
    End Function

    Public Sub ConstructModelOfPostofficeAsync(ByVal PostofficeName As String)
        RunWorkerAsync(New ActionData(ActionType.ConstructModelOfPostoffice, PostofficeName))
    End Sub


    Public Overridable ReadOnly Property DefaultMigrationStrategy As System.Type
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property AvailableMigrationStrategies As List(Of System.Type)
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property CanDiscoverDomains As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub New()
        ' Progress reporting is turned on here so that ProgressChanged can be raised while a model
        ' is built.
        WorkerReportsProgress = True
    End Sub

#Region "Worker"
    Protected Overrides Sub Work(e As DoWorkEventArgs)
        Dim ActionData As ActionData = CType(e.Argument, ActionData)
        ' An action with no matching case leaves e.Result unset.
        Select Case ActionData.Action
            Case ActionType.GetPostofficeNames
                e.Result = GetPostofficeNames()
            Case ActionType.ConstructModelOfPostoffice
                e.Result = ConstructModelOfPostoffice(CStr(ActionData.Argument))
            Case ActionType.ConstructModel
                e.Result = ConstructModel()
        End Select
    End Sub

#End Region

End Class
