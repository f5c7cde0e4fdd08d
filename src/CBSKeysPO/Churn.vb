Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Runs the program's statements on cnVals and keeps the execution log, EXECLOG.txt in the
''' folder the program runs from.
''' </summary>
Module Churn
    ' Steps ExecQry has run since the last StopTrace. A failing step writes them to the log
    ' with its own message, so the log shows how far the section got.
    Private trace As New List(Of String)

    ''' <summary>
    ''' Runs one batch. A failure is logged with its area and step, and the run goes on. tOut is
    ''' the command timeout in seconds, 0 for none.
    ''' </summary>
    Public Sub ExecQry(ByVal sql As String, ByVal area As String, ByVal sstep As String, Optional ByVal tOut As Integer = 30)
        Try
            Using cn As New SqlConnection(cnVals)
                cn.Open()
                Using cmd As New SqlCommand(sql, cn)
                    cmd.CommandTimeout = tOut
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            trace.Add(area & "/" & sstep)
        Catch ex As Exception
            WriteLog(area & " - " & sstep & ": " & ex.Message & vbCrLf & sql & vbCrLf & "Steps before it: " & String.Join(", ", trace))
        End Try
    End Sub

    ''' <summary>
    ''' The first value of the first row, Nothing when there is none or the query fails.
    ''' </summary>
    Public Function FetchValue(ByVal sql As String) As Object
        Try
            Using cn As New SqlConnection(cnVals)
                cn.Open()
                Using cmd As New SqlCommand(sql, cn)
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        Catch ex As Exception
            WriteLog(ex.Message & vbCrLf & sql)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An open reader on a connection of its own, which closes when the reader does. Errors go
    ''' to the caller.
    ''' </summary>
    Public Function GetDr(ByVal sql As String) As SqlDataReader
        Dim cn As New SqlConnection(cnVals)
        cn.Open()
        Dim cmd As New SqlCommand(sql, cn)
        cmd.CommandTimeout = 0
        Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    ''' <summary>
    ''' The rows of a two-column query on one line, for example "KVP: 3, NS8: 2".
    ''' </summary>
    Public Function CombineDr(ByVal sql As String) As String
        Dim rows As New List(Of String)
        Using dr As SqlDataReader = GetDr(sql)
            While dr.Read
                rows.Add(dr(0) & ": " & dr(1))
            End While
        End Using
        Return String.Join(", ", rows)
    End Function

    ''' <summary>
    ''' Appends a dated entry to the execution log and marks the run as having an error.
    ''' </summary>
    Public Sub WriteLog(ByVal text As String)
        terror = "Y"
        File.AppendAllText("EXECLOG.txt", Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & text & vbCrLf & vbCrLf)
    End Sub

    ''' <summary>
    ''' Ends the trace of the current section; the next section starts a new one.
    ''' </summary>
    Public Sub StopTrace()
        trace.Clear()
    End Sub
End Module
