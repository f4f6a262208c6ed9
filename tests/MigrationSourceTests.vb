Imports System.Threading
Imports Xunit

Public Class MigrationSourceTests
    ''' <summary>
    ''' A source of two postoffices and one it cannot build a model of.
    ''' </summary>
    Private Class SampleSource
        Inherits MigrationSource

        ''' <summary>
        ''' Three names in this order; "broken" is reported as a postoffice even though no model can
        ''' be built for it.
        ''' </summary>
        Public Overrides Function GetPostofficeNames() As List(Of String)
            Return New List(Of String) From {"sales", "broken", "support"}
        End Function

        Protected Overrides Function ConstructPostofficeModel(ByVal PostofficeName As String) As Model.Postoffice
            ' Returning Nothing is how this source reports a postoffice it cannot model; the tests
            ' expect that postoffice to be left out of the model.
            If PostofficeName = "broken" Then Return Nothing
            Dim Postoffice As New Model.Postoffice(PostofficeName)
            ' Mailboxes are named user1 up to userN, with N taken from the count below.
            For Index As Integer = 1 To CountMailboxesInPostoffice(PostofficeName)
                Postoffice.AddMailbox("user" & Index, "pw")
            Next
            Return Postoffice
        End Function

        Protected Overrides Function CountMailboxesInPostoffice(ByVal PostofficeName As String) As Integer
            ' The count is the name length minus 3: "sales" 5 gives 2, "broken" 6 gives 3,
            ' "support" 7 gives 4.
            Return PostofficeName.Length - 3
        End Function
    End Class

    ''' <summary>
    ''' The handler is attached before Start runs, so a fast completion cannot be missed; Result is
    ''' the error when there is one, otherwise the result, so a failure shows up in the caller's
    ''' type assertion; the wait gives up after 20 seconds.
    ''' </summary>
    Private Shared Function RunAsync(ByVal Source As MigrationSource, ByVal Start As Action) As Object
        Dim Done As New ManualResetEvent(False)
        Dim Result As Object = Nothing
        AddHandler Source.RunWorkerCompleted, Sub(s, e)
                                                  Result = If(e.Error, e.Result)
                                                  Done.Set()
                                              End Sub
        Start()
        Assert.True(Done.WaitOne(20000))
        Return Result
    End Function

    <Fact>
    Public Sub ModelHoldsEveryPostofficeTheSourceBuilds()
        Dim Source As New SampleSource
        Dim Model As Model.MigrationModel = Source.ConstructModel()
        Assert.Equal({"sales", "support"}, Model.Postoffices.Select(Function(p) p.Name))
        ' Index 1 is "support", because "broken" was left out, and it has 7 - 3 = 4 mailboxes.
        Assert.Equal(4, Model.Postoffices(1).Mailboxes.Count)
        ' TotalWork is 9 and still includes broken's 3 mailboxes, even though broken has no model.
        Assert.Equal(2 + 3 + 4, Source.TotalWork)

        Dim OneModel As Model.MigrationModel = Source.ConstructModelOfPostoffice("support")
        Assert.Equal("support", OneModel.Postoffices.Single().Name)
        ' Building one postoffice resets TotalWork to that postoffice's count alone.
        Assert.Equal(4, Source.TotalWork)
        ' A postoffice that yields no model gives a model with an empty list, not Nothing.
        Assert.Empty(Source.ConstructModelOfPostoffice("broken").Postoffices)
    End Sub

    <Fact>
    Public Sub AsyncFormsDeliverTheirResult()
        Dim Source As New SampleSource
        Dim Names = RunAsync(Source, AddressOf Source.GetPostofficeNamesAsync)
        Assert.Equal({"sales", "broken", "support"}, Assert.IsType(Of List(Of String))(Names))

        ' A fresh source each time, because RunAsync adds one more completion handler to every
        ' source it is given.
        Source = New SampleSource
        Dim Model = RunAsync(Source, AddressOf Source.ConstructModelAsync)
        Assert.Equal(2, Assert.IsType(Of Model.MigrationModel)(Model).Postoffices.Count)

        Source = New SampleSource
        Dim One = RunAsync(Source, Sub() Source.ConstructModelOfPostofficeAsync("sales"))
        Assert.Equal("sales", Assert.IsType(Of Model.MigrationModel)(One).Postoffices.Single().Name)
    End Sub
End Class
