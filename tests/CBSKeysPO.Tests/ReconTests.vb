''' <summary>Job 3: Reconcile (btnComp_Click) after the control reports, on the sample data.</summary>
Public Class ReconTests
    ' Runs the control reports, then Reconcile with the load report given, answering its
    ' questions with the keys given; gives the titles of the message boxes that came after.
    Private Shared Function Reconcile(ByVal run As ProgramRun, ByVal loadReport As String, ByVal ParamArray answers() As String) As List(Of String)
        ' The control reports run first because Reconcile works on the DP they build.
        run.Login()
        run.ClickCtrl()
        Assert.Equal("CBS Migration Keys", run.NextWindow())
        run.Answer("Return")
        Return Again(run, loadReport, answers)
    End Function

    ''' <summary>
    ''' Each answer is split on spaces into xdotool key names, so "Tab space" presses Tab and then
    ''' Space in the same message box.
    ''' </summary>
    Private Shared Function Again(ByVal run As ProgramRun, ByVal loadReport As String, ByVal ParamArray answers() As String) As List(Of String)
        run.ClickComp()
        For Each a As String In answers
            Assert.StartsWith("CBS Migration Keys - DMCC", run.NextWindow())
            run.Answer(a.Split(" "c))
        Next
        ' WaitNew accepts a window titled "Load report" as well as the program's own boxes, which
        ' is how the file dialog is caught.
        Assert.Equal("Load report", run.NextWindow())
        ' Path.Combine returns a rooted second path unchanged, so a caller can pass a full path
        ' from outside tests/data.
        run.TypeInto(Path.Combine(Db.Root, "tests/data", loadReport))
        Dim titles As New List(Of String)
        ' The first box gets 60 seconds for the import, and each later one three; the loop ends
        ' when none comes, leaving every box's title in order.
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
            ' "Finished comparison!" and nothing else.
            Assert.Equal({"CBS Migration Keys - DMCC"}, Reconcile(run, "load35.txt").ToArray)
            Assert.Equal("", run.ExecLog)
            ' Each summary line is "label|count" and is matched exactly, double spaces in the
            ' labels included.
            Dim summary As String() = File.ReadAllLines(Path.Combine(run.Dir, "DMCC_Recon_2_9_09012015_Summary.csv"))
            For Each line As String In {"Accounts exist in Finacle Data  but not in Sanchay Post / MDE |1", "Balances|1", "Signature|1",
                                        "Unpaid Interest|1", "Name of Depositor|1", "Open Date|0", "RD Loan A/c  not Migrated in Finacle|1"}
                Assert.Contains(line, summary)
            Next
            Dim csv As String() = File.ReadAllLines(Path.Combine(run.Dir, "DMCC_Recon_2_9_09012015.csv"))
            ' If the heading is missing, IndexOf gives -1, Skip(0) returns the file's first two
            ' lines and the comparison fails.
            Dim balances As Integer = Array.IndexOf(csv, "---------Balances-------------")
            Assert.Equal({"Sl.No.|scheme|acctno|sp_balance|Fin_balance|remarks|", "1|SB |1003|1200.0000|1300|Sanchaypost|"}, csv.Skip(balances + 1).Take(2).ToArray)
            ' The rule 01 account exists only in the load report and shows "SB" unpadded, while
            ' the accounts found in DP keep the padded "SB ".
            Assert.Equal({"01|SB|1999|E", "03|SB |1003|E", "04|RD |2001|E", "05|SCS|4001|E"},
                         Db.Rows("select r_rule, scheme, acctno, ele_man from migration_disc where r_rule in ('01','03','04','05') order by r_rule").ToArray)
            Assert.Equal("3|3", Db.Rows("select iy_count, sp_count from migration_summary where m_type = 1 and scheme = 'SB'")(0))
        End Using
    End Sub

    <Fact>
    Public Sub ThirtyFourFieldReportTakesTheChannelFromItsSchemeField()
        Db.LoadSample()
        Using run As New ProgramRun
            Assert.Equal({"CBS Migration Keys - DMCC"}, Reconcile(run, "load34.txt").ToArray)
            ' The one iy row takes man_el E from its scheme field.
            Assert.Equal({"1001|E|SB|"}, Db.Rows("select sp, man_el, scheme_i, cif_id from iy").ToArray)
        End Using
    End Sub

    ' The loan rows of the discontinue file differ from the loans in DP (2500 and 2000), in both
    ' comparisons.
    Private Const loanRows As String = "select r_rule, scheme, acctno, iy_diff1, ele_man from migration_disc where r_rule in ('28','29') order by r_rule"

    <Fact>
    Public Sub KeepingADiscontinueFileRunsTheAlternateComparison()
        Db.LoadSample()
        ' A nominee of the manual account 1201, which the load report has not.
        Db.Exec("MDE", "INSERT INTO dcl.nomineeinfo VALUES ('1201',3,'SB','R')")
        Using run As New ProgramRun
            Assert.Equal({"CBS Migration Keys - DMCC"}, Reconcile(run, "disc35.txt").ToArray)
            ' The first comparison writes loan rows 28 and 29 from the discontinue file.
            Assert.Equal({"28|RDL|2001|2400|E", "29|PPL|5001|1500|E"}, Db.Rows(loanRows).ToArray)
            ' "Already Load Discontinue File is available ...": No keeps it.
            Assert.Equal({"CBS Migration Keys - DMCC"}, Again(run, "load35.txt", "Tab space").ToArray)
            Assert.Equal("", run.ExecLog)
            ' Scheme codes of that path come from the FAC suffix (0155 is C1).
            Assert.Equal({"C1|1101", "SB|1999"}, Db.Rows("select scheme_i, sp from iy where sp in ('1101','1999') order by sp").ToArray)
            ' The loan rows are unchanged after the second comparison.
            Assert.Equal({"28|RDL|2001|2400|E", "29|PPL|5001|1500|E"}, Db.Rows(loanRows).ToArray)
            ' Manual accounts are compared with the manual rows of the load report.
            Assert.Equal({"1201"}, Db.Rows("select acctno from migration_disc where r_rule = '14' and ele_man = 'M'").ToArray)
            Dim csv As String() = File.ReadAllLines(Path.Combine(run.Dir, "DMCC_Recon_2_9_09012015.csv"))
            For Each section As String In {"PPL Balance Difference|5001", "Nomination Regn.|1201", "Nomination Count|1201"}
                Dim parts As String() = section.Split("|"c)
                ' SkipWhile keeps the section heading, and TakeWhile stops at the first blank
                ' line; a missing heading gives no rows, so the Contains below fails.
                Dim rows = csv.SkipWhile(Function(l) l <> "---------" & parts(0) & "-------------").TakeWhile(Function(l) l <> "")
                ' The bars around the account stop it from matching part of an amount.
                Assert.Contains(rows, Function(l) l.Contains("|" & parts(1) & "|"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AFileThatIsNoLoadReportIsNotImported()
        Db.LoadSample()
        Using run As New ProgramRun
            ' The file is written into run.Dir, so it goes when the folder is deleted.
            Dim other As String = Path.Combine(run.Dir, "other.txt")
            File.WriteAllText(other, "ACCOUNT~BALANCE" & vbLf & "1001~10" & vbLf)
            ' A second box follows the DMCC box, and no comparison is made.
            Assert.Equal({"CBS Migration Keys - DMCC", "CBS Migration Keys - ZENVEREN"}, Reconcile(run, other).ToArray)
            Assert.Equal("", run.ExecLog)
            ' FileEnding matches the end of the full path, so the bare file name is enough.
            Assert.Null(run.FileEnding("DMCC_Recon_2_9_09012015.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutControlReportsThereIsNothingToReconcile()
        ' A DP with only an account column and no rows stands for control reports that were never
        ' made.
        Db.LoadSample("CREATE TABLE dbo.DP (Acctno varchar(10) NULL)")
        Using run As New ProgramRun
            run.Login()
            ' Reconcile is clicked without running the control reports first.
            run.ClickComp()
            ' "First import the DMCC file ...": no file dialog, no report.
            Assert.StartsWith("CBS Migration Keys - DMCC", run.NextWindow())
            run.Answer("Return")
            Assert.Null(run.FileEnding("DMCC_Recon_2_9_09012015.csv"))
        End Using
    End Sub
End Class
