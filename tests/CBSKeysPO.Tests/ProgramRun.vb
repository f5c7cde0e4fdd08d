Imports System.Diagnostics

''' <summary>
''' The built program in a process of its own on the X display of the tests, worked with xdotool
''' as a user would: clicks, typing and the keys that answer its message boxes.
''' </summary>
Public Class ProgramRun
    Implements IDisposable

    ' The folder the program runs in and writes its files to.
    Public ReadOnly Dir As String
    Public ReadOnly Proc As Process
    Private ReadOnly mainWindow As String
    Private ReadOnly seen As New HashSet(Of String)

    Public Sub New()
        Dir = Path.Combine(Path.GetTempPath(), "cbskeys-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CBSKeysPO.exe")
        Proc = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.WorkingDirectory = Dir, .UseShellExecute = False})
        mainWindow = WaitWindow("CBS Migration Keys - PO", 60)
        Assert.NotNull(mainWindow)
        seen.Add(mainWindow)
    End Sub

    ''' <summary>Types the server and password into their boxes.</summary>
    Public Sub Login(Optional ByVal password As String = Nothing)
        ClickAt(120, 70)
        Xdo("type", "--delay", "5", Db.Server)
        ClickAt(320, 70)
        Xdo("type", "--delay", "5", If(password, Db.Password))
    End Sub

    Public Sub ClickCtrl()
        ClickAt(120, 115)
    End Sub

    Public Sub ClickComp()
        ClickAt(320, 115)
    End Sub

    Private Sub ClickAt(ByVal x As Integer, ByVal y As Integer)
        Xdo("windowfocus", mainWindow)
        Xdo("mousemove", "--window", mainWindow, x.ToString, y.ToString)
        Xdo("click", "1")
    End Sub

    ''' <summary>
    ''' Waits for the next window the program opens (a message box or the file dialog) and gives
    ''' its title, or Nothing when none comes in time.
    ''' </summary>
    Public Function NextWindow(Optional ByVal seconds As Integer = 240) As String
        Dim id As String = WaitNew(seconds)
        If id Is Nothing Then Return Nothing
        Return Xdo("getwindowname", id).Trim
    End Function

    ''' <summary>Answers the window opened last with keys, for example "Return" or "Tab space".</summary>
    Public Sub Answer(ByVal ParamArray keys() As String)
        Xdo("windowfocus", lastId)
        Threading.Thread.Sleep(300)
        For Each k As String In keys
            Xdo("key", k)
        Next
        Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>Types text into the window opened last, then presses Return.</summary>
    Public Sub TypeInto(ByVal text As String)
        Xdo("windowfocus", lastId)
        Threading.Thread.Sleep(500)
        Xdo("type", "--delay", "5", text)
        Xdo("key", "Return")
        Threading.Thread.Sleep(500)
    End Sub

    Private lastId As String

    Private Function WaitNew(ByVal seconds As Integer) As String
        Dim until As Date = Now.AddSeconds(seconds)
        While Now < until AndAlso Not Proc.HasExited
            For Each id As String In Xdo("search", "--onlyvisible", "--name", ".").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If Not seen.Contains(id) Then
                    Dim title As String = Xdo("getwindowname", id).Trim
                    If (title.StartsWith("CBS Migration Keys") AndAlso title <> "CBS Migration Keys - PO") OrElse title = "Load report" Then
                        seen.Add(id)
                        lastId = id
                        Return id
                    End If
                End If
            Next
            Threading.Thread.Sleep(300)
        End While
        Return Nothing
    End Function

    Private Function WaitWindow(ByVal title As String, ByVal seconds As Integer) As String
        Dim until As Date = Now.AddSeconds(seconds)
        While Now < until
            Dim ids As String = Xdo("search", "--onlyvisible", "--name", "^" & title & "$").Trim
            If ids <> "" Then
                Threading.Thread.Sleep(500)
                Return ids.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)(0)
            End If
            Threading.Thread.Sleep(300)
        End While
        Return Nothing
    End Function

    Private Shared Function Xdo(ByVal ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo("xdotool", String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            Dim out As String = p.StandardOutput.ReadToEnd
            p.WaitForExit()
            Return out
        End Using
    End Function

    ''' <summary>The file the program wrote whose name ends so, or Nothing.</summary>
    Public Function FileEnding(ByVal ending As String) As String
        Return Directory.GetFiles(Dir).FirstOrDefault(Function(f) f.EndsWith(ending))
    End Function

    ''' <summary>What the program wrote to its execution log, "" when nothing.</summary>
    Public Function ExecLog() As String
        Dim f As String = Path.Combine(Dir, "EXECLOG.txt")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then Proc.Kill()
        Proc.WaitForExit()
        Directory.Delete(Dir, True)
    End Sub
End Class
