''' <summary>Job 2: Generate control reports (btnCtrl_Click) on the sample data.</summary>
Public Class CtrlTests
    Private Const dpQuery As String = "select scheme_d, acctno, cc_d, balance_d, unpdint_d, hold_d, linkac_d, man_ed, man_type from dp"

    <Fact>
    Public Sub ControlReportsBuildDpFromBothPassesAndWriteTheFiles()
        Db.LoadSample()
        Using run As New ProgramRun
            run.Login()
            run.ClickCtrl()
            Assert.Equal("CBS Migration Keys", run.NextWindow())
            run.Answer("Return")
            Assert.Null(run.NextWindow(3))
            Assert.Equal("", run.ExecLog)

            Dim dp As List(Of String) = Db.Rows(dpQuery)
            ' Latest balance of the latest day, split of SB and SDS by actype, joint holders.
            Assert.Contains("SB |1001||2600.7500||2||E|   ", dp)
            Assert.Contains("SDS|1002||500.0000||1||E|   ", dp)
            Assert.Contains("SB |1003||1200.0000||3||E|   ", dp)
            ' RD: months paid times the monthly deposit, and the loan of the latest L row.
            Assert.Contains("RD |2001||7000.0000|2500.0000|1|2001|E|   ", dp)
            ' Certificates: one row each, keyed by prefix and suffix.
            Assert.Contains("KVP|6001|12AB345678|1000.0000||1||E|   ", dp)
            Assert.Contains("KVP|6001|12AB345679|500.0000||1||E|   ", dp)
            ' Discontinued SB: DS folded into SDS, under the old account number.
            Assert.Contains("SDS|1102||840.0000||||E|DS ", dp)
            Assert.Contains("C1 |1101||450.0000||||E|   ", dp)
            ' The MDE pass.
            Assert.Contains("SB |1201||900.2500||1||M|   ", dp)
            Assert.Contains("RD |2201||2400.0000||1||M|   ", dp)
            Assert.Equal("ABCDE1234F / 123412341234|1|1", Db.Rows("select pan_d, unchq_d, stchq_d from dp where acctno = '1001'")(0))

            ' One encrypted line for the office, then one per DP row.
            Dim dmcc As String() = File.ReadAllLines(run.FileEnding(".dmcc"))
            Assert.Equal(dp.Count + 1, dmcc.Length)
            Assert.DoesNotContain(dmcc, Function(l) l.Contains("Sample HO") OrElse l.Contains("1001"))
            Assert.Contains("Sample HO_440001_2_4_3_ ", Path.GetFileName(run.FileEnding(".dmcc")))
            For Each pdf As String In {"_4_4_1_", "_LiveAccounts_2_4_3_ "}
                Dim f As String = Directory.GetFiles(run.Dir, "Sample HO" & pdf & "*.pdf").Single
                Dim text As String = File.ReadAllText(f, System.Text.Encoding.ASCII)
                Assert.StartsWith("%PDF", text)
                Assert.Contains("/Encrypt", text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub NullBalanceWritesTheErrFileAndStops()
        Db.LoadSample("INSERT INTO dcl.indexreg VALUES ('1009','NO LEDGER',NULL,'1 NEW ROAD','440001','01/01/2020','SI','o','N','N','PO001')")
        Using run As New ProgramRun
            run.Login()
            run.ClickCtrl()
            Assert.Equal("CBS Migration Keys", run.NextWindow())
            run.Answer("Return")
            Dim err As String() = File.ReadAllLines(run.FileEnding(".err"))
            Assert.Equal("Sample HO~PO001~440001~", err(0).Substring(0, 23))
            Assert.Equal({"SB |1009||NO LEDGER"}, err.Skip(1).ToArray)
            Assert.Null(run.FileEnding(".dmcc"))
            Assert.Null(run.FileEnding(".pdf"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutMdeOnlySanchayPostIsListed()
        Db.LoadSample()
        Db.Exec("POST", "DROP DATABASE mde")
        Using run As New ProgramRun
            run.Login()
            run.ClickCtrl()
            Assert.Equal("CBS Migration Keys", run.NextWindow())
            run.Answer("Return")
            Assert.Empty(Db.Rows("select acctno from dp where man_ed = 'M'"))
            Assert.NotEmpty(Db.Rows("select acctno from dp where man_ed = 'E'"))
            Assert.NotNull(run.FileEnding(".dmcc"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsTheMessageAndEndsTheProgram()
        Db.LoadSample()
        Using run As New ProgramRun
            run.Login("not-the-password")
            run.ClickCtrl()
            Assert.Equal("CBS Migration Keys", run.NextWindow())
            run.Answer("Return")
            Assert.True(run.Proc.WaitForExit(30000))
            Assert.Null(run.FileEnding(".dmcc"))
        End Using
    End Sub
End Class
