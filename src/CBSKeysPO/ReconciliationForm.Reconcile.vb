' Runs one reconciliation pass: it builds a SQL Server connection string from the form's text
' boxes, adjusts the dp table's columns, imports data and fills dp.spd. It then empties the two
' migration tables, widens migration_disc.acctno when needed and runs one of two comparisons
' unless skipped. _skipCompare and _useAltCompare choose the comparison path and are cleared at
' the end, so they affect only one click.
Partial Public Class ReconciliationForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A value of "Y" selects CompareRecon1; any other value selects CompareRecon.
    ''' </summary>
    Dim _useAltCompare As String
    ''' <summary>
    ''' A value of "Y" skips both comparison routines.
    ''' </summary>
    Dim _skipCompare As String

    Private Sub btnComp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim csb As New SqlClient.SqlConnectionStringBuilder
        csb.DataSource = ServerTextBox.Text
        csb.InitialCatalog = "POST"
        csb.UserID = "sa"
        csb.Password = PasswordTextBox.Text
        ' The string is kept in cnVals, not in a local variable.
        cnVals = csb.ConnectionString
        Dim cn As New SqlClient.SqlConnection
        cn.ConnectionString = cnVals
        Dim qry As String
        Me.Cursor = Cursors.WaitCursor
        Dim cnt As Integer
        Dim rtnd As Boolean
        ' Each column check keeps the schema step repeatable: man_type is dropped only if present
        ' and spd is added only if absent.
        rtnd = FetchValue("SELECT  count(*) From post.INFORMATION_SCHEMA.columns  WHERE  TABLE_NAME='dp' and table_schema = 'dbo'  and COLUMN_NAME = 'man_type'") > 0
        If rtnd Then
            qry = "ALTER TABLE post.[dbo].dp drop COLUMN man_type"
            ExecQry(qry, "ImportRecon", "dp_delete", 0)
        End If
        rtnd = FetchValue("SELECT  count(*) From post.INFORMATION_SCHEMA.columns  WHERE  TABLE_NAME='dp' and table_schema = 'dbo'  and COLUMN_NAME = 'spd'") = 0
        If rtnd Then
            qry = "ALTER TABLE post.[dbo].dp add spd varchar(50) null"
            ExecQry(qry, "ImportRecon", "dp_addcolumn", 0)
        End If
        Call ImportRecon()

        ' Runs after the import so it covers the imported rows; acctno 12345 with cc_d 'A' gives
        ' spd '12345A'.
        ExecQry("update dp set spd=cast(acctno as varchar)+isnull(cc_d,'')", "ImportRecon", "Update Table", 0)
        qry = "truncate table dbo.Migration_Disc"
        ExecQry(qry, "ImportRecon", "mddelete", 0)
        qry = "truncate table dbo.Migration_summary"
        ExecQry(qry, "ImportRecon", "msdelete", 0)
        qry = "SELECT CHARACTER_MAXIMUM_LENGTH  FROM post.INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'migration_disc' AND COLUMN_NAME = 'acctno' and CHARACTER_MAXIMUM_LENGTH < 28"
        ' The else branch is a plain select, so the batch is valid whether or not acctno is under
        ' 28 characters.
        qry = "if exists (" & qry & ") alter table dbo.migration_disc alter column acctno varchar(28) else select * from post.dbo.migration_disc"
        ExecQry(qry, "ImportRecon", "Alter Table", 0)


        If _skipCompare <> "Y" Then

            If _useAltCompare = "Y" Then
                Call CompareRecon1()
            Else
                Call CompareRecon()
            End If
        End If

        ' An empty migration_summary after the run triggers the warning.
        cnt = FetchValue("select count(*) from dbo.migration_summary")
        If cnt > 0 Then
        Else
            MsgBox("This tool will support only sql 2008 server . Hence report will not be generated . Retry", MsgBoxStyle.Critical, "CBS Migration Keys - ZENVEREN ")
        End If
        Me.Cursor = Cursors.Default
        _skipCompare = ""
        _useAltCompare = ""
    End Sub

End Class
