Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Stand-in for Microsoft SQL Server, which cannot be had here. It listens for TDS on 127.0.0.1
''' and hands every statement, rewritten into MariaDB's dialect, to a private MariaDB instance
''' (started by start.sh), which does the work.
'''   sqlserver --socket S --port P --password W       serve
'''   sqlserver --socket S --load FILE...              run T-SQL scripts (batches split by GO)
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim socket As String = "", password As String = "", port As Integer = 1433
        Dim load As New List(Of String)
        Dim k As Integer = 0
        While k < args.Length
            Select Case args(k)
                Case "--socket" : k += 1 : socket = args(k)
                Case "--port" : k += 1 : port = CInt(args(k))
                Case "--password" : k += 1 : password = args(k)
                Case "--load"
                    While k + 1 < args.Length : k += 1 : load.Add(args(k)) : End While
            End Select
            k += 1
        End While
        If load.Count > 0 Then Return RunScripts(socket, load)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim conn As New TdsConnection(client, socket, password)
            Dim t As New Thread(AddressOf conn.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    Private Function RunScripts(ByVal socket As String, ByVal files As List(Of String)) As Integer
        Dim failed As Integer = 0
        Using s As New Session(socket, "")
            For Each f As String In files
                For Each b As String In Regex.Split(File.ReadAllText(f), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    For Each r As Result In s.Run(b)
                        If r.ErrorText IsNot Nothing Then
                            Console.Error.WriteLine(f & ": " & r.ErrorText)
                            failed += 1
                        End If
                    Next
                Next
            Next
        End Using
        Return If(failed = 0, 0, 1)
    End Function
End Module
