''' <summary>Job 4: pelvaTec.Writer as a library.</summary>
Public Class WriterTests
    Private Shared Function Reader(ByVal cn As SqlConnection, ByVal sql As String) As SqlDataReader
        Return New SqlCommand(sql, cn).ExecuteReader()
    End Function

    <Fact>
    Public Sub WriteCsvWritesSectionsAndTheirSummaryLines()
        ' Each run gets a new folder, so summary files from earlier runs cannot add lines.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "writer-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Dim fname As String = Path.Combine(dir, "run.csv")
        Dim w As New pelvaTec.Writer
        Using cn As New SqlConnection("Data Source=" & Db.Server & ";Initial Catalog=master;User ID=sa;Password=" & Db.Password)
            cn.Open()
            Using r As SqlDataReader = Reader(cn, "select 'x' as a")
                ' Create starts the report: a banner, a numbered header row, and one numbered line
                ' per row.
                w.WriteCSV(r, FileMode.Create, "Summary - Sanchay Post", fname)
            End Using
            ' An empty result writes "No differences" instead of a header and counts 0 in the
            ' summary.
            Using r As SqlDataReader = Reader(cn, "select 'x' as a where 1 = 0")
                w.WriteCSV(r, FileMode.Append, "Balances", fname)
            End Using
            Using r As SqlDataReader = Reader(cn, "select 'y' as a, 2 as b")
                w.WriteCSV(r, FileMode.Append, "Signature", fname)
            End Using
            ' A report not named .csv keeps its lines beside its own summary file.
            Using r As SqlDataReader = Reader(cn, "select 'x' as a where 1 = 0")
                ' The summary name comes from the report name, so run.txt gets run_Summary.txt.
                w.WriteCSV(r, FileMode.Create, "Balances", Path.Combine(dir, "run.txt"))
            End Using
            Assert.Equal("---------Balances-------------", File.ReadLines(Path.Combine(dir, "run.txt")).First)
            ' This summary, unlike the .csv one, has no header line.
            Assert.Equal({"Balances|0"}, File.ReadAllLines(Path.Combine(dir, "run_Summary.txt")))
        End Using
        ' The expected lines show that insertCom puts a blank line before and after its text.
        w.insertCom("End", fname)
        Assert.Equal({"---------Summary - Sanchay Post-------------", "Sl.No.|a|", "1|x|", "------------End of DataSet-------------", "",
                      "---------Balances-------------", "No differences", "------------End of DataSet-------------", "",
                      "---------Signature-------------", "Sl.No.|a|b|", "1|y|2|", "------------End of DataSet-------------", "", "", "End", ""},
                     File.ReadAllLines(fname))
        ' The first section is left out of the summary, and each count is the row count: Balances
        ' 0, Signature 1.
        Assert.Equal({"Reconciliation Parameter|Count of Accounts with Differences", "Balances|0", "Signature|1"}, File.ReadAllLines(Path.Combine(dir, "run_Summary.csv")))
        ' The folder is removed only when every assertion has passed.
        Directory.Delete(dir, True)
    End Sub
End Class
