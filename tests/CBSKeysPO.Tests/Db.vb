''' <summary>The sample databases on the SQL Server stand-in that the tests run against.</summary>
Public Module Db
    ' Where the stand-in listens and the password it takes: the settings of its start script.
    Public ReadOnly Property Server As String
        Get
            Dim port As String = Environment.GetEnvironmentVariable("SQLSTUB_PORT")
            Return "127.0.0.1" & If(String.IsNullOrEmpty(port), "", "," & port)
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            Return If(Environment.GetEnvironmentVariable("SQLSTUB_PASSWORD"), "Sanchay@123")
        End Get
    End Property

    Public ReadOnly Property Root As String
        Get
            Dim d As String = AppDomain.CurrentDomain.BaseDirectory
            While Not File.Exists(Path.Combine(d, "CBSKeysPO.sln")) : d = Path.GetDirectoryName(d) : End While
            Return d
        End Get
    End Property

    ''' <summary>Loads the sample data and the program's own tables afresh, then runs extra T-SQL.</summary>
    Public Sub LoadSample(ByVal ParamArray extra() As String)
        Dim files As New List(Of String) From {Path.Combine(Root, "tests/data/sample.sql"), Path.Combine(Root, "src/CBSKeysPO/Migration.sql")}
        Using p As Process = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(Root, "stubs/sqlserver/start.sh") & """ load " & String.Join(" ", files.Select(Function(f) """" & f & """"))) With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        For Each sql As String In extra
            Exec("POST", sql)
        Next
    End Sub

    Public Sub Exec(ByVal database As String, ByVal sql As String)
        Using cn As New SqlConnection(ConnStr(database)), cmd As New SqlCommand(sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The rows of a query, each as its values joined by "|".</summary>
    Public Function Rows(ByVal sql As String) As List(Of String)
        Dim res As New List(Of String)
        Using cn As New SqlConnection(ConnStr("POST")), cmd As New SqlCommand(sql, cn)
            cn.Open()
            Using r As SqlDataReader = cmd.ExecuteReader
                While r.Read
                    Dim vals(r.FieldCount - 1) As Object
                    r.GetValues(vals)
                    res.Add(String.Join("|", vals.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return res
    End Function

    Private Function ConnStr(ByVal database As String) As String
        Return "Data Source=" & Server & ";Initial Catalog=" & database & ";User ID=sa;Password=" & Password
    End Function
End Module
