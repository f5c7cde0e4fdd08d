' Copies rows from an open SQL Server data reader either into an Excel sheet through OLE DB or
' into pipe-delimited text, plus a companion summary file. Both writers advance the forward-only
' reader until Read returns false, so one reader can feed only one call. WriteCSV writes the main
' file first and then the summary file, both opened with the caller's file mode. insertCom adds a
' blank-line-wrapped comment to the end of any file.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb
Public Class Writer

    Public Sub WriteExcel(ByVal kdr As System.Data.SqlClient.SqlDataReader)
        ' HDR=No makes the sheet columns take the default names F1, F2 and F3 used in the insert.
        Dim connstring As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=d:\test.xls;Extended Properties=""Excel 8.0;HDR=No;"""
        Try
            Using excelcon As New OleDbConnection(connstring)
                excelcon.Open()
                While kdr.Read
                    ' OLE DB binds "?" parameters by position, so the reader's first three columns
                    ' go to F1, F2 and F3 in that order.
                    Dim kstr As String = "Insert into [Sheet1$] (F1, F2, F3) values(?, ?, ?)"
                    Using excelcmd As New OleDbCommand(kstr)
                        excelcmd.Connection = excelcon
                        excelcmd.Parameters.AddWithValue("?", kdr.Item(0))
                        excelcmd.Parameters.AddWithValue("?", kdr.Item(1))
                        excelcmd.Parameters.AddWithValue("?", kdr.Item(2))
                        excelcmd.ExecuteNonQuery()

                    End Using

                End While
            End Using
        Catch ex As Exception
            ' Any failure shows a message box, and rows after the failing one are not written.
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub WriteCSV(ByVal kdr As System.Data.SqlClient.SqlDataReader, ByVal fMode As System.IO.FileMode, ByVal Header As String, ByVal fName As String)

        Dim fieldCount As Integer, i As Integer, sfield As String
        Dim SlNum As Integer = 0
        Using ksw As New StreamWriter(File.Open(fName, fMode))
            ksw.WriteLine("---------" & Header & "-------------")
            fieldCount = kdr.FieldCount
            i = 0
            sfield = ""

            ' An empty result still gets the banner lines, and "No differences" is written unless
            ' the header starts with "Summary - Migr".
            If kdr.HasRows Then
                sfield = "Sl.No.|"
                For i = 0 To fieldCount - 1
                    sfield = sfield & kdr.GetName(i) & "|"
                Next
                ksw.WriteLine(sfield)
                '---Write accounts----
                While kdr.Read
                    SlNum = SlNum + 1
                    ' Each line starts with a running serial number, so the third row begins "3|".
                    ' SlNum also becomes the count in the summary file.
                    sfield = SlNum & "|"
                    For i = 0 To fieldCount - 1
                        sfield = sfield & (kdr.Item(i) & "|")

                    Next
                    ksw.WriteLine(sfield)
                    sfield = ""
                End While
            ElseIf Header.StartsWith("Summary - Migr") = False Then
                ksw.WriteLine("No differences")
            End If

            ksw.WriteLine("------------End of DataSet-------------")
            ksw.WriteLine("")
        End Using

        '--Write summary--
        fName = Path.ChangeExtension(fName, Nothing) & "_Summary" & Path.GetExtension(fName)
        Using kfile As New StreamWriter(File.Open(fName, fMode))
            ' With FileMode.Append, this header's title row followed by later single-row calls
            ' builds up a summary table.
            If Header = "Summary - Sanchay Post" Then
                kfile.WriteLine("Reconciliation Parameter|Count of Accounts with Differences")
            Else
                If Header.StartsWith("Summary - Migr") = False Then
                    kfile.WriteLine(Header & "|" & SlNum)
                End If
            End If

        End Using

    End Sub

    Public Sub insertCom(ByVal comment As String, ByVal fname As String)
        Using ksw As New StreamWriter(File.Open(fname, FileMode.Append))
            ksw.WriteLine("")
            ksw.WriteLine(comment)
            ksw.WriteLine("")
        End Using
    End Sub
End Class
