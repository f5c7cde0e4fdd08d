''' <summary>Job 3: Reconcile (btnComp_Click) after the control reports, on the sample data.</summary>
Public Class ReconTests
    ' Runs the control reports, then Reconcile with the load report given, answering its
    ' questions with the keys given; gives the titles of the message boxes that came after.
    Private Shared Function Reconcile(ByVal run As ProgramRun, ByVal loadReport As String, ByVal ParamArray answers() As String) As List(Of String)
        run.Login()
        run.ClickCtrl()
        Assert.Equal("CBS Migration Keys", run.NextWindow())
        run.Answer("Return")
        Return Again(run, loadReport, answers)
    End Function

    Private Shared Function Again(ByVal run As ProgramRun, ByVal loadReport As String, ByVal ParamArray answers() As String) As List(Of String)
        run.ClickComp()
        For Each a As String In answers
            Assert.StartsWith("CBS Migration Keys - DMCC", run.NextWindow())
            run.Answer(a.Split(" "c))
        Next
        Assert.Equal("Load report", run.NextWindow())
        run.TypeInto(If(loadReport Is Nothing, "", Path.Combine(Db.Root, "tests/data", loadReport)))
        If loadReport Is Nothing Then run.Answer("Escape")
        Dim titles As New List(Of String)
        Dim t As String = run.NextWindow(60)
        While t IsNot Nothing
            titles.Add(t)
            run.Answer("Return")
            t = run.NextWindow(3)
        End While
        Return titles
    End Function

    <Fact>
    Public Sub ReconcileWritesTheDifferencesAndTheMigrationTables()
        Db.LoadSample()
        Using run As New ProgramRun
            Assert.Equal({"CBS Migration Keys - DMCC"}, Reconcile(run, "load35.txt").Select(Function(t) t.Trim).ToArray)
            Assert.Equal("", run.ExecLog)
            Dim csv As String = File.ReadAllText(Path.Combine(run.Dir, "DMCC_Recon_2_9_09012015.csv"))
            Console.WriteLine(csv)
            Console.WriteLine(File.ReadAllText(Path.Combine(run.Dir, "DMCC_Recon_2_9_09012015_Summary.csv")))
        End Using
    End Sub
End Class
