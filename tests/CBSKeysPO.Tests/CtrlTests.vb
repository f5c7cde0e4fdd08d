''' <summary>Job 2: Generate control reports (btnCtrl_Click) on the sample data.</summary>
Public Class CtrlTests
    ''' <summary>
    ''' Db.Rows joins each row's values with "|", and Convert.ToString turns a DBNull into "", so a
    ''' NULL column shows as nothing between two bars and padded char columns keep their spaces, as
    ''' in "SB " and the last "   ".
    ''' </summary>
    Private Const dpQuery As String = "select scheme_d, acctno, cc_d, balance_d, unpdint_d, hold_d, linkac_d, man_ed, man_type from dp"

    <Fact>
    Public Sub ControlReportsBuildDpFromBothPassesAndWriteTheFiles()
        ' LoadSample reloads the sample data and the program's tables, so the expected DP rows
        ' don't depend on any earlier test.
        Db.LoadSample()
        ' Disposing the run kills the program if it is still open and deletes its working folder,
        ' so every file check has to stay inside this block.
        Using run As New ProgramRun
            run.Login()
            run.ClickCtrl()
            Assert.Equal("CBS Migration Keys", run.NextWindow())
            run.Answer("Return")
            ' A short wait of three seconds shows the first message box was the only one, where
            ' the default 240 would hold a passing test for four minutes.
            Assert.Null(run.NextWindow(3))
            ' ExecLog gives "" both when EXECLOG.txt is missing and when it is empty.
            Assert.Equal("", run.ExecLog)

            ' Each expected row below is matched whole, so a wrong column order, padding or NULL
            ' fails it.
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
            ' Row (0) throws when account 1001 is absent, which fails the test as well.
            Assert.Equal("ABCDE1234F / 123412341234|1|1", Db.Rows("select pan_d, unchq_d, stchq_d from dp where acctno = '1001'")(0))

            ' One encrypted line for the office, then one per DP row.
            Dim dmcc As String() = File.ReadAllLines(run.FileEnding(".dmcc"))
            ' One line per DP row plus the office line, so a dropped or doubled row changes the
            ' count.
            Assert.Equal(dp.Count + 1, dmcc.Length)
            ' The office name and an account number appear in no line, which shows the lines
            ' aren't written in plain text.
            Assert.DoesNotContain(dmcc, Function(l) l.Contains("Sample HO") OrElse l.Contains("1001"))
            ' The .dmcc name carries the office name and its pincode.
            Assert.Contains("Sample HO_440001_2_4_3_ ", Path.GetFileName(run.FileEnding(".dmcc")))
            ' The second pattern ends with a space because the file name has one before the rest
            ' of its name.
            For Each pdf As String In {"_4_4_1_", "_LiveAccounts_2_4_3_ "}
                ' Single fails on no match and on more than one, so a duplicate report fails the
                ' test.
                Dim f As String = Directory.GetFiles(run.Dir, "Sample HO" & pdf & "*.pdf").Single
                Dim text As String = File.ReadAllText(f, System.Text.Encoding.ASCII)
                Assert.StartsWith("%PDF", text)
                ' The /Encrypt key in the raw bytes shows each PDF was written encrypted.
                Assert.Contains("/Encrypt", text)
            Next
            ' Each summary table once; each list holds only the accounts of its own pass.
            Dim summaryPdf As String = PdfText(Directory.GetFiles(run.Dir, "Sample HO_4_4_1_*.pdf").Single)
            ' A count of one catches the summary table being written once for each pass.
            Assert.Equal(1, Regex.Matches(summaryPdf, "Additional Information - 2").Count)
            ' Text before the MDE heading is the Sanchay Post list and text after it is the MDE
            ' list; without the heading, lists(1) throws.
            Dim lists As String() = PdfText(Directory.GetFiles(run.Dir, "Sample HO_LiveAccounts_*.pdf").Single).Split({"List of Live Accounts from MDE"}, StringSplitOptions.None)
            ' \b keeps 1001 from matching inside a longer number.
            Assert.Matches("\b1001\b", lists(0))
            Assert.DoesNotMatch("\b1201\b", lists(0))
            Assert.Matches("\b1201\b", lists(1))
            Assert.DoesNotMatch("\b1001\b", lists(1))
        End Using
    End Sub

    ' The text of a PDF the program wrote, read with pdftotext.
    Private Shared Function PdfText(ByVal f As String) As String
        ' The "-" argument sends pdftotext's output to stdout, and the path is quoted because the
        ' file names contain spaces.
        Using p As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & f & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return p.StandardOutput.ReadToEnd
        End Using
    End Function

    <Fact>
    Public Sub CertificatesWithSeveralGardfileRowsGetTheirBalanceAndOnlyTheirOwnUid()
        ' A certificate bought and then pledged has two gardfile rows, in both passes; the UID
        ' rows of the SB scheme share the certificates' serial numbers.
        Db.LoadSample("INSERT INTO dcl.kvp_gardfile VALUES ('6001','12AB',345679,'PURCHASED','A','05/05/2010','05/05/2010',NULL,500)",
                      "INSERT INTO dcl.UIDAI VALUES ('6001','999988887777','SB','PO001'),('6002','999988886666','SB','PO001')")
        ' Created here so the batch below can insert into it.
        Db.Exec("MDE", "CREATE TABLE dcl.nscix_binder (slno varchar(10), remarks varchar(30), transdate datetime, NAME1 varchar(50), NSCTYPE char(1), minor char(1))")
        ' Each MDE certificate gets a PURCHASED row and a PLEDGED row with the same serial, so the
        ' one DP row expected for each shows the amount once, 1000 and not 2000.
        Db.Exec("MDE", "INSERT INTO dcl.kvp_binder VALUES ('6201','Purchased','05/05/2010','M KVP HOLDER','S','N') " &
                "INSERT INTO dcl.nsc_binder VALUES ('7201','Purchased','05/05/2010','M NSC HOLDER','S','N') " &
                "INSERT INTO dcl.nscix_binder VALUES ('7601','Purchased','05/05/2010','M NSC IX HOLDER','S','N') " &
                "INSERT INTO dcl.kvp_gardfile VALUES ('6201','16EF',100200,'PURCHASED','A','05/05/2010','05/05/2010',NULL,1000),('6201','16EF',100200,'PLEDGED','A','05/05/2010','05/05/2010',NULL,1000) " &
                "INSERT INTO dcl.nsc_gardfile VALUES ('7201','8NS',777888,'PURCHASED','A','05/05/2010','05/05/2010',NULL,1000),('7201','8NS',777888,'PLEDGED','A','05/05/2010','05/05/2010',NULL,1000) " &
                "INSERT INTO dcl.nscix_gardfile VALUES ('7601','9NS',555666,'PURCHASED','A','05/05/2010','05/05/2010',NULL,1000),('7601','9NS',555666,'PLEDGED','A','05/05/2010','05/05/2010',NULL,1000)")
        Using run As New ProgramRun
            run.Login()
            run.ClickCtrl()
            Assert.Equal("CBS Migration Keys", run.NextWindow())
            run.Answer("Return")
            Assert.Equal("", run.ExecLog)
            ' Only certificate schemes are read, so the other sample rows don't affect these
            ' checks.
            Dim dp As List(Of String) = Db.Rows("select scheme_d, acctno, cc_d, balance_d, jc_d, man_ed from dp where scheme_d in ('KVP','KVN','NS8','NS9')")
            Assert.Contains("KVP|6001|12AB345679|500.0000||E", dp)
            Assert.Contains("KVN|6002|14CD111222|5000.0000||E", dp)
            Assert.Contains("KVP|6201|16EF100200|1000.0000||M", dp)
            Assert.Contains("NS8|7201|8NS777888|1000.0000||M", dp)
            Assert.Contains("NS9|7601|9NS555666|1000.0000||M", dp)
            Assert.NotNull(run.FileEnding(".dmcc"))
        End Using
    End Sub

    <Fact>
    Public Sub NullBalanceWritesTheErrFileAndStops()
        ' Account 1009 has a NULL in its third column, and that is what sends the run to the .err
        ' file.
        Db.LoadSample("INSERT INTO dcl.indexreg VALUES ('1009','NO LEDGER',NULL,'1 NEW ROAD','440001','01/01/2020','SI','o','N','N','PO001')")
        Using run As New ProgramRun
            run.Login()
            run.ClickCtrl()
            Assert.Equal("CBS Migration Keys", run.NextWindow())
            run.Answer("Return")
            Dim err As String() = File.ReadAllLines(run.FileEnding(".err"))
            ' Only the first 23 characters are compared: office, PO code and pincode, each
            ' followed by "~".
            Assert.Equal("Sample HO~PO001~440001~", err(0).Substring(0, 23))
            ' Comparing the whole tail means 1009 must be the only account listed.
            Assert.Equal({"SB |1009||NO LEDGER"}, err.Skip(1).ToArray)
            ' With no .dmcc and no .pdf, the run stops before writing any report.
            Assert.Null(run.FileEnding(".dmcc"))
            Assert.Null(run.FileEnding(".pdf"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutMdeOnlySanchayPostIsListed()
        Db.LoadSample()
        ' Dropped over the POST connection, so only the MDE pass loses its data.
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
            ' Login types this text in place of Db.Password.
            run.Login("not-the-password")
            run.ClickCtrl()
            Assert.Equal("CBS Migration Keys", run.NextWindow())
            run.Answer("Return")
            ' True only when the program exits by itself within 30 seconds, so Dispose then has
            ' nothing to kill.
            Assert.True(run.Proc.WaitForExit(30000))
            Assert.Null(run.FileEnding(".dmcc"))
        End Using
    End Sub
End Class
